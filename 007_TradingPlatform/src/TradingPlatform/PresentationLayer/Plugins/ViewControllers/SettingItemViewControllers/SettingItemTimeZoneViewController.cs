/*
 * Edits a list of time zones as a set of checkboxes, one per entry of the setting item's value
 * list, where each box shows and sets that entry's favorite flag. OnPopulate rebuilds every box
 * from the list, and Clear detaches and disposes the boxes it made. Each rebuild runs Clear first,
 * and so does Dispose before the base releases the setting item.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewControllers
{
    class SettingItemTimeZoneViewController : SettingItemViewController
    {
        #region Fields

        private List<CheckBoxViewController> checkBoxViewControllers;
        private List<SettingItemTimeZone> settingItemTimeZones;

        #endregion Fields

        #region Ctors

        /// <summary>
        /// Initializes a new instance of <see cref="SettingItemTimeZoneViewController"/> class.
        /// </summary>
        /// <param name="bindedObject">A bindable object to this view controller</param>
        /// <param name="settingItem">The setting item to associated with view controller</param>
        /// <param name="parendId">Parent html id</param>
        public SettingItemTimeZoneViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parendId = null)
            : base(bindedObject, settingItem, g.qf.냄낿(), parendId)
        {
            this.checkBoxViewControllers = new List<CheckBoxViewController>();
            // The list is the same object the setting item holds, so flag changes made later write
            // straight into the setting's value.
            this.settingItemTimeZones = settingItem.Value as List<SettingItemTimeZone>;
        }

        #endregion Ctors

        #region Interhit

        /// <summary>
        /// Override this method to populate Html element properties
        /// </summary>
        protected override void OnPopulate()
        {
            // Clearing first keeps a repeat Populate, such as one caused by the item's Updated
            // event, from stacking a second set of boxes.
            this.Clear();
            base.OnPopulate();

            foreach (SettingItemTimeZone settingItemTimeZone in this.settingItemTimeZones)
            {
                TimeZone timeZone = (TimeZone)settingItemTimeZone.Value;

                // The element id joins the zone id with its type name, so one zone id listed under
                // two types still gets two elements.
                string symbolViewControllerId = timeZone.TimeZoneInfo.Id + timeZone.TimeZoneType.ToString();

                CheckBoxViewController element = new CheckBoxViewController(BindedObject, symbolViewControllerId);
                // The template is inserted into the page before the new box is initialized and
                // populated.
                BindedObject.InsertTemplate(g.qf.냄낒(), symbolViewControllerId, g.qf.냄낭());
                element.Initialize();
                element.Populate();

                // The tag lets the one shared handler find which entry a box belongs to.
                element.Tag = settingItemTimeZone;
                element.Label = timeZone.ShortName;
                element.Comment = TimeZone.Cities(timeZone);
                element.Checked = settingItemTimeZone.IsFavorite;

                element.ValueChanged += this.CheckBoxViewController_ValueChanged;

                this.checkBoxViewControllers.Add(element);
            }
        }

        /// <summary>
        /// Releases the time zone check boxes and the view controller
        /// </summary>
        public override void Dispose()
        {
            this.Clear();
            base.Dispose();
        }

        #endregion Interhit

        #region Helpers

        private void CheckBoxViewController_ValueChanged(ViewController sender)
        {
            SettingItemTimeZone settingItemTimeZone = sender.Tag as SettingItemTimeZone;

            // A sender whose tag is not a time zone entry is ignored and raises no change.
            if (settingItemTimeZone == null)
                return;

            settingItemTimeZone.IsFavorite = (sender as CheckBoxViewController).Checked;
            OnValueChanged(null);
        }

        private void Clear()
        {
            if (checkBoxViewControllers == null)
                return;

            foreach (var item in checkBoxViewControllers)
            {
                item.ValueChanged -= this.CheckBoxViewController_ValueChanged;
                item.Dispose();
            }

            // The list is emptied only after each box is detached and disposed.
            checkBoxViewControllers.Clear();
        }

        #endregion Helpers
    }
}
