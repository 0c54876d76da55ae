/*
 * Backs the simple alert editor. A converter chosen by monitor type turns the expression container
 * into a flat list of setting items and back again. Two action wrappers hold the notification and
 * sound settings that four bound properties edit. Either Populate overload must run first, because
 * it creates the converter that UpdateDescription and CreateAlertMonitorParameters use without
 * checking. Edits made through ChangedCommand can rebuild the container and regenerate the
 * settings list, and saving packs the container built from the current settings together with both
 * wrappers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using AlertsManagerPanel.Business;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.AlertMonitors;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc.AlertMonitorSettingsConverters;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

namespace AlertsManagerPanel.ViewModel
{
  internal class SimpleAlertMonitorViewModel : AlertMonitorViewModel
  {
    private IList<SettingItem> settings;
    private bool isSendNotificationAllowed;
    private string notificationText;
    private bool isPlaySoundEnabled;
    private string soundPath;
    private IAlertMonitorSettingsConverter converter;
    /// <summary>
    /// Both wrappers are created once from default settings and changed in place by the property
    /// setters; CreateAlertMonitorParameters hands out these same instances.
    /// </summary>
    private readonly ActionWrapper notificationWrapper;
    private readonly ActionWrapper playSoundWrapper;
    /// <summary>
    /// Supplies the expression model factory and four literal operands (integer, double, string and
    /// date-time) to the expression builder used in OnChanged.
    /// </summary>
    private readonly ExpressionContainerViewControllerContext context;

    [Bindable("settings")]
    private IList<SettingItem> Settings
    {
      get => this.settings;
      set => this.SetValue<IList<SettingItem>>(ref this.settings, value, propertyName: nameof (Settings));
    }

    [Bindable("isSendNotificationEnabled")]
    private bool IsSendNotificationEnabled
    {
      get => this.isSendNotificationAllowed;
      set
      {
        // The wrapper is written only when SetValue reports a real change, so assigning the same
        // value leaves the wrapper's settings alone.
        if (!this.SetValue<bool>(ref this.isSendNotificationAllowed, value, propertyName: nameof (IsSendNotificationEnabled)))
          return;
        this.notificationWrapper.Settings.UpdateItemValue("Enabled", (object) value);
      }
    }

    [Bindable("notificationText")]
    private string NotificationText
    {
      get => this.notificationText;
      set
      {
        if (!this.SetValue<string>(ref this.notificationText, value, propertyName: nameof (NotificationText)))
          return;
        this.notificationWrapper.Settings.UpdateItemValue("Text", (object) value);
      }
    }

    [Bindable("isPlaySoundEnabled")]
    private bool IsPlaySoundEnabled
    {
      get => this.isPlaySoundEnabled;
      set
      {
        if (!this.SetValue<bool>(ref this.isPlaySoundEnabled, value, propertyName: nameof (IsPlaySoundEnabled)))
          return;
        this.playSoundWrapper.Settings.UpdateItemValue("Enabled", (object) value);
      }
    }

    [Bindable("soundPath")]
    private string SoundPath
    {
      get => this.soundPath;
      set
      {
        if (!this.SetValue<string>(ref this.soundPath, value, propertyName: nameof (SoundPath)))
          return;
        this.playSoundWrapper.Settings.UpdateItemValue("SoundPath", (object) value);
      }
    }

    [Bindable("changedCommand")]
    private ICommand ChangedCommand { get; }

    public SimpleAlertMonitorViewModel(Action<object> onCancel)
      : base(onCancel)
    {
      this.notificationWrapper = new ActionWrapper(MessageCustomAction.DefaultSettings);
      this.playSoundWrapper = new ActionWrapper(SoundCustomAction.DefaultSettingsForAlert);
      this.ChangedCommand = (ICommand) new BindingCommand(new Action<object>(this.OnChanged));
      this.context = new ExpressionContainerViewControllerContext()
      {
        Factory = (IExpressionModelFactory) new AlertMonitorExpressionModelFactory(),
        AvailableOperands = (IList<IExpressionOperand>) new IExpressionOperand[4]
        {
          (IExpressionOperand) new CustomIntegerOperand(0),
          (IExpressionOperand) new CustomDoubleOperand(0.0),
          (IExpressionOperand) new CustomStringOperand(""),
          (IExpressionOperand) new CustomDateTimeOperand(default (DateTime))
        }
      };
    }

    public override void Populate(IAlertMonitor alertMonitor)
    {
      base.Populate(alertMonitor);
      this.converter = AlertMonitorFactory.Instance.CreateConverter(alertMonitor.Type);
      // Reads the ExpressionContainer that base.Populate has just set, so this call must follow
      // it.
      this.Settings = this.converter.GetSettings(this.ExpressionContainer);
      // A monitor that isn't an ISimpleAlertMonitor keeps the wrappers' default notification and
      // sound settings.
      if (!(alertMonitor is ISimpleAlertMonitor simpleAlertMonitor))
        return;
      // Each assignment also goes through its setter into the matching wrapper.
      this.IsSendNotificationEnabled = simpleAlertMonitor.IsSendNotificationEnabled;
      this.NotificationText = simpleAlertMonitor.NotificationText;
      this.IsPlaySoundEnabled = simpleAlertMonitor.IsPlaySoundEnabled;
      this.SoundPath = simpleAlertMonitor.SoundPath;
    }

    public override void Populate(AlertMonitorParameters alertMonitorParameters)
    {
      base.Populate(alertMonitorParameters);
      this.converter = AlertMonitorFactory.Instance.CreateConverter(alertMonitorParameters.AlertMonitorType);
      this.Settings = this.converter.GetSettings(this.ExpressionContainer);
      // The first wrapper whose ActionCode is 1 supplies the notification fields. A missing key
      // keeps the current value, so a wrapper with "Enabled" but no "Text" changes only the
      // enabled flag.
      ActionWrapper actionWrapper1 = ((IEnumerable<ActionWrapper>) alertMonitorParameters.Actions).FirstOrDefault<ActionWrapper>((Func<ActionWrapper, bool>) (aw => aw.Settings.TryGetValue<int>("ActionCode", out int code) && code == 1));
      if (actionWrapper1 != null)
      {
        this.IsSendNotificationEnabled = actionWrapper1.Settings.GetValueOrDefault<bool>(this.IsSendNotificationEnabled, "Enabled");
        this.NotificationText = actionWrapper1.Settings.GetValueOrDefault<string>(this.NotificationText, "Text");
      }
      // The first wrapper with ActionCode 2 supplies the sound fields in the same way; if there is
      // none, the sound defaults stay.
      ActionWrapper actionWrapper2 = ((IEnumerable<ActionWrapper>) alertMonitorParameters.Actions).FirstOrDefault<ActionWrapper>((Func<ActionWrapper, bool>) (aw => aw.Settings.TryGetValue<int>("ActionCode", out int code) && code == 2));
      if (actionWrapper2 == null)
        return;
      this.IsPlaySoundEnabled = actionWrapper2.Settings.GetValueOrDefault<bool>(this.IsPlaySoundEnabled, "Enabled");
      this.SoundPath = actionWrapper2.Settings.GetValueOrDefault<string>(this.SoundPath, "SoundPath");
    }

    private void OnChanged(object obj)
    {
      SettingItem settingItem;
      // Commands without a setting item are ignored, and so are commands that arrive before
      // Populate has created a converter.
      if (!(obj is SettingItemViewController itemViewController) || (settingItem = itemViewController.SettingItem) == null || this.converter == null)
        return;
      // A setting that needs no repopulate changes only its item; the container is rebuilt later,
      // in UpdateDescription or on save.
      if (this.converter.IsRepopulateRequired(settingItem))
      {
        this.ExpressionContainer = this.converter.GetExpressionContainer(this.Settings);
        // Only the first expression of the first list is used; an empty container stops here, and
        // the settings list is left as it was.
        IExpression expression = this.ExpressionContainer.ExpressionLists.FirstOrDefault<IExpressionList>()?.Expressions.FirstOrDefault<IExpression>();
        if (expression == null)
          return;
        // Passes the expression's own left operand back through the builder, which works with the
        // context's operands, before the settings are read back from the modified container.
        new AlertMonitorExpressionBuilder(expression, this.context).ChangeLeftOperand(expression.LeftOperand);
        this.Settings = this.converter.GetSettings(this.ExpressionContainer);
      }
    }

    public override void UpdateDescription()
    {
      // Rebuilds the container from the current settings first, so the base description reflects
      // edits not yet saved.
      this.ExpressionContainer = this.converter.GetExpressionContainer(this.Settings);
      base.UpdateDescription();
    }

    protected override AlertMonitorParameters CreateAlertMonitorParameters()
    {
      AlertMonitorParameters alertMonitorParameters = base.CreateAlertMonitorParameters();
      // The record copy keeps the base values and replaces only the container and the actions,
      // which are listed with notification first and sound second.
      alertMonitorParameters = alertMonitorParameters with
      {
        ExpressionContainer = this.converter.GetExpressionContainer(this.Settings),
        Actions = new ActionWrapper[2]
        {
          this.notificationWrapper,
          this.playSoundWrapper
        }
      };
      return alertMonitorParameters;
    }
  }
}
