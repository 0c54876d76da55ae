/*
 * Binds an alert's repeat-actions settings to a checkbox and two whole-number fields, one for the
 * maximum repeat count and one for the period in minutes. OnPopulate loads all three controls from
 * AlertData. Each change handler writes its value back to the model and raises this controller's
 * ValueChanged. Both numeric fields are enabled only while repeating is switched on.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers;

public class RepeatActionsParametersController : TemplateViewController
{
    private const string templateName = $"Alert:RepeatActionsParameters";
    
    private AlertData alertData;
    
    /// <summary>
    /// The three child controls bind to the fixed ids "RepeatAlertActions", "RepeatMaxCount" and
    /// "RepeatPeriodMinutes"; the templateName parameter, not the private constant, goes to the
    /// base constructor.
    /// </summary>
    public RepeatActionsParametersController(IHtmlBindable bindedObject, string templateName, AlertData alertData, string parentId = default) : base(bindedObject, templateName, parentId)
    {
        this.alertData = alertData;
        repeatCheckBox = new CheckBoxViewController(BindedObject, $"RepeatAlertActions");
        maxCountNumeric = new NumericViewController(BindedObject, $"RepeatMaxCount");
        periodNumeric = new NumericViewController(BindedObject, $"RepeatPeriodMinutes");
    }

    private CheckBoxViewController repeatCheckBox;

    private NumericViewController maxCountNumeric;

    private NumericViewController periodNumeric;

    protected override void OnInitialize()
    {
        base.OnInitialize();
        repeatCheckBox.Initialize();
        repeatCheckBox.ValueChanged += RepeatCheckBox_ValueChanged;
        maxCountNumeric.Initialize();
        // Both fields accept whole numbers from 1 to 1000 in steps of 1, so the int casts in the
        // handlers get values within that range.
        maxCountNumeric.Minimum = 1m;
        maxCountNumeric.Maximum = 1000m;
        maxCountNumeric.DecimalPlaces = 0;
        maxCountNumeric.Increment = 1m;
        maxCountNumeric.ValueChanged += MaxCount_ValueChanged;
        // These unit strings are placeholders; Localize replaces both with localized, plural-aware
        // text when it runs.
        maxCountNumeric.Dimension = $"pc";
        periodNumeric.Initialize();
        periodNumeric.Minimum = 1m;
        periodNumeric.Maximum = 1000m;
        periodNumeric.DecimalPlaces = 0;
        periodNumeric.Increment = 1m;
        periodNumeric.ValueChanged += Period_ValueChanged;
        periodNumeric.Dimension = $"min";
    }

    /// <summary>
    /// Stores the flag first, because UpdateNumericEnability reads alertData.RepeatAlertActions and
    /// not the checkbox.
    /// </summary>
    private void RepeatCheckBox_ValueChanged(ViewController? sender)
    {
        alertData.RepeatAlertActions = repeatCheckBox.Checked;
        UpdateNumericEnability();
        OnValueChanged(null);
    }

    private void Period_ValueChanged(ViewController? sender)
    {
        // The decimal is cast to int; with zero decimal places a displayed 15 is stored as
        // RepeatPeriodMinutes 15.
        alertData.RepeatPeriodMinutes = (int)periodNumeric.Value;
        OnValueChanged(null);
    }

    private void MaxCount_ValueChanged(ViewController? sender)
    {
        alertData.RepeatMaxCount = (int)maxCountNumeric.Value;
        OnValueChanged(null);
    }

    private void UpdateNumericEnability()
    {
        // A single chained assignment gives both fields the same enabled state, which follows the
        // model's repeat flag.
        maxCountNumeric.Enabled = periodNumeric.Enabled = alertData.RepeatAlertActions;
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();
        repeatCheckBox.Populate();
        repeatCheckBox.Checked = alertData.RepeatAlertActions;
        maxCountNumeric.Populate();
        // The stored ints are widened to decimal for the numeric controls, the reverse of the
        // casts in the change handlers.
        maxCountNumeric.Value = (decimal)alertData.RepeatMaxCount;
        periodNumeric.Populate();
        periodNumeric.Value = (decimal)alertData.RepeatPeriodMinutes;
        UpdateNumericEnability();
    }

    /// <summary>
    /// Handlers are removed before each child is disposed, and the null checks allow Dispose after
    /// a partial construction.
    /// </summary>
    public override void Dispose()
    {
        if (repeatCheckBox != default)
        {
            repeatCheckBox.ValueChanged -= RepeatCheckBox_ValueChanged;
            repeatCheckBox.Dispose();
        }
        if (maxCountNumeric != default)
        {
            maxCountNumeric.ValueChanged -= MaxCount_ValueChanged;
            maxCountNumeric.Dispose();
        }
        if (periodNumeric != default)
        {
            periodNumeric.ValueChanged -= Period_ValueChanged;
            periodNumeric.Dispose();
        }
        base.Dispose();
    }

    public override void Localize()
    {
        base.Localize();
        repeatCheckBox.Label = loc._("Alert:RepeatAlertActions");
        maxCountNumeric.Dimension = loc._("DateTimeUnits:{=c|some_one:times|some_few:times|some_many:times}");
        periodNumeric.Dimension = loc._("DateTimeUnits:{=n|some_one:minutes|some_few:minutes|some_many:minutes}");
    }
}
