/*
 * Wraps a label element and its value element, pushing changes of the label text, value text and
 * colour class to the bound HTML host. Each setter keeps a cached copy and sends an update only
 * when the new value differs, so repeated assignments cost no HTML traffic. The constructor first
 * strips both known colour classes from the value element, so every instance starts with neither
 * red nor green applied.
 */
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    /// <summary>
    /// A wrapper for LABEL HTML element.
    /// </summary>
    public class LabelViewController : ViewController
    {
        public const string COLOR_RED = "redColor";
        public const string COLOR_GREEN = "greenColor";
        #region Html mapped properties

        private string _label;
        /// <summary>
        /// Gets or sets label string.
        /// </summary>
        [Bindable("label")]
        public string Label
        {
            get => _label;
            set
            {
                // Plain string equality decides whether anything changed; assigning the same text
                // twice sends a single SetInnerHtml.
                if (_label == value) return;
                _label = value;
                // Label text goes to the element at LabelId, while Text below writes to ValueId,
                // so the two strings land in different elements.
                BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, _label);
            }
        }

        private string _text;
        /// <summary>
        /// Gets or sets value as string.
        /// </summary>
        [Bindable("text")]
        public virtual string Text
        {
            get => _text;
            set
            {
                if (_text == value) return;
                _text = value;
                BindedObject.UpdateHtml(ValueId, HtmlAction.SetInnerHtml, _text);
            }
        }

        private string _color;
        ///<summary>
        /// Gets or sets the text color.
        /// </summary>
        [Bindable("color")]
        public string Color
        {
            get => _color;
            set
            {
                var old = _color;
                // The old class is captured before SetValue overwrites the field; when SetValue
                // returns false (no change) neither class update is sent.
                if (!SetValue(ref _color, value, null, nameof(Color))) return;
                
                // The previous class is removed before the new one is added, e.g. switching from
                // COLOR_RED to COLOR_GREEN sends RemoveClass "redColor" then AddClass
                // "greenColor", so the two colours never stack.
                BindedObject.UpdateHtml(ValueId, HtmlAction.RemoveClass, old);
                BindedObject.UpdateHtml(ValueId, HtmlAction.AddClass, _color);   
            }
        }

        #endregion Html mapped properties

        public LabelViewController(IHtmlBindable bindedObject, string elementId)
            : base(bindedObject, elementId)
        {
            BindedObject.UpdateHtml(ValueId, HtmlAction.RemoveClass, COLOR_RED);
            BindedObject.UpdateHtml(ValueId, HtmlAction.RemoveClass, COLOR_GREEN);
        }
    }
}
