/*
 * Builds the settings row for one side-profile range: a checkbox that turns the range on or off,
 * and color pickers whose changes are written straight into the range's content settings.
 * OnInitialize creates and initializes the child controllers, OnPopulate fills them from the
 * model, and SubscribeEvents wires their ValueChanged events. SubscribeEvents dereferences those
 * children, so it depends on OnInitialize having run first. The custom-range subclass adds From
 * and To date pickers. They show times in the selected time zone while the model keeps UTC, and
 * they reload the range whenever its interval changes.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;

namespace VolumeAnalysisPlugin.PluginTypes.LeftProfilePluginType;

/// <summary>
/// Edits one ChartSideProfileRendererItem through a checkbox and three color pickers: a single
/// volume color, plus the Buy and Sell delta colors.
/// </summary>
internal class RangeItemViewController : TemplateViewController
{
    private CheckBoxViewController checkBox;
    private ColorPickerViewController defaultColorPicker;
    private ColorPickerViewController positiveColorPicker;
    private ColorPickerViewController negativeColorPicker;

    /// <summary>
    /// The range item this row reads and writes. The subclass hides it with a field of the more
    /// specific item type, assigned from the same constructor argument.
    /// </summary>
    private readonly ChartSideProfileRendererItem model;

    public RangeItemViewController(IHtmlBindable bindedObject, ChartSideProfileRendererItem rangeItem, string parentId = null)
        : base(bindedObject, "sideProfile:list-element", parentId)
    {
        model = rangeItem;
    }
        
    /// <summary>
    /// Lets a subclass render the row from its own html template while sharing the model and child
    /// wiring.
    /// </summary>
    protected RangeItemViewController(IHtmlBindable bindedObject, string templateName, ChartSideProfileRendererItem rangeItem, string parentId = null)
        : base(bindedObject, templateName, parentId)
    {
        model = rangeItem;
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        // Each child's element id is the row's ElementId plus a suffix. For example, if ElementId
        // is "r1", the checkbox is "r1:checkBox" and the volume picker is "r1:default".
        checkBox = new CheckBoxViewController(BindedObject, ElementId + ":" + ID.CHECKBOX);

        defaultColorPicker = new ColorPickerViewController(BindedObject, ElementId + ":default") {OwnerPlugin = OwnerPlugin};
        positiveColorPicker = new ColorPickerViewController(BindedObject, ElementId + ":positive");
        negativeColorPicker = new ColorPickerViewController(BindedObject, ElementId + ":negative");

        checkBox.Initialize();

        defaultColorPicker.Initialize();
        positiveColorPicker.Initialize();
        negativeColorPicker.Initialize();

        // A new row starts in one-color mode, with only the volume picker visible.
        UseOneColorMode();
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();

        checkBox.ValueChanged += CheckBox_ValueChanged;

        defaultColorPicker.ValueChanged += DefaultColorPicker_ValueChanged;
        positiveColorPicker.ValueChanged += PositiveColorPicker_ValueChanged;
        negativeColorPicker.ValueChanged +=  NegativeColorPicker_ValueChanged;
    }


    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();

        checkBox.ValueChanged -= CheckBox_ValueChanged;

        defaultColorPicker.ValueChanged -= DefaultColorPicker_ValueChanged;
        positiveColorPicker.ValueChanged -= PositiveColorPicker_ValueChanged;
        negativeColorPicker.ValueChanged -= NegativeColorPicker_ValueChanged;
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();
            
        checkBox.Populate();

        defaultColorPicker.Populate();
        positiveColorPicker.Populate();
        negativeColorPicker.Populate();

        // Runs after every picker's Populate, so the model's colors are the last values set on
        // them.
        PopulateColorControllers();

        // The checkbox caption is the range Id as it stands, not a localized text.
        checkBox.Label = model.Id;
        checkBox.Checked = model.Enabled;
    }

    public override void Localize()
    {
        base.Localize();

        // Writes the localized Buy and Sell captions into the positive and negative picker
        // elements.
        BindedObject.UpdateHtml($"{ElementId}:positive:color_picker", HtmlAction.Content, loc._("Buy"));
        BindedObject.UpdateHtml($"{ElementId}:negative:color_picker", HtmlAction.Content, loc._("Sell"));
    }

    /// <summary>
    /// The volume picker shows VolumeColor only. TradeColor is not read back here, although a
    /// change on that picker writes both colors.
    /// </summary>
    internal void PopulateColorControllers()
    {
        positiveColorPicker.Color = model.ContentSettings.DeltaPositiveColor;
        negativeColorPicker.Color = model.ContentSettings.DeltaNegativeColor;
        defaultColorPicker.Color = model.ContentSettings.VolumeColor;
    }

    /// <summary>
    /// Copies the checkbox state into the model, then enables or disables all three pickers from
    /// model.Enabled. Both the "disabled" CSS class and the Enabled property are set, so the
    /// pickers' look matches whether they accept input. The cast expects the sender to be a
    /// CheckBoxViewController.
    /// </summary>
    protected virtual void CheckBox_ValueChanged(ViewController viewController)
    {
        model.SetEnabled( (viewController as CheckBoxViewController).Checked );

        if (model.Enabled)
        {
            defaultColorPicker.RemoveClass("disabled");
            positiveColorPicker.RemoveClass("disabled");
            negativeColorPicker.RemoveClass("disabled");
        }
        else
        {
            defaultColorPicker.AddClass("disabled");
            positiveColorPicker.AddClass("disabled");
            negativeColorPicker.AddClass("disabled");
        }
        defaultColorPicker.Enabled = model.Enabled;
        positiveColorPicker.Enabled = model.Enabled;
        negativeColorPicker.Enabled = model.Enabled;
    }

    /// <summary>
    /// The sender is cast to ColorPickerViewController, so this handler and the next two expect the
    /// picker that raised the event.
    /// </summary>
    private void NegativeColorPicker_ValueChanged(ViewController viewController)
    {
        model.ContentSettings.DeltaNegativeColor = (viewController as ColorPickerViewController).Color;
    }

    private void PositiveColorPicker_ValueChanged(ViewController viewController)
    {
        model.ContentSettings.DeltaPositiveColor = (viewController as ColorPickerViewController).Color;
    }

    /// <summary>
    /// One color drives two settings, so trade and volume are always drawn in the same color from
    /// this row.
    /// </summary>
    private void DefaultColorPicker_ValueChanged(ViewController viewController)
    {
        var color = (viewController as ColorPickerViewController).Color;

        model.ContentSettings.TradeColor = color;
        model.ContentSettings.VolumeColor = color;
    }

    /// <summary>
    /// Hides the volume picker and shows the Buy and Sell pickers by toggling each element's class
    /// with "false" or "true". UseOneColorMode below does the reverse.
    /// </summary>
    internal void UseTwoColorsMode()
    {
        BindedObject.UpdateHtml($"{ElementId}:default:color_picker", HtmlAction.ToggleClassByBool, "false");
        BindedObject.UpdateHtml($"{ElementId}:positive:color_picker", HtmlAction.ToggleClassByBool, "true");
        BindedObject.UpdateHtml($"{ElementId}:negative:color_picker", HtmlAction.ToggleClassByBool, "true");
    }

    internal void UseOneColorMode()
    {
        BindedObject.UpdateHtml($"{ElementId}:default:color_picker", HtmlAction.ToggleClassByBool, "true");
        BindedObject.UpdateHtml($"{ElementId}:positive:color_picker", HtmlAction.ToggleClassByBool, "false");
        BindedObject.UpdateHtml($"{ElementId}:negative:color_picker", HtmlAction.ToggleClassByBool, "false");
    }
}

/// <summary>
/// Row for a custom range. It adds From and To date pickers, and shows or hides the whole row as
/// the range is switched on or off.
/// </summary>
internal sealed class CustomRangeItemViewController : RangeItemViewController
{
    /// <summary>
    /// Cast with as, so the item passed in must be a ChartSideProfileRendererChartCustomRangeItem
    /// for the date logic below to work.
    /// </summary>
    private new readonly ChartSideProfileRendererChartCustomRangeItem model;
    private DateTimeViewController fromDateTime, toDateTime;
    /// <summary>
    /// Last state pushed to the page. It starts true, so a model that is enabled at first Populate
    /// causes no html update, while a disabled one triggers Hide.
    /// </summary>
    private bool enabled;

    public bool Enabled
    {
        get => enabled;
        set
        {
            // The row's "active" state is sent to the page only when SetValue reports that the
            // value changed.
            if (!SetValue(ref enabled, value, null, nameof(Enabled))) 
                return;

            BindedObject.UpdateHtml(ElementId, enabled ? HtmlAction.Show : HtmlAction.Hide, "active");
        }
    }

    public CustomRangeItemViewController(IHtmlBindable bindedObject, ChartSideProfileRendererItem rangeItem, string parentId = null)
        : base(bindedObject, "customRange:sideProfile:list-element", rangeItem, parentId)
    {
        model = rangeItem as ChartSideProfileRendererChartCustomRangeItem;
        enabled = true;
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        fromDateTime = new DateTimeViewController(BindedObject, ElementId + ":datePicker:from") {OwnerPlugin = OwnerPlugin};
        toDateTime =  new DateTimeViewController(BindedObject, ElementId + ":datePicker:to") {OwnerPlugin = OwnerPlugin};

        fromDateTime.Initialize();
        toDateTime.Initialize();

        // Whether the dates can be edited is fixed here from AllowRangeSettings. Toggling the
        // checkbox later does not change it.
        fromDateTime.Enabled = model.AllowRangeSettings;
        toDateTime.Enabled = model.AllowRangeSettings;
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        fromDateTime.Populate();
        // The model holds UTC, so each bound is converted to the selected time zone for display.
        fromDateTime.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone( model.CurrentInterval.From);
        toDateTime.Populate();
        toDateTime.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone( model.CurrentInterval.To);
        // Keeps the To picker from offering dates before From. When From is empty,
        // DateTime.MinValue leaves To unrestricted.
        toDateTime.MinDate = fromDateTime.SelectedDate ?? DateTime.MinValue;

        Enabled = model.Enabled;
    }

    protected override void CheckBox_ValueChanged(ViewController viewController)
    {
        base.CheckBox_ValueChanged(viewController);
        // Runs after the base handler has updated model.Enabled, so the row's shown state follows
        // the new value.
        Enabled = model.Enabled;
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();

        fromDateTime.ValueChanged += FromDateTime_ValueChanged;
        toDateTime.ValueChanged += ToDateTime_ValueChanged;
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();

        fromDateTime.ValueChanged -= FromDateTime_ValueChanged;
        toDateTime.ValueChanged -= ToDateTime_ValueChanged;
    }

    /// <summary>
    /// Converts the picked From to UTC, treating an empty picker as DateTime.MinValue. If To now
    /// falls before From, To is moved to one day after From. For example, with From set to the 10th
    /// and To on the 5th, To becomes the 11th and its picker is updated. The model then gets the
    /// new interval and reloads.
    /// </summary>
    private void FromDateTime_ValueChanged(ViewController viewController)
    {
        var fromDateTime = viewController as DateTimeViewController;
        var newFromDate = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC( fromDateTime.SelectedDate ?? DateTime.MinValue);
        var toDate = model.CurrentInterval.To;

        // An unchanged From returns before touching the To picker or reloading the model.
        if (model.CurrentInterval.From == newFromDate)
            return;

        if (toDate < newFromDate)
        {
            toDate = newFromDate.AddDays(1);
            toDateTime.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone( toDate);
        }

        toDateTime.MinDate = newFromDate;
        model.SetInterval(newFromDate, toDate);
        model.Reload(false);
    }

    /// <summary>
    /// An empty To picker is treated as DateTime.MaxValue before conversion to UTC. Unlike the From
    /// handler, this one does not compare the new To against From.
    /// </summary>
    private void ToDateTime_ValueChanged(ViewController viewController)
    {
        var toDate = (viewController as DateTimeViewController).SelectedDate ?? DateTime.MaxValue;

        toDate = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(toDate);

        if (model.CurrentInterval.To == toDate)
            return;

        model.SetInterval(model.CurrentInterval.From, toDate);
        model.Reload(false);
    }

    public override void Localize()
    {
        base.Localize();

        fromDateTime.Label = loc._("From");
        toDateTime.Label = loc._("To");
    }
}

/// <summary>
/// Element ids shared with the plugin's other panel types. They are static fields that are not
/// readonly.
/// </summary>
public static class ID
{
    public static string SETTINGS = "settingssideProfile";
    public static string WINDOW = "sideProfile";
    public static string VISIBLE = "sideProfile:visible";
    public static string SHOW_POC = "sideProfile:highlight";
    public static string SHOW_VA = "sideProfile:showVA";
    public static string VA_VIEW = "sideProfile:vaView";
    public static string DATASOURCE = "datasource";
    public static string CHECKBOX = "checkBox";
}
