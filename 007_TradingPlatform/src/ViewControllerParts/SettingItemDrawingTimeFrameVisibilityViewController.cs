/*
 * Edits a time-frame configuration setting that holds a list of history aggregation strings. The
 * outer controller shows an add button and one removable row per entry. Add opens a time-frame
 * picker plugin just below the button. Its callback appends the chosen aggregation, or opens a
 * message plugin at the button instead when that text is already in the list. A row's remove
 * button first raises its event, so the owner can drop the string and save, and then removes its
 * own element and disposes itself. A shared container element is inserted when the first row
 * appears and removed when the last one goes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using ViewControllerParts;

namespace ViewControllerParts
{
    /// <summary>
    /// One row showing an aggregation string with a remove button; it never edits the configuration
    /// itself.
    /// </summary>
    internal class TimeFrameConfigItemViewController : TemplateViewController
    {
        private const string ItemTemplateName = "TimeFrameConfigItem";
        private const string LabelElementId = "label";
        private const string RemoveElementId = "remove";

        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.LabelViewController labelViewController;
        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.ButtonViewController removeButton;

        /// <summary>
        /// The text shown in the label, and also the key the owner uses to remove the entry from
        /// the list.
        /// </summary>
        private string historyAggregation;
        public string HistoryAggregation
        {
            get
            {
                return historyAggregation;
            }
            private set
            {
                historyAggregation = value;
            }
        }

        public event System.Action<TimeFrameConfigItemViewController> RemoveClicked;

        public TimeFrameConfigItemViewController(IHtmlBindable bindedObject, string historyAggregation, string parentId = null)
            : base(bindedObject, g.qf.냞냲(), parentId)
        {
            labelViewController = new LabelViewController(BindedObject, ElementId + g.qf.냎냎());
            removeButton = new ButtonViewController(BindedObject, ElementId + g.qf.너냠());

            HistoryAggregation = historyAggregation;

            // A no-op subscriber keeps the event non-null, so the unguarded Invoke in the click
            // handler cannot fail.
            RemoveClicked += _ => { };
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            labelViewController.Populate();
            labelViewController.Text = HistoryAggregation;

            removeButton.Populate();
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            labelViewController.Initialize();
            removeButton.Initialize();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            removeButton.Click += OnRemoveButtonClick;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            removeButton.Click -= OnRemoveButtonClick;
        }

        public override void Dispose()
        {
            labelViewController.Dispose();
            removeButton.Dispose();
            base.Dispose();
        }

        /// <summary>
        /// The owner is told first, while this row is still whole, so it can update the model and
        /// the shared container; only then does the row delete its element and dispose itself.
        /// </summary>
        private void OnRemoveButtonClick(object sender, EventArgs e)
        {
            RemoveClicked.Invoke(this);
            BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveElement, string.Empty);
            Dispose();
        }
    }
}

#nullable enable
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewControllers
{
    /// <summary>
    /// Shows the time-frame list held in the setting's TimeFrameConfig and keeps the rows and the
    /// list in step on every add and remove.
    /// </summary>
    public class SettingItemDrawingTimeFrameVisibilityViewController
        : SettingItemViewController
    {
        private string label;
        private const string AddId = "add";
        public string Label
        {
            get
            {
                return label;
            }
            set
            {
                // When the text is unchanged no HTML update is sent.
                if (!SetValue(ref label, value))
                {
                    return;
                }
                BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, label);
            }
        }

        private ButtonViewController addButton;
        private List<TimeFrameConfigItemViewController> itemViewControllers;
        /// <summary>
        /// Taken from the setting value by reference, so adding and removing time frames edits the
        /// setting's own object.
        /// </summary>
        private TimeFrameConfig timeFrameConfig;

        public SettingItemDrawingTimeFrameVisibilityViewController(
          IHtmlBindable bindedObject,
          SettingItem settingItem,
          string parentId = null)
          : base(bindedObject, settingItem, g.qf.냄냟(), parentId)
        {
            addButton = new ButtonViewController(BindedObject, ElementId + g.qf.냞낵());
            itemViewControllers = new List<TimeFrameConfigItemViewController>();
            // The cast requires the setting value to be a TimeFrameConfig.
            timeFrameConfig = (TimeFrameConfig)SettingItem.Value;
            Label = settingItem.Text;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            addButton.Populate();

            // One row per stored entry; the first AddItem also creates the shared container.
            foreach (string tf in timeFrameConfig.TFList)
                AddItem(tf);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            addButton.Initialize();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            addButton.Click += OnAddButtonClick;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            addButton.Click -= OnAddButtonClick;
        }

        public override void Dispose()
        {
            addButton.Dispose();
            base.Dispose();
        }

        /// <summary>
        /// The picker is placed from the button bounds; for example, with X 100 and Bottom 40 it
        /// opens at (99, 43), one pixel left and three below.
        /// </summary>
        private void OnAddButtonClick(object sender, EventArgs e)
        {
            Rectangle bounds = addButton.Bounds;
            Application.Instance.SendCommand(
                new ApplicationCommandOpenPlugin()
                {
                    Name = g.qf.냄넑(),
                    Parameters = new PluginParameters()
                      .Add(
                         name: g.qf.낽(),
                         value: new TimeFrameParameters()
                         {
                             OnSelectedValueCallback = OnTimeFrameSelected,
                             Aggregation = timeFrameConfig?.DefaultAggregation
                         }
                      )
                      .Add(
                         name: g.qf.낡(),
                         value: new Point(bounds.X - 1, bounds.Bottom + 3)
                      )
                      .Add(
                         name: g.qf.났(),
                         value: NativeWindowDefaultPositionType.ManualWithCorrectingScreenBorders
                      )
                }
            );
        }

        private void AddItem(string historyAggregation)
        {
            // The container goes in only while there are no rows, so it exists once and is
            // recreated after the last row was removed.
            if (!itemViewControllers.Any())
                BindedObject.InsertTemplate(g.qf.냄낵(), g.qf.냄낵(), g.qf.냄냎(), HtmlInsertPosition.BeforeEnd);

            // Every row is parented to the same fixed container element.
            TimeFrameConfigItemViewController viewController = new TimeFrameConfigItemViewController(BindedObject, historyAggregation, g.qf.냄났());
            viewController.Initialize();
            viewController.Populate();
            viewController.RemoveClicked += OnItemRemoveClicked;
            itemViewControllers.Add(viewController);
        }

        /// <summary>
        /// Writes the same config instance back and raises the value-changed notification.
        /// </summary>
        private void SaveValue()
        {
            SettingItem.Value = timeFrameConfig;
            OnValueChanged();
        }

        private void OnTimeFrameSelected(HistoryAggregation e, DateTimeRange query)
        {
            // Duplicates are found by comparing the aggregation's string form with the stored
            // strings; a duplicate leaves the list unchanged and only shows the message.
            if (timeFrameConfig.TFList.Contains(e.ToString()))
            {
                Application.Instance.SendCommand(
                    new ApplicationCommandOpenPlugin()
                    {
                        Name = g.qf.냼낿(),
                        Parameters = new PluginParameters()
                          .Add(
                             name: g.qf.낡(),
                             value: addButton.Bounds.Location
                          )
                          .Add(
                             name: g.qf.냇(),
                             value: loc._(g.qf.냄낡(), null, g.qf.냄낲())
                          )
                    }
                );
                return;
            }
            // The row is added to the view first, then to the model, and the value is saved last.
            AddItem(e.ToString());
            timeFrameConfig.AddTF(e);
            SaveValue();
        }

        private void OnItemRemoveClicked(TimeFrameConfigItemViewController viewController)
        {
            // Drops the row, removes the first matching string from the list, and saves.
            itemViewControllers.Remove(viewController);
            timeFrameConfig.TFList.Remove(viewController.HistoryAggregation.ToString());
            SaveValue();
            // Once the last row is gone the shared container is removed, so the next AddItem
            // inserts it again.
            if (!itemViewControllers.Any())
                BindedObject.UpdateHtml(g.qf.냄낵(), HtmlAction.RemoveElement, string.Empty);
        }
    }
}
