namespace TradingPlatform.PresentationLayer.Plugins;

// Other forms the plugin code calls the page with; each forwards to the interface's own member.
public partial interface IHtmlBindable
{
    /// <summary>As AddEventHandler with the value source left at "value" (the second flag names no source).</summary>
    void AddEventHandler(string elementId, string eventName, JavaScriptHandler handler, bool stopPropogation, bool unused)
        => this.AddEventHandler(elementId, eventName, handler, stopPropogation, "value");

    /// <summary>An action without a value.</summary>
    void UpdateHtml(string elementId, HtmlAction htmlAction) => this.UpdateHtml(elementId, htmlAction, (string)null);

    /// <summary>An action with a value other than text (sent as its text).</summary>
    void UpdateHtml(string elementId, HtmlAction htmlAction, object value) => this.UpdateHtml(elementId, htmlAction, value?.ToString());
}
