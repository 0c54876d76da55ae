/*
 * Edits a date or date-time setting through a child date picker that shares this controller's
 * element id. The picker is configured once from the item's Format, MinDate and MaxDate and then
 * bound to the item. Its SelectedDate passes through the nested converter, which turns the item's
 * UTC value into the user's selected time zone for display and turns edits back into UTC. Picker
 * changes are forwarded as OnValueChanged(null), and the plain Date format skips time-zone
 * shifting in both directions.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    public class SettingItemDateTimeViewController : SettingItemViewController
    {
		private readonly DateTimeViewController.DateTimeViewController dateTimeViewController;
		private SettingItemDateTime settingItemDateTime;
		
        public SettingItemDateTimeViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
			: base(bindedObject, settingItem, SettingItemType.DateTime, parentId)
        {
			settingItemDateTime = (SettingItemDateTime)settingItem;
            // In this class, Format, MinDate and MaxDate are set only here. They are not among the
            // bindings made in BindContext.
            dateTimeViewController = new DateTimeViewController.DateTimeViewController(bindedObject, ElementId)
            {
                Format = settingItemDateTime.Format,
                MinDate = settingItemDateTime.MinDate,
                MaxDate = settingItemDateTime.MaxDate,
            };
        }

		protected override void OnInitialize()
        {
			base.OnInitialize();

            dateTimeViewController.Initialize();
        }

		protected override void BindContext()
        {
			base.BindContext();

            Bind(dateTimeViewController, nameof(DateTimeViewController.DateTimeViewController.SelectedDate)).WithConvertor(new DateTimeConverter());
            Bind(dateTimeViewController, nameof(DateTimeViewController.DateTimeViewController.Visible));
            Bind(dateTimeViewController, nameof(DateTimeViewController.DateTimeViewController.Enabled));
            Bind(dateTimeViewController, nameof(DateTimeViewController.DateTimeViewController.Label));
        }

		protected override void UpdateVisibility()
        {
			// UpdateVisibility and UpdateEnability do not call the base. They only push the state
			// to the picker when it exists.
			if (dateTimeViewController != null)
            {
                dateTimeViewController.Visible = Visible;
            }
        }

		protected override void UpdateEnability()
        {
			if (dateTimeViewController != null)
            {
                dateTimeViewController.Enabled = Enabled;
            }
        }

		protected override void SubscribeEvents()
        {
			base.SubscribeEvents();

            dateTimeViewController.ValueChanged += DateTimeViewController_ViewControllerValueChanged;
        }

		protected override void UnsubscribeEvents()
        {
			base.UnsubscribeEvents();

            dateTimeViewController.ValueChanged -= DateTimeViewController_ViewControllerValueChanged;
        }

		private void DateTimeViewController_ViewControllerValueChanged(ViewController controller)
        {
			OnValueChanged(null);
        }

        protected override void OnPopulate()
        {
			base.OnPopulate();

            dateTimeViewController.Populate();
            dateTimeViewController.Label = ((string)SettingItem.Text).Localize();

			// An unset value (a null item, or the DateTime default) shows the current time
			// converted into the selected zone instead of the minimum DateTime.
			if (settingItemDateTime == null || (DateTime)settingItemDateTime.Value == default)
			{
                dateTimeViewController.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(Core.Instance.TimeUtils.DateTimeUtcNow);
                return;
            }

			// Date format shows the stored value as is. Other formats convert from UTC, so a
			// stored 12:00 UTC shows as 14:00 in a UTC+2 zone.
			dateTimeViewController.SelectedDate = settingItemDateTime.Format == DatePickerFormat.Date
				? (DateTime)settingItemDateTime.Value
				: Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone((DateTime)settingItemDateTime.Value);
        }

		public override void Localize()
		{
			base.Localize();

            dateTimeViewController.Label = ((string)SettingItem.Text).Localize();
        }

		public override void Dispose()
        {
			base.Dispose();

            settingItemDateTime = null;
            dateTimeViewController.Dispose();
        }

		private class DateTimeConverter : IBindingValueConverter
        {
			/// <summary>
			/// Converts in the direction given by which side is the source. Any other source
			/// returns false with a null result.
			/// </summary>
			public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
            {
				convertedValue = null;

				if (source is SettingItemDateTime settingItemDateTime)
				{
					convertedValue = settingItemDateTime.Format == DatePickerFormat.Date
						? (DateTime)settingItemDateTime.Value
						: Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone((DateTime)settingItemDateTime.Value);
					return true;
				}

				if (source is DateTimeViewController.DateTimeViewController dateTimeViewController)
				{
					if (dateTimeViewController.Format == DatePickerFormat.Date)
					{
						// Date format relabels the picked ticks as UTC without shifting them,
						// which matches the unshifted display. A cleared picker yields null.
						convertedValue = dateTimeViewController.SelectedDate.HasValue 
							? new DateTime(dateTimeViewController.SelectedDate.Value.Ticks, DateTimeKind.Utc)
							: null;
					}
					else
					{
						// Other formats convert from the selected zone to UTC, the inverse of the
						// display conversion, so 14:00 in UTC+2 is stored as 12:00 UTC.
						convertedValue = dateTimeViewController.SelectedDate.HasValue
							? Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(dateTimeViewController.SelectedDate.Value)
							: null;
					}

					return true;
				}

				return false;
            }
        }
    }
}
