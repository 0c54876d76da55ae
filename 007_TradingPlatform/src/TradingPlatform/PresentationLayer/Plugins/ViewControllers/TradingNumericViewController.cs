/*
 * Adapts the numeric controller for trading forms. Each keystroke is run through the normal change
 * handling with formatting switched off, and blur handling is skipped while a validation error is
 * shown.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    /// <summary>
    /// Numeric view controller tailored for use in trading forms.
    /// </summary>
    public sealed class TradingNumericViewController : NumericViewController
    {
        public TradingNumericViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
        {
        }

        protected override void OnInput(string elementId, object args)
        {
            try
            {
                // Formatting is suppressed only for the length of the OnChange call. Any exception
                // it throws is discarded, and finally always restores formatting.
                this.SkipFormatting = true;
                this.OnChange(elementId, args);
            }
            catch
            {
            }
            finally
            {
                this.SkipFormatting = false;
            }
        }

        protected override void OnBlur(string elementId, object args)
        {
            // While Error holds text, the base blur handling does not run, so the invalid input is
            // left as typed.
            if (string.IsNullOrEmpty(this.Error))
                base.OnBlur(elementId, args);
        }
    }
}
