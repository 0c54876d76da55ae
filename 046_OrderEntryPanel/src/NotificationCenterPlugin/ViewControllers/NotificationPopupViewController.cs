/*
 * Renders one deal-ticket popup into the host browser from a NotificationPopupViewModel and
 * handles its clicks. The constructor derives child element ids from the generated ElementId.
 * OnPopulate fills in the title, message, localized time, category and colours, and
 * SubscribeEvents wires a click on the card and on its close button. Removal is not done here: the
 * close button hands the controller to the callback supplied by its owner.
 */
using System;
using System.Drawing;
using System.Globalization;

using NotificationCenterPlugin.Model;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace NotificationCenterPlugin.ViewControllers;

internal sealed class NotificationPopupViewController : TemplateViewController
{
    private readonly string titleId;
    private readonly string descriptionId;
    private readonly string timeId;
    private readonly string providerId;
    private readonly string closeBtnId;

    private readonly NotificationPopupViewModel notification;
    private readonly Action<ViewController> onNotificationRemove;

    protected override HtmlInsertPosition HtmlInsertPosition
    {
        get
        {
            return HtmlInsertPosition.Out;
        }
    }


    public NotificationPopupViewController(IHtmlBindable bindedObject, NotificationPopupViewModel notification, Action<ViewController> onNotificationRemove)
        : base(bindedObject, "deal-ticket", null)
    {
        this.notification = notification;
        this.onNotificationRemove = onNotificationRemove;
        // Child ids are ElementId plus a suffix, e.g. an ElementId "x" gives "x:title" and
        // "x:close:button"; UpdateHtml and the click handlers address the template's elements by
        // these ids.
        this.titleId = this.ElementId + ":title";
        this.descriptionId = this.ElementId + ":description";
        this.timeId = this.ElementId + ":time";
        this.providerId = this.ElementId + ":provider";
        this.closeBtnId = this.ElementId + ":close:button";
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        this.BindedObject.UpdateHtml(this.titleId, HtmlAction.SetValue, this.notification.Title);
        this.BindedObject.UpdateHtml(this.descriptionId, HtmlAction.SetValue, notification.Message);
        
        var timePattern = NotificationViewController.GetTimePattern();
        // The ticket time is treated as UTC, converted to the user's selected time zone, and
        // formatted with seconds and milliseconds by GetTimePattern.
        this.BindedObject.UpdateHtml(this.timeId, HtmlAction.SetValue, Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(notification.Time).ToString(timePattern, CultureInfo.CurrentUICulture));

        this.BindedObject.UpdateHtml(this.providerId, HtmlAction.SetValue, this.notification.CategoryName);

        Color color = notification.BackgroundColour;
        // Alpha is scaled from 0..255 to 0..1 and printed with the invariant culture so the CSS
        // value keeps a '.' decimal; e.g. A 255 gives "1" and A 128 gives about 0.502.
        this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.BackColor, $"rgba({color.R}, {color.G}, {color.B}, {((decimal)color.A / 255).ToString(CultureInfo.InvariantCulture)})");

        Color textColor = notification.TextColour;
        // The text colour uses the same rgba conversion and is applied to the whole card through
        // ForeColor2.
        this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.ForeColor2, $"rgba({textColor.R}, {textColor.G}, {textColor.B}, {((decimal)textColor.A / 255).ToString(CultureInfo.InvariantCulture)})");
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();

        this.BindedObject.AddEventHandler(this.ElementId, "onclick", this.OnClick, true, "value");
        this.BindedObject.AddEventHandler(this.closeBtnId, "onclick", this.OnCloseClick, true, "value");
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();

        this.BindedObject.RemoveEventHandler(this.ElementId, "onclick", this.OnClick);
        this.BindedObject.RemoveEventHandler(this.closeBtnId, "onclick", this.OnCloseClick);
    }

    private void OnClick(string elementId, object args)
    {
        // A ticket's CustomAction, when set, replaces the default behaviour of opening
        // DealTicketDetailInfoPlugin.
        if (this.notification.DealTicket.CustomAction != null)
        {
            this.notification.DealTicket.CustomAction.Invoke();
            return;
        }

        // The detail plugin receives the header as PARAMETER and the description as PARAMETER2.
        var openInfoCmd = new ApplicationCommandOpenPlugin() { Name = "DealTicketDetailInfoPlugin", Parameters = new PluginParameters("PARAMETER", this.notification.DealTicket.Header).Add("PARAMETER2", this.notification.DealTicket.Description) };

        Application.Instance.SendCommand(openInfoCmd);
    }

    private void OnCloseClick(string elementId, object args)
    {
        // With no callback supplied, the close button does nothing.
        this.onNotificationRemove?.Invoke(this);
    }
}
