/*
 * Renders one notification in the notification center list from a NotificationViewModel, with a
 * read state and an accent colour. It follows the same pattern as the popup controller: the
 * constructor derives ids from ElementId, OnPopulate writes the content, SubscribeEvents adds the
 * click handlers and UnsubscribeEvents removes them. Clicking marks the view model read before
 * running the ticket's action. The close button passes both the view model and the controller to
 * the owner's callback. GetTimePattern is shared with the popup controller.
 */
using System;
using System.Globalization;
using System.Text.RegularExpressions;

using NotificationCenterPlugin.Model;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace NotificationCenterPlugin.ViewControllers;

internal sealed class NotificationViewController : TemplateViewController
{
    private readonly string titleId;
    private readonly string descriptionId;
    private readonly string timeId;
    private readonly string providerId;
    private readonly string closeBtnId;
    private readonly string accentId;

    private readonly NotificationViewModel notification;
    /// <summary>
    /// Called with both the view model and this controller when the close button is clicked.
    /// </summary>
    private readonly Action<NotificationViewModel, NotificationViewController> onNotificationRemove;

    protected override HtmlInsertPosition HtmlInsertPosition
    {
        get
        {
            return HtmlInsertPosition.Out;
        }
    }

    public NotificationViewController(IHtmlBindable bindedObject, NotificationViewModel notification, Action<NotificationViewModel, NotificationViewController> onNotificationRemove)
        : base(bindedObject, "deal-ticket", null)
    {
        this.notification = notification;
        this.onNotificationRemove = onNotificationRemove;
        this.titleId = this.ElementId + ":title";
        this.descriptionId = this.ElementId + ":description";
        this.timeId = this.ElementId + ":time";
        this.providerId = this.ElementId + ":provider";
        this.closeBtnId = this.ElementId + ":close:button";
        // The accent is a separate child element with its own colour, whereas the popup colours
        // the whole card.
        this.accentId = this.ElementId + ":accent";
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        this.BindedObject.UpdateHtml(this.titleId, HtmlAction.SetValue, this.notification.Title);
        this.BindedObject.UpdateHtml(this.descriptionId, HtmlAction.SetValue, notification.Message);
        
        var timePattern = GetTimePattern();
        this.BindedObject.UpdateHtml(this.timeId, HtmlAction.SetValue, Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(notification.Time).ToString(timePattern, CultureInfo.CurrentUICulture));

        this.BindedObject.UpdateHtml(this.providerId, HtmlAction.SetValue, this.notification.CategoryName);

        var accentColour = this.notification.AccentColour;
        // Alpha 0..255 becomes 0..1 printed with the invariant culture, e.g. A 255 gives "1".
        this.BindedObject.UpdateHtml(this.accentId, HtmlAction.BackColor, $"rgba({accentColour.R}, {accentColour.G}, {accentColour.B}, {((decimal)accentColour.A/255).ToString(CultureInfo.InvariantCulture)})");

        // The read-state class is reapplied from State on every populate.
        this.UpdateReadState();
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

    public void MarkAsRead()
    {
        // State is written to the shared view model first, then the element's class is refreshed
        // from it.
        notification.State = DealTicketState.Read;
        this.UpdateReadState();
    }

    private void UpdateReadState()
    {
        switch (this.notification.State)
        {
            case DealTicketState.Unread:
                this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.AddClass, "read");
                break;

            case DealTicketState.Read:
                this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.RemoveClass, "read");
                break;
        }
    }

    private void OnClick(string elementId, object args)
    {
        // Marking read comes first, so the notification is read even when CustomAction runs and
        // returns early.
        this.MarkAsRead();
        
        if (this.notification.DealTicket.CustomAction != null)
        {
            this.notification.DealTicket.CustomAction.Invoke();
            return;
        }

        // Without a CustomAction, the click opens DealTicketDetailInfoPlugin with the header and
        // description, as the popup does.
        var openInfoCmd = new ApplicationCommandOpenPlugin() { Name = "DealTicketDetailInfoPlugin", Parameters = new PluginParameters("PARAMETER", this.notification.DealTicket.Header).Add("PARAMETER2", this.notification.DealTicket.Description) };

        Application.Instance.SendCommand(openInfoCmd);
    }

    private void OnCloseClick(string elementId, object args)
    {
        this.onNotificationRemove?.Invoke(this.notification, this);
    }

    public static string GetTimePattern()
    {
        // Starts from the culture's long time pattern and adds milliseconds after the seconds,
        // using the culture's number decimal separator.
        var timePattern = CultureInfo.CurrentUICulture.DateTimeFormat.LongTimePattern;
        var millisSeparator = CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator + "fff";

        // ":ss" is tried before ":s", so two-digit seconds are not split; e.g. "h:mm:ss tt" with
        // "." gives "h:mm:ss.fff tt", and a pattern without seconds comes back unchanged.
        return Regex.Replace(timePattern, "(:ss|:s)", $"$1{millisSeparator}");
    }
}
