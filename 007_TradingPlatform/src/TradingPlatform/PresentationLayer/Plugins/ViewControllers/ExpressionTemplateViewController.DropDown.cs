/*
 * A template view controller that owns a child ButtonViewController and re-raises its clicks with
 * itself as the argument, so a listener knows which template was clicked. Initialize and Populate
 * are forwarded to the button after the base work. Dispose also removes the template's element
 * from the bound HTML.
 */
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using ﾠ;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

internal class ButtonTemplateViewController : TemplateViewController
{
    private Action<ButtonTemplateViewController> click;
    private readonly ButtonViewController button;

    /// <summary>
    /// Retries the compare-exchange until no other thread changed the field between the read and
    /// the write, so concurrent subscriptions are not lost.
    /// </summary>
    public event Action<ButtonTemplateViewController> Click
    {
        add
        {
            Action<ButtonTemplateViewController> action = click;
            Action<ButtonTemplateViewController> action2;
            do
            {
                action2 = action;
                Action<ButtonTemplateViewController> value2 = (Action<ButtonTemplateViewController>)System.Delegate.Combine(action2, value);
                action = System.Threading.Interlocked.CompareExchange(ref click, value2, action2);
            }
            while ((object)action != action2);
        }
        remove
        {
            Action<ButtonTemplateViewController> action = click;
            Action<ButtonTemplateViewController> action2;
            do
            {
                action2 = action;
                Action<ButtonTemplateViewController> value2 = (Action<ButtonTemplateViewController>)System.Delegate.Remove(action2, value);
                action = System.Threading.Interlocked.CompareExchange(ref click, value2, action2);
            }
            while ((object)action != action2);
        }
    }

    public ButtonTemplateViewController(IHtmlBindable bindedObject, String templateName, String parentId = null)
        : base(bindedObject, templateName, parentId)
    {
        // The button's element id is this template's ElementId plus a fixed suffix, which ties it
        // to this instance.
        button = new ButtonViewController(bindedObject, ElementId + global::g.qf.너냠());
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();
        button?.Initialize();
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();
        button?.Populate();
    }

    public override void Dispose()
    {
        base.Dispose();
        // Runs after base.Dispose and sends a RemoveElement update with an empty payload for this
        // element id.
        BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveElement, String.Empty);
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();
        // Paired with UnsubscribeEvents so the button's handler list stops holding this controller
        // after unsubscribe.
        button.Click += Button_Click;
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();
        button.Click -= Button_Click;
    }

    private void Button_Click(Object sender, EventArgs e)
    {
        // Passes this template, not the button, as the clicked object.
        click?.Invoke(this);
    }
}
