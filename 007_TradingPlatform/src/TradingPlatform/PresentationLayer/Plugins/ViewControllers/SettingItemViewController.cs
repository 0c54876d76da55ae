using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.ViewModelBases;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewControllers;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    /// <summary>
    /// Represents abstract setting item view controller
    /// </summary>
    public abstract partial class SettingItemViewController : TemplateViewController
    {
        #region Fields

        private SettingItem settingItem;
        protected Binding LabelBinding;
        private CheckBoxViewController checkBoxViewController;

        #endregion Fields

        #region Properties

        /// <summary>
        /// Set from the constructor and cleared to null on Dispose. Code that runs after Dispose
        /// cannot rely on it.
        /// </summary>
        public SettingItem SettingItem { get => settingItem; private set => settingItem = value; }

        #endregion Properties

        #region Methods

        /// <summary>
        /// Builds, initializes and binds the editor for one setting item. A custom factory is tried
        /// first. If it returns null, the editor is chosen by the item's Type.
        /// </summary>
        public static SettingItemViewController CreateController(IHtmlBindable bindedObject, SettingItem settingItem,
           string parentId = null, ViewControllerFactory customFactory = null)
        {
            SettingItemViewController result = null;

            // A non-null result from the custom factory replaces the built-in choice, even for
            // types that have a built-in editor.
            if (customFactory != null)
                result = customFactory(bindedObject, settingItem, parentId);

            // Passing a null customFactory skips the factory step and goes straight to the
            // built-in choice.
            if (result == null)
            {
                switch (settingItem.Type)
                {
                    case SettingItemType.String:
                        result = new SettingItemStringViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.Symbol:
                        result = new SettingItemSymbolViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.SecretText:
                        result = new SettingItemPasswordViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.Long:
                        result = new SettingItemNumberViewController<long>(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.Selector:
                        result = new SettingItemSelectorViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.Int:
                        result = new SettingItemNumberViewController<int>(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.Double:
                        result = new SettingItemNumberViewController<double>(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.ILong:
                        result = new SettingItemNumberViewController<long>(bindedObject, settingItem, parentId);
                        break;
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.NullableDateTime:
                        result = new SettingItemNullableDateTimeViewController(bindedObject, settingItem, parentId);
                        break;
#endif
                    case SettingItemType.FileLookup:
                        result = new SettingItemFileViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.FolderLookup:
                        result = new SettingItemFileViewController(bindedObject, settingItem, parentId);
                        break;
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.TimeSpan:
                        result = new SettingItemTimeSpanViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.ResetTimeSpan:
                        result = new SettingItemResetTimeSpanViewController(bindedObject, settingItem, parentId);
                        break;
#endif
                    case SettingItemType.Radio:
                        result = new SettingItemRadioLocalizedViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.RSS:
                        result = new global::SettingViewControllers.RssSettingItemViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.Account:
                        result = new global::SettingViewControllers.AccountSettingItemViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.DateTime:
                        result = new SettingItemDateTimeViewController(bindedObject, settingItem, parentId);
                        break;
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.IndicatorComboBox:
                        result = new SettingItemIndicatorComboBoxViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.SettingItemIndicatorMultipleComboBox:
                        result = new SettingItemIndicatorMultipleComboBoxViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.WeekDayList:
                        result = new SettingItemWeekDayListViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT || AREA_CONDITION // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.Condition:
                        result = new Condition.SettingItemConditionViewController(bindedObject, settingItem, parentId);
                        break;
#endif
                    case SettingItemType.Alert:
                        result = new SettingItemAlertDataViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.Color:
                        result = new SettingItemColorViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.Boolean:
                        result = new Settings.SettingItemCheckBoxViewController(bindedObject, settingItem, GetTemplateId(nameof(Settings.SettingItemCheckBoxViewController)), parentId);
                        break;
                    case SettingItemType.Symbols:
                        result = new SettingItemSymbolViewController(bindedObject, settingItem, parentId);
                        break;
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.MultipleFilePath:
                        result = new SettingItemMultipleFilePathViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.ResetTimeFrame:
                        result = new SettingItemResetTimeFrameViewController(bindedObject, settingItem, parentId);
                        break;
#endif
                    case SettingItemType.LineOptions:
                        result = new SettingItemLineOptionsViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.TimeZone:
                        result = new SettingItemTimeZoneViewController(bindedObject, settingItem, parentId);
                        break;
#if AREA_EDITORS_OUT || AREA_EDITORS // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.FibonacciLevelOptions:
                        result = new SettingItemFibonacciLevelOptionsViewController(bindedObject, settingItem, parentId, g.qf.냞냕());
                        break;
#endif
#if AREA_EDITORS_OUT || AREA_EDITORS // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.IxvevioFibonacciLevelOptions:
                        result = new SettingItemIxvevioFibonacciLevelOptionsViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT || AREA_EDITORS // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.Point:
                        result = new SettingItemPointViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT || AREA_EDITORS // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.DrawingTimeFrameVisibilityItem:
                        result = new SettingItemDrawingTimeFrameVisibilityViewController(bindedObject, settingItem, parentId);
                        break;
#endif
                    case SettingItemType.LocalBoolean:
                        result = new SettingItemBooleanLocalizedViewController(bindedObject, settingItem, parentId);
                        break;
#if AREA_EDITORS_OUT || AREA_EDITORS // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.OAuthButton:
                        result = new SettingItemOAuthViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.NullableInt:
                        result = new SettingItemNullableIntViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT || AREA_CLUSTER_LEVELS // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.ClusterColoringLevelsCollection:
                        result = new SettingItemClusterColoringLevelsViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.KeyValue:
                        result = new SettingItemKeyValueViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.QuestradeButton:
                        result = new SettingItemQuestradeButtonViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.TDAmeritradeButton:
                        result = new SettingItemTDAmeritradeButtonViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.EtradeButton:
                        result = new SettingItemEtradeButtonViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.CopyButton:
                        result = new SettingItemCopyButtonViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.IBKRButton:
                        result = new SettingItemIBKRButtonViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT || AREA_CONDITION // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.Condition2:
                        result = new Condition.SettingItemConditionViewController(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.IntList:
                        result = new SettingItemNumberListViewController<int>(bindedObject, settingItem, parentId);
                        break;
#endif
#if AREA_EDITORS_OUT // this editor is not in the repository (or its area is not in the build yet)
                    case SettingItemType.DoubleList:
                        result = new SettingItemNumberListViewController<double>(bindedObject, settingItem, parentId);
                        break;
#endif
                    // The Custom type has no built-in editor. It asks the factory a second time,
                    // after the first call has already returned null, so the result here may also
                    // be null.
                    case SettingItemType.Custom:
                        // An action button (SettingItemAction, of the Custom kind) gets the action editor of
                        // SettingViewControllers, which nothing else creates.
                        // An iconed action (an expression's remove/settings buttons) gets src/_'s icon button.
                        if (customFactory == null && settingItem is SettingItemIconedAction)
                        {
                            result = new 냤.ActionBoardViewController(bindedObject, settingItem, parentId);
                            break;
                        }
                        if (customFactory == null && settingItem is SettingItemAction)
                        {
                            result = new global::SettingViewControllers.ActionSettingItemViewController(bindedObject, settingItem, parentId);
                            break;
                        }
                        if (customFactory == null)
                            throw new System.InvalidOperationException(g.qf.냞냀());
                        result = customFactory(bindedObject, settingItem, parentId);
                        break;
                    // The hotkeys list (SettingItemHotkeyList) had no case, so no editor was made for it.
                    case SettingItemType.HotkeyList:
                        result = new 넎.HotkeyListViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.DoubleWithLink:
                        result = new global::Pictures.SettingItemDoubleWithLinkViewController(bindedObject, settingItem, parentId);
                        break;
                    case SettingItemType.Alignment:
                        result = new Settings.SettingItemAlignmentViewController(bindedObject, settingItem, parentId);
                        break;
                    default:
                        // An unknown setting type throws rather than returning null.
                        throw new System.InvalidOperationException(g.qf.냞냀());
                }
            }

            // Only a null returned by the factory for the Custom type reaches this line. Every
            // built-in case creates an editor.
            if (result == null) return null;

            // Initialize runs before BindingContext is set, so the HTML exists when the bindings
            // first apply their values.
            result.Initialize();
            result.BindingContext = settingItem;

            return result;
        }


        #endregion Methods

        #region Ctors

        /// <summary>
        /// Initializes a new instance of <see cref="SettingItemViewController"/> class.
        /// </summary>
        /// <param name="bindedObject">A bindable object to this view controller</param>
        /// <param name="settingItem">A setting item associated with this view controller</param>
        /// <param name="templateName">A setting item template associated with this view controller</param>
        /// <param name="parentId">Parent html id</param>
        protected SettingItemViewController(IHtmlBindable bindedObject, SettingItem settingItem, string templateName, string parentId = null) : base(bindedObject, templateName, parentId)
        {
            this.SettingItem = settingItem;

            // The enable checkbox exists only when UseEnabilityToggler is set. Every use of it
            // below checks for null.
            if (this.SettingItem.UseEnabilityToggler)
            {
                this.checkBoxViewController = new CheckBoxViewController(bindedObject, ElementId + g.qf.냞냞());
            }
        }

        #endregion Ctors

        #region Interherit

        protected override void BindContext()
        {
            base.BindContext();
            // ApplyValue pushes the current bound values to the view as soon as each binding is
            // made.
            this.Bind(this, g.qf.냶냏()).ApplyValue();
            this.Bind(this, g.qf.냶널()).ApplyValue();

            if (this.checkBoxViewController != null)
            {
                this.Bind(this.checkBoxViewController, g.qf.냞냼(), g.qf.냶냏()).ApplyValue();
                // The label binding is kept so Localize can apply it again in a new language.
                this.LabelBinding = this.Bind(this.checkBoxViewController, g.qf.냶냙(), g.qf.냶냲()).WithConvertor(new StringToLocalizedStringConverter()).ApplyValue();
            }
        }

        /// <summary>
        /// Override this method to build Html elements of view controller
        /// </summary>
        protected override void OnInitialize()
        {
            base.OnInitialize();

            if (this.SettingItem.UseEnabilityToggler)
            {
                // The toggler class is added to this element only when the item uses the toggler.
                this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.AddClass, g.qf.냞넄());
            }

            this.checkBoxViewController?.Initialize();
        }

        /// <summary>
        /// Override this method to populate Html element properties
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.checkBoxViewController?.Populate();

        }

        /// <summary>
        /// Override this method to subscribe events for Html elements
        /// </summary>
        protected override void SubscribeEvents()
        {
            // This override does not call the base SubscribeEvents, and UnsubscribeEvents does not
            // call its base either. Only the subscriptions made here are managed.
            this.SettingItem.Updated += this.SettingItem_Updated;
            if (checkBoxViewController != null) this.checkBoxViewController.ValueChanged += CheckBoxViewController_ValueChanged;
        }

        /// <summary>
        /// Override this method to unsubscribe events for Html elements
        /// </summary>
        protected override void UnsubscribeEvents()
        {
            this.SettingItem.Updated -= this.SettingItem_Updated;
            if (checkBoxViewController != null) this.checkBoxViewController.ValueChanged -= CheckBoxViewController_ValueChanged;
        }

        private void SettingItem_Updated(SettingItem sender, SettingItemEventArgs e)
        {
            // Any Updated event from the setting item redraws the whole editor.
            Populate();
        }

        private void CheckBoxViewController_ValueChanged(ViewController sender)
        {
            // Null is passed as the sender, which is the same way the time zone editor reports its
            // changes.
            OnValueChanged(null);
        }

        /// <summary>
        /// Updates the localized label, tooltip and label binding
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            // The label text is set as inner HTML of the element formed by ElementId plus the
            // suffix.
            this.BindedObject.UpdateHtml(this.ElementId + g.qf.냎냎(), HtmlAction.SetInnerHtml, loc._(this.SettingItem.Text));
            // The tooltip is set only when a description exists. Otherwise the previous tooltip
            // stays.
            if (SettingItem?.Description != null) Tooltip = loc._(this.SettingItem.Description);
            LabelBinding?.ApplyValue();
        }

        /// <summary>
        /// Releases the view controller and its setting item
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();
            this.checkBoxViewController?.Dispose();
            // The setting item is released last, after base.Dispose, which may still read it
            // through the unsubscribe path.
            SettingItem = null;
        }

        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();
            // Visibility is shown by adding or removing a CSS class on this element, not by
            // removing the element.
            BindedObject.UpdateHtml(ElementId, Visible ? HtmlAction.RemoveClass : HtmlAction.AddClass, g.qf.냎낷());
        }
        #endregion Interherit
    }
}
