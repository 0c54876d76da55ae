/*
 * Shows a setting whose Value is a jagged array of points, one DrawingPointsItemViewController per
 * row under a shared label; each row holds a date at index 0 and a price at index 1. OnPopulate
 * reads the array and the SettingitemPoints count of initialized points. It then builds each row
 * controller already initialized and populated, and hooks its change event. When a row changes,
 * its Date and Price are copied back into that row's slot by Index, and the array is reassigned to
 * Value before listeners are notified.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using 넎;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewControllers
{
    public class SettingItemPointViewController : SettingItemViewController
    {
        private const string LabelElementId = "label";
        private LabelViewController label;
        private List<DrawingPointsItemViewController> pointItems;
        private double[][] points;

        public SettingItemPointViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
            : base(bindedObject, settingItem, g.qf.냄낫(), parentId)
        {
            pointItems = new List<DrawingPointsItemViewController>();
            label = new LabelViewController(BindedObject, ElementId + g.qf.냎냎());
        }
        protected override void OnInitialize()
        {
            base.OnInitialize();
            label.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            label.Populate();
            // Keeps a reference to the setting's own array, so the writes in OnPointValueChanged
            // land in the same array that Value holds.
            points = (double[][])SettingItem.Value;
            SettingitemPoints item = (SettingitemPoints)SettingItem;
            int i = item.PointsInitialized;
            // Only the first PointsInitialized rows get an editor: with a count of 2 and a longer
            // array, rows 0 and 1 are shown and the rest are not. A count larger than the array
            // length throws IndexOutOfRangeException.
            for (int index = 0; index < i; index++)
            {
                DrawingPointsItemViewController datePricePickerViewController = new DrawingPointsItemViewController(BindedObject, points[index][0], points[index][1], index, item.FindVariableTick, item.EnablePriceSelection, sj);
                datePricePickerViewController.Initialize();
                datePricePickerViewController.Populate();
                datePricePickerViewController.ValueChanged += OnPointValueChanged;
                pointItems.Add(datePricePickerViewController);
            }
        }
        public override void Localize()
        {
            base.Localize();
            pointItems.ForEach((t) => t.Localize());
            label.Text = loc._(g.qf.냄넊(), null, g.qf.냼낣());
        }

        public override void Dispose()
        {
            pointItems.ForEach((t) => t.Dispose());
            label.Dispose();
            base.Dispose();
        }

        private void OnPointValueChanged(ViewController sender)
        {
            DrawingPointsItemViewController vc = (DrawingPointsItemViewController)sender;
            // Index is the row number given at construction and maps each editor back to its slot;
            // for example, the editor built for index 1 writes points[1][0] and points[1][1].
            points[vc.Index][0] = vc.Date;
            points[vc.Index][1] = vc.Price;
            SettingItem.Value = points;
            OnValueChanged(null);
        }
    }
}
