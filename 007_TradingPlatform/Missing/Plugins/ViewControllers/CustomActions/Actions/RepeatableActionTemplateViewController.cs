namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions.Actions
{
    // Names (HTML ids, setting keys) the class uses and the repository lacks: each is a marker made from its name.
    partial class RepeatableActionTemplateViewController
    {
        protected const string RepeatOptionKey = "{RepeatableActionTemplateViewController.RepeatOptionKey}";
        private const string OnCheckboxRepeatActionIdSubmitId = "{RepeatableActionTemplateViewController.OnCheckboxRepeatActionIdSubmitId}";
    }
}
