/*
 * Binds an alert's expiry settings to a checkbox and a date-time picker. OnPopulate loads both
 * controls from AlertData, and the change handlers write edits back and raise this controller's
 * ValueChanged. The expiry time is stored in UTC but shown in the user's selected time zone. The
 * picker is enabled only while the expire flag is set.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers;

public class ExpiryAlertParametersController : TemplateViewController
{
    private const string templateName = $"Alert:ExpiryAlertParameters";
    private AlertData alertData;
    private DateTimeViewController.DateTimeViewController expiryTimeController;
    private const string expiryTime = $"expiryTime";
    private const string expire = $"expire";
    private CheckBoxViewController expireCheckBox;

    /// <summary>
    /// The templateName parameter, not the private constant of the same name, is what reaches the
    /// base constructor; the child controls bind to the fixed ids "expire" and "expiryTime".
    /// </summary>
    public ExpiryAlertParametersController(IHtmlBindable bindedObject, string templateName, AlertData alertData, string parentId = default) : base(bindedObject, templateName, parentId)
    {
        this.alertData = alertData;
        expireCheckBox = new CheckBoxViewController(BindedObject, expire);
        expiryTimeController = new DateTimeViewController.DateTimeViewController(BindedObject, expiryTime);
    }
    
    protected override void OnInitialize()
    {
        base.OnInitialize();
        expireCheckBox.Initialize();
        expireCheckBox.ValueChanged += ExpireCheckBox_ValueChanged;
        expiryTimeController.Initialize();
        expiryTimeController.ValueChanged += ExpiryTime_ValueChanged;
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();
        expireCheckBox.Populate();
        expireCheckBox.Checked = alertData.Expire;
        expiryTimeController.Populate();
        // The stored UTC value is converted into the selected time zone for display, the reverse
        // of the conversion in ExpiryTime_ValueChanged.
        expiryTimeController.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(alertData.ExpiryTime);
        UpdateExpiryTimeEnability();
    }

    private void ExpiryTime_ValueChanged(ViewController? sender)
    {
        // The picker is assumed to hold a date, because Value on a null nullable throws; the
        // chosen local time is converted back to UTC before it is stored.
        alertData.ExpiryTime = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(expiryTimeController.SelectedDate!.Value);
        OnValueChanged(null);
    }

    /// <summary>
    /// The model flag is updated before the enability refresh, because UpdateExpiryTimeEnability
    /// reads the flag from alertData, not from the checkbox.
    /// </summary>
    private void ExpireCheckBox_ValueChanged(ViewController? sender)
    {
        alertData.Expire = expireCheckBox.Checked;
        UpdateExpiryTimeEnability();
        OnValueChanged(null);
    }

    private void UpdateExpiryTimeEnability()
    {
        expiryTimeController.Enabled = alertData.Expire;
    }

    /// <summary>
    /// Each child is unsubscribed before it is disposed, and the null checks let Dispose run even
    /// if the constructor did not finish.
    /// </summary>
    public override void Dispose()
    {
        if(expireCheckBox!=default)
        {
            expireCheckBox.ValueChanged -= ExpireCheckBox_ValueChanged;
            expireCheckBox.Dispose();
        }
        if (expiryTimeController != default)
        {
            expiryTimeController.ValueChanged -= ExpiryTime_ValueChanged;
            expiryTimeController.Dispose();
        }
        base.Dispose();
    }

    public override void Localize()
    {
        base.Localize();
        expireCheckBox.Label = loc._("Alert:ExpireAt");
    }
}
