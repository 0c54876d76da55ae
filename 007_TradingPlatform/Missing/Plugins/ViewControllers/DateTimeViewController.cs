using System.Globalization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;

/// <summary>
/// A date/time picker (the repository lacks it; written from its callers). The value box shows
/// SelectedDate in the picker's Format and takes a typed value on change; the calendar button opens
/// the host's date picker popup (plugin "DatePickerPopupPlugin": initial date, MinDate, MaxDate and an
/// update action), whose pick replaces the date and keeps the time of day. Values outside
/// MinDate..MaxDate are refused and the box shows the current value again.
/// </summary>
public class DateTimeViewController : ViewController
{
    public const string DatePickerPluginName = "DatePickerPopupPlugin";
    private const string MinDateParameter = "MinDate";
    private const string MaxDateParameter = "MaxDate";

    private readonly ButtonViewController calendarButton;
    private string label;
    private DateTime? selectedDate;
    private DatePickerFormat format = DatePickerFormat.DateAndTime;
    private DateTime minDate = DateTime.MinValue;
    private DateTime maxDate = DateTime.MaxValue;

    public DateTimeViewController(IHtmlBindable bindedObject, string elementId)
        : base(bindedObject, elementId)
    {
        this.calendarButton = new ButtonViewController(bindedObject, elementId + "_calendar");
    }

    [Bindable("label")]
    public string Label
    {
        get => this.label;
        set
        {
            if (this.SetValue(ref this.label, value))
                this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.SetInnerHtml, this.label);
        }
    }

    /// <summary>The picked date and time (in the time zone the caller shows); null when cleared.</summary>
    [Bindable("value")]
    public DateTime? SelectedDate
    {
        get => this.selectedDate;
        set
        {
            if (this.SetValue(ref this.selectedDate, value))
            {
                this.ShowValue();
                this.OnValueChanged();
            }
        }
    }

    public DatePickerFormat Format
    {
        get => this.format;
        set
        {
            this.format = value;
            this.ShowValue();
        }
    }

    /// <summary>The earliest date that can be picked; DateTime.MinValue (or default) for no limit.</summary>
    public DateTime MinDate
    {
        get => this.minDate;
        set => this.minDate = value == default ? DateTime.MinValue : value;
    }

    /// <summary>The latest date that can be picked; DateTime.MaxValue (or default) for no limit.</summary>
    public DateTime MaxDate
    {
        get => this.maxDate;
        set => this.maxDate = value == default ? DateTime.MaxValue : value;
    }

    /// <summary>The text form of a date in this picker's format (invariant culture).</summary>
    public string FormatValue(DateTime? value) => value?.ToString(this.FormatString, CultureInfo.InvariantCulture) ?? string.Empty;

    /// <summary>Reads a typed value: the picker's format first, then any invariant date; a time-only format keeps the current date.</summary>
    public bool TryParseValue(string text, out DateTime value)
    {
        if (!DateTime.TryParseExact(text, this.FormatString, CultureInfo.InvariantCulture, DateTimeStyles.None, out value)
            && !DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out value))
            return false;

        if (this.format is DatePickerFormat.LongTime or DatePickerFormat.ShortTime)
            value = (this.selectedDate ?? DateTime.Today).Date + value.TimeOfDay;
        return true;
    }

    private string FormatString => this.format switch
    {
        DatePickerFormat.Date => "yyyy-MM-dd",
        DatePickerFormat.LongTime => "HH:mm:ss",
        DatePickerFormat.ShortTime => "HH:mm",
        DatePickerFormat.DateAndTimeSeconds => "yyyy-MM-dd HH:mm:ss",
        _ => "yyyy-MM-dd HH:mm",
    };

    protected override void OnInitialize()
    {
        base.OnInitialize();
        this.calendarButton.Initialize();
        this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.SetAttributeFor, this.ValueId);
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();
        this.calendarButton.Populate();
        this.calendarButton.Visible = this.format is not (DatePickerFormat.LongTime or DatePickerFormat.ShortTime);
        this.ShowValue();
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();
        this.BindedObject.AddEventHandler(this.ValueId, BrowserEvents.Change, this.OnValueTyped, true, BrowserEventsData.Text);
        this.calendarButton.Click += this.OnCalendarClick;
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();
        this.BindedObject.RemoveEventHandler(this.ValueId, BrowserEvents.Change, this.OnValueTyped);
        this.calendarButton.Click -= this.OnCalendarClick;
    }

    protected override void UpdateEnability()
    {
        base.UpdateEnability();
        this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.SetDisabled, (!this.Enabled).ToString());
        if (this.calendarButton != null)
            this.calendarButton.Enabled = this.Enabled;
    }

    public override void Dispose()
    {
        base.Dispose();
        this.calendarButton.Dispose();
    }

    private void ShowValue() => this.BindedObject?.UpdateHtml(this.ValueId, HtmlAction.SetValueString, this.FormatValue(this.selectedDate));

    private void OnValueTyped(string elementId, object args)
    {
        if (args is not string text)
            return;

        if (string.IsNullOrWhiteSpace(text))
            this.SelectedDate = null;
        else if (this.TryParseValue(text, out var value) && value >= this.minDate && value <= this.maxDate)
            this.SelectedDate = value;
        else
            this.ShowValue();
    }

    private void OnCalendarClick(object sender, EventArgs e)
    {
        var parameters = new PluginParameters(PluginParameters.PARAMETER, this.selectedDate ?? DateTime.Now)
        {
            { MinDateParameter, this.minDate },
            { MaxDateParameter, this.maxDate },
            { PluginParameters.UPDATE_ACTION, new Action<DateTime>(this.OnDatePicked) },
        };
        Application.Instance?.SendCommand(new ApplicationCommandOpenPlugin { Name = DatePickerPluginName, Parameters = parameters });
    }

    private void OnDatePicked(DateTime date)
    {
        var value = date.Date + (this.selectedDate?.TimeOfDay ?? TimeSpan.Zero);
        if (value >= this.minDate && value <= this.maxDate)
            this.SelectedDate = value;
    }
}
