using TradingPlatform.PresentationLayer.Plugins;

namespace PresentationLayer.Tests;

/// <summary>A page that records what the view controllers tell it and lets the test raise its events.</summary>
internal sealed class FakeHtml : IHtmlBindable
{
    public readonly List<(string Id, HtmlAction Action, string Value)> Updates = new();
    public readonly Dictionary<(string Id, string Event), JavaScriptHandler> Handlers = new();

    public void AddEventHandler(string elementId, string eventName, JavaScriptHandler handler, bool stopPropogation = true, string valueSource = "value")
        => this.Handlers[(elementId, eventName)] = handler;

    public void RemoveEventHandler(string elementId, string eventName, JavaScriptHandler handler)
        => this.Handlers.Remove((elementId, eventName));

    public void UpdateHtml(string elementId, HtmlAction htmlAction, string value) => this.Updates.Add((elementId, htmlAction, value));

    public void InsertTemplate(string templateName, string elementId, string parentNodeId = null, HtmlInsertPosition position = HtmlInsertPosition.BeforeEnd)
    { }

    public NativeJavascriptResponse GetHtmlValue(string elementId, HtmlGetValueAction htmlAction, string additionalParam = null) => new();
}
