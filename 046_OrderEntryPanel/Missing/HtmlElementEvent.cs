namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>The element event names ConfirmationPopup/ColorPicker use: 007 holds them as JavaScriptEvents.</summary>
    internal static class HtmlElementEvent
    {
        public const string OnClick = JavaScriptEvents.ON_CLICK;
    }

    /// <summary>The page's custom event name (007's JavaScriptEvents.ON_CUSTOM_EVENT).</summary>
    internal static class HtmlCustomEvent
    {
        public const string OnCustomEvent = JavaScriptEvents.ON_CUSTOM_EVENT;
    }

    /// <summary>The other form of AddEventHandler these panels call: isFunctional is the stop-propagation flag; the
    /// owner's value (HtmlGetValueAction.OwnerValue) is the "value" 007's AddEventHandler hands to the handler.</summary>
    internal static class HtmlBindableForms
    {
        public static void AddEventHandler(this IHtmlBindable browser, string elementId, string eventName, JavaScriptHandler handler, bool isFunctional, HtmlGetValueAction getValue)
            => browser.AddEventHandler(elementId, eventName, handler, isFunctional, getValue == HtmlGetValueAction.OwnerValue ? "value" : getValue.ToString());

        /// <summary>The form the connections screen calls: the handler gets that value source (propagation stopped).</summary>
        public static void AddEventHandler(this IHtmlBindable browser, string elementId, string eventName, JavaScriptHandler handler, string valueArgument)
            => browser.AddEventHandler(elementId, eventName, handler, true, valueArgument);
    }
}
