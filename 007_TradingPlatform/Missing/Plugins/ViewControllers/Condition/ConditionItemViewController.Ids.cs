namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Condition
{
    // The condition row's element ids that its other partial held (absent from the repository), named as the row's
    // other ids are: the symbol and account value pickers.
    public sealed partial class ConditionItemViewController
    {
        private const string _symbolLookupId = "symbolLookup";
        private const string _accountLookupId = "accountLookup";
    }
}
