using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace CustomSessionsManagerScreen.CustomSessionsContainerScreen
{
    /// <summary>Provides data model for <see cref="CustomHoliday"/>.</summary>
    public class CustomHolidayModel : BindableEntity
    {
        private bool isActive;
        private string name;
        private DateTime date;

        /// <summary>
        /// Binding names are the keys the view template uses; renaming them breaks the link to the
        /// view.
        /// </summary>
        [Bindable("isActive")]
        public bool IsActive
        {
            get => isActive;
            set => SetValue(ref isActive, value);
        }

        [Bindable("name")]
        public string Name
        {
            get => name;
            set => SetValue(ref name, value);
        }

        [Bindable("date")]
        public DateTime Date
        {
            get => date;
            set => SetValue(ref date, value);
        }

        /// <summary>Initializes a new instance of <see cref="CustomHolidayModel"/>.</summary>
        public CustomHolidayModel()
        { }

        /// <summary>Initializes a new instance of <see cref="CustomHolidayModel"/>.</summary>
        /// <param name="customHoliday">The <see cref="CustomHoliday"/> instance.</param>
        public CustomHolidayModel(CustomHoliday customHoliday)
        {
            // Values are copied through the setters, so each one raises a change notification
            // during construction.
            IsActive = customHoliday.IsActive;
            Name = customHoliday.Name;
            Date = customHoliday.Date;
        }

        /// <summary>Converts current model to the CustomHoliday instance.</summary>
        /// <returns>The CustomHoliday instance.</returns>
        public CustomHoliday ToCustomHoliday()
        {
            // Returns a new instance each call, so edits to the model never touch the original
            // holiday.
            return new CustomHoliday
            {
                IsActive = IsActive,
                Name = Name,
                Date = Date,
            };
        }
    }
}
