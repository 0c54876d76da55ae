namespace TradingPlatform.PresentationLayer.Plugins;

// The form 060's browser accounts query the page with: a script alone.
public partial interface IHtmlBindable
{
    /// <summary>The result of the script evaluated in the page.</summary>
    NativeJavascriptResponse GetHtmlValue(string script) => this.GetHtmlValue(script, HtmlGetValueAction.Eval);
}
