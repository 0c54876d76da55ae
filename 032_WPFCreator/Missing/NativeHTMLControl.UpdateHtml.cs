// Missing from the repository: NativeHTMLControl's IHtmlBindable.UpdateHtml, written from its callers (007's view
// controllers and plugins). Each action becomes a script run on the element once the page is ready, through the
// control's own ExecuteAction queue, as AddEventHandler and InsertTemplate do. The value is passed as a JSON string
// literal. Actions under several names in the callers are taken together.
using CefSharp;
using TradingPlatform.PresentationLayer.Plugins;

namespace WPFChromiumCreator;

internal sealed partial class NativeHTMLControl
{
    public void UpdateHtml(string elementId, HtmlAction htmlAction, string value)
    {
        var script = BuildUpdateScript(elementId, htmlAction, value);
        if (script == null)
            return;

        ExecuteAction(() =>
        {
            if (IsDisposed)
                return;

            this.ExecuteScriptAsync(script);
        });
    }

    /// <summary>The script that applies the action to the element, or null for an action this control doesn't know.</summary>
    internal static string BuildUpdateScript(string elementId, HtmlAction htmlAction, string value)
    {
        var id = System.Text.Json.JsonSerializer.Serialize(elementId ?? string.Empty);
        var v = System.Text.Json.JsonSerializer.Serialize(value ?? string.Empty);
        var flag = IsTrue(value) ? "true" : "false";
        var el = $"var el = document.getElementById({id}); if (el) ";

        switch (htmlAction)
        {
            case HtmlAction.AddClass:
            case HtmlAction.ADD_CLASS:
            case HtmlAction.AddClassName:
            case HtmlAction.AddCssClass:
            case HtmlAction.ClassAdd:
            case HtmlAction.AppendClass:
            case HtmlAction.AddCssClasses:
                return el + $"{v}.split(' ').filter(function(c){{return c;}}).forEach(function(c){{el.classList.add(c);}});";
            case HtmlAction.RemoveClass:
            case HtmlAction.ClassRemove:
                return el + $"{v}.split(' ').filter(function(c){{return c;}}).forEach(function(c){{el.classList.remove(c);}});";
            case HtmlAction.SetClass:
            case HtmlAction.Class:
            case HtmlAction.ClassName:
                return el + $"el.className = {v};";
            case HtmlAction.RemoveElement:
            case HtmlAction.Delete:
            case HtmlAction.Destroy:
                return el + "el.remove();";
            case HtmlAction.DeleteChildren:
            case HtmlAction.Clear:
            case HtmlAction.CLEAR:
                return el + "el.innerHTML = '';";
            case HtmlAction.SetInnerHtml:
            case HtmlAction.ChangeHtmlContent:
            case HtmlAction.Content:
                return el + $"el.innerHTML = {v};";
            case HtmlAction.SetTextContent:
                return el + $"el.textContent = {v};";
            case HtmlAction.SetValue:
            case HtmlAction.SetValueString:
                return el + $"el.value = {v};";
            case HtmlAction.SetChecked:
            case HtmlAction.Checked:
                return el + $"el.checked = {flag};";
            case HtmlAction.SetSelectedIndex:
                return el + $"el.selectedIndex = parseInt({v}, 10);";
            case HtmlAction.SetDisabled:
            case HtmlAction.Disabled:
                return el + $"el.disabled = {flag};";
            case HtmlAction.Disable:
                return el + "el.disabled = true;";
            case HtmlAction.Enable:
                return el + "el.disabled = false;";
            case HtmlAction.SetTooltip:
                return el + $"el.title = {v};";
            case HtmlAction.SetImageSrc:
                return el + $"el.src = {v};";
            case HtmlAction.SetVisible:
                return el + $"el.style.visibility = {(IsTrue(value) ? "''" : "'hidden'")};";
            case HtmlAction.SetDisplay:
            case HtmlAction.Display:
                return el + $"el.style.display = {v};";
            case HtmlAction.SetSelectAll:
                return el + "el.select();";
            case HtmlAction.SetAttributeFor:
                return el + $"el.setAttribute('for', {v});";
            case HtmlAction.SetAttributeMin:
                return el + $"el.setAttribute('min', {v});";
            case HtmlAction.SetAttributeMax:
                return el + $"el.setAttribute('max', {v});";
            case HtmlAction.SetAttributeStep:
                return el + $"el.setAttribute('step', {v});";
            case HtmlAction.SetAttributeName:
                return el + $"el.setAttribute('name', {v});";
            case HtmlAction.SetAttributePlaceHolder:
                return el + $"el.setAttribute('placeholder', {v});";
            case HtmlAction.SetAttributeStyle:
                return el + $"el.setAttribute('style', {v});";
            case HtmlAction.SetAttributeType:
                return el + $"el.setAttribute('type', {v});";
            case HtmlAction.SetWidth:
                return el + $"el.style.width = {v} + 'px';";
            case HtmlAction.SetWidthPerCent:
                return el + $"el.style.width = {v} + '%';";
            case HtmlAction.SetHeight:
                return el + $"el.style.height = {v} + 'px';";
            case HtmlAction.SetTop:
                return el + $"el.style.top = {v} + 'px';";
            case HtmlAction.SetLeft:
                return el + $"el.style.left = {v} + 'px';";
            case HtmlAction.SetRight:
                return el + $"el.style.right = {v} + 'px';";
            case HtmlAction.SetBackgroundColor:
            case HtmlAction.BackgroundColor:
            case HtmlAction.BackColor:
                return el + $"el.style.backgroundColor = {v};";
            case HtmlAction.SetColor:
            case HtmlAction.ChangeStyleFontColor:
                return el + $"el.style.color = {v};";
            case HtmlAction.CallFocus:
                return el + "el.focus();";
            case HtmlAction.CallBlur:
                return el + "el.blur();";
            case HtmlAction.InvokeJs:
            case HtmlAction.DoInJavaScript:
            case HtmlAction.ExecuteJS:
            case HtmlAction.Execute:
            case HtmlAction.ExecFunction:
                return value;
            default:
                return null;
        }
    }

    private static bool IsTrue(string value)
        => bool.TryParse(value, out var b) ? b : string.Equals(value, "visible", StringComparison.OrdinalIgnoreCase) || value == "1";
}
