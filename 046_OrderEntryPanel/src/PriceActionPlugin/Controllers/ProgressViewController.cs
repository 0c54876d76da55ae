/*
 * Drives an HTML progress bar. Setting CurrentValue against MaxValue computes a whole percentage,
 * which is written both as the bar's width style and as its text, and the text moves to the left
 * side once the percentage passes 50. The constructor calls Reset, so a new bar shows 0% with its
 * text on the right. lastDirection remembers the current side so that CSS classes are rewritten
 * only on an actual change.
 */
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace PriceActionPlugin.Controllers
{
    internal class ProgressViewController : ViewController
    {
        const string WIDTH = "width";
        const string CLASS_RIGHT = "right";
        const string CLASS_LEFT = "left";    
        
        const string ID_VALUE = "value";
        const string ID_TEXT = "text";       

        const string PERCENT_SIGN = "%";

        enum ProgressTextDirection
        {
            left = 0,
            right = 1
        }

        ProgressTextDirection lastDirection = ProgressTextDirection.right;
        int currentValue;
        int currentPercent;

        public ProgressViewController(IHtmlBindable bindedObject, string elementId ) : base(bindedObject, elementId)
        {
            Reset();
        }

        public int MaxValue { get; set; }

        public int CurrentValue { 
            get => currentValue;
            set 
            { 
	           // The guard tests the stored value, not the incoming one. With MaxValue 0 nothing
	           // is assigned and no division happens, and once the stored value reaches MaxValue
	           // any later set is ignored.
	           if(currentValue < MaxValue)
	           {
                    currentValue = value;
                    // Decimal math keeps integer division from truncating to 0: MaxValue 200 and
                    // value 150 give 75, shown as width:75% and "75%". The int cast drops any
                    // fractional percent.
                    CurrentPercent = (int)((decimal)currentValue / (decimal)MaxValue * 100);
                }
            }
        }

        public int CurrentPercent {
            get => currentPercent;
            private set 
            { 
                currentPercent = value;
                BindedObject.UpdateHtml($"{ElementId}:{ID_VALUE}", HtmlAction.AddAttribute, $"{WIDTH}:{currentPercent}{PERCENT_SIGN}");
                BindedObject.UpdateHtml($"{ElementId}:{ID_TEXT}", HtmlAction.SetInnerHtml, $"{currentPercent}{PERCENT_SIGN}");

                // Only the switch to left happens here; a value of 50 or less does not move the
                // text back, and only Reset does that.
                if (currentPercent > 50)
                {
                    UpdatePercentTextDirection(ProgressTextDirection.left);
                    return;
                }
            }
        }

        public void Reset()
        {
            MaxValue = 0;            
            currentValue = 0;
            CurrentPercent = 0;
            // Setting lastDirection to left first makes the call below see a change, so the
            // right-side classes are always written.
            lastDirection = ProgressTextDirection.left;
            UpdatePercentTextDirection(ProgressTextDirection.right);                
        }

        private void UpdatePercentTextDirection(ProgressTextDirection direction)
        {
            if (lastDirection == direction)
            {
                return;
            }

            if(direction == ProgressTextDirection.right)
            {
                BindedObject.UpdateHtml($"{ElementId}:{ID_TEXT}", HtmlAction.RemoveClass, CLASS_LEFT);
                BindedObject.UpdateHtml($"{ElementId}:{ID_TEXT}", HtmlAction.AddClass, CLASS_RIGHT);
            }
            else
            {
                BindedObject.UpdateHtml($"{ElementId}:{ID_TEXT}", HtmlAction.RemoveClass, CLASS_RIGHT);
                BindedObject.UpdateHtml($"{ElementId}:{ID_TEXT}", HtmlAction.AddClass, CLASS_LEFT);
            }

            lastDirection = direction;
        }
    }
}
