/*
 * Shows a window in which a caller's items can be arranged into rows, reordered and marked visible
 * or hidden, then hands the arranged items back. Populate reads a callback, the items, an optional
 * row limit and a checkbox flag from the plugin parameters, keys each item by an HTML-safe id,
 * groups the items into rows and passes them as JSON to the page script `uploadItems`. On Save,
 * `getSortedItems()` returns the rows as arranged in the page, each id is matched back to its
 * original object, and that object's sort index, visibility and row are rewritten before the list
 * goes to the callback. Initialize has to run before Populate because it creates the dictionary
 * and buttons that Populate and Save use.
 */
using System.Drawing;
using System.Text.Json;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace PriorityPlugin
{
    public class PriorityPlugin : Plugin
    {
        private int maxQuantityRows;
        private bool allowVisibilityCheckbox;

        private ButtonViewController saveButton;
        private ButtonViewController cancelButton;
        /// <summary>
        /// Keyed by the id after GenerateSafeHtmlId, because that form is what the page receives
        /// and sends back.
        /// </summary>
        private Dictionary<string, IVisualPriority> itemsToSort;
        private Action<IList<IVisualPriority>> callBack;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = "PriorityPlugin",
                Title = loc.key("Priority manager"),
                AllowSettings = false,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    HeaderVisible = true,
                    AllowsTransparency = true,
                    AllowDrop = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.Owner
                }
            };
        }

        public override Size DefaultSize => new(490, 550);


        public override void Initialize()
        {
            base.Initialize();

            saveButton = new ButtonViewController(this.Window.Browser, "save");
            saveButton.Initialize();
            saveButton.Click += SavePriorityButtonViewController_Click;

            cancelButton = new ButtonViewController(this.Window.Browser, "cancel");
            cancelButton.Initialize();
            cancelButton.Click += CancelButtonViewController_Click;
            itemsToSort = new();
            // int.MaxValue means no row limit unless PARAMETER2 supplies one.
            maxQuantityRows = int.MaxValue;
            allowVisibilityCheckbox = false;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Any failure below (a missing PARAMETER, a duplicate id or too many rows) lands in
            // the catch, which logs it and closes the window once the error message is dismissed.
            try
            {
                callBack =
                    args.GetParam("CALLBACK")
                    as Action<IList<IVisualPriority>>;

                List<IVisualPriority> itemsToShow =
                    (args.GetParam("PARAMETER")
                    as IEnumerable<IVisualPriority>)?.ToList()
                    ?? throw new ArgumentException(
                        "Parameter Missing or Invalid: PluginParameters.PARAMETER");

                // Dictionary.Add throws on a repeated key, so ids that are equal after conversion
                // are rejected, for example "a b" and "a_b", which both become "a_b".
                itemsToShow.ForEach(i =>
                    itemsToSort.Add(GenerateSafeHtmlId(i.Id), i)
                );

                if (args.GetParam("PARAMETER2") is int inputMaxQuantityRows)
                {
                    maxQuantityRows = inputMaxQuantityRows;
                }

                if (args.GetParam("PARAMETER3") is bool inputAllowVisibilityCheckbox)
                {
                    allowVisibilityCheckbox = inputAllowVisibilityCheckbox;
                }

                // With no items the script is never called, so the page gets no data.
                if (itemsToSort.Count == 0)
                {
                    return;
                }

                PriorityItem[][] html = SplitOnRows(itemsToSort.Values.ToList(), maxQuantityRows);

                // The rows, the limit and the flag are embedded as JSON arguments in a script
                // call; serializing the bool produces the lowercase true/false that JavaScript
                // expects.
                Window.Browser.UpdateHtml("", HtmlAction.ExecuteJS,
                    $"uploadItems({JsonSerializer.Serialize(html)}, {maxQuantityRows}, {JsonSerializer.Serialize(allowVisibilityCheckbox)})");
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
                Application.Instance.Notifications.ShowError(loc._("Data from current window can not be exported!"), (msgBoxResult) =>
                {
                    Window.Close();
                });
            }
        }

        private void SavePriorityButtonViewController_Click(object sender, EventArgs args)
        {
            NativeJavascriptResponse rs =
                this.Window.Browser.GetHtmlValue(
                    "getSortedItems()",
                    HtmlGetValueAction.ExecuteJSWithObjectResponse
                );

            // If the page gives no usable result, the window closes without invoking the callback,
            // so the items keep their old values.
            if (rs == null || !rs.Success)
            {
                Core.Instance.Loggers.Log(
                    "PriorityPlugin: Fail to get result from view.");

                Application.Instance.Notifications.ShowError
                    (loc._("An error occurred while processing!"), null);

                Window.Close();
                return;
            }

            PriorityItem[][] result = JsonSerializer
                .Deserialize<PriorityItem[][]>(rs.Result.ToString());

            if (result.Length == 0)
            {
                Window.Close();
            }

            // Sort indexes run across all rows rather than restarting per row: two items in row 0
            // and one in row 1 get SortIndex 0, 1, 2 and RowIndex 0, 0, 1.
            int updatedSortIndex = 0;
            List<IVisualPriority> resultList = new();

            for (int rowIndex = 0; rowIndex < result.Length; rowIndex++)
            {
                for (int itemIndex = 0; itemIndex < result[rowIndex].Length; itemIndex++)
                {
                    // Ids the page returns that were never sent are logged and skipped, and items
                    // the page leaves out are absent from resultList.
                    if (itemsToSort
                        .TryGetValue(result[rowIndex][itemIndex].Id, out IVisualPriority priorityItem))
                    {
                        priorityItem.SortIndex = updatedSortIndex;
                        priorityItem.Visible = result[rowIndex][itemIndex].Visible;
                        priorityItem.RowIndex = rowIndex;

                        resultList.Add(priorityItem);
                        updatedSortIndex++;
                    }
                    else
                    {
                        Core.Instance.Loggers.Log(
                            $"PriorityPlugin: Priority item not found. " +
                            $"Name: {result[rowIndex][itemIndex].Name}, Id: {result[rowIndex][itemIndex].Id.ToString()}");
                    }
                }
            }

            // The callback receives the same objects that were passed in, now modified in place.
            callBack?.Invoke(resultList);
            Window.Close();
        }

        private void CancelButtonViewController_Click(object sender, EventArgs args)
        {
            Window.Close();
        }

        private static PriorityItem[][] SplitOnRows(
            List<IVisualPriority> items,
            int maxQuantityRows)
        {
            // GroupBy keeps groups in order of first appearance, so rows come out ordered by their
            // lowest SortIndex, not by RowIndex. If SortIndex 0 is in row 1 and SortIndex 1 is in
            // row 0, row 1 is sent first.
            var result =
                items
                .OrderBy(i => i.SortIndex)
                .GroupBy(i => i.RowIndex);

            // The row count is the number of distinct RowIndex values among the items.
            if (result.Count() > maxQuantityRows)
            {
                throw new ArgumentException(
                    $"The number of rows is more than allowed. " +
                    $"Max quantity rows: {maxQuantityRows}. " +
                    $"The actual number of rows: {result.Count()}");
            }

            return result
                .Select(rowGroup => rowGroup?.Select(item =>
                new PriorityItem(
                    GenerateSafeHtmlId(item.Id), item.Name, item.Visible))
                .ToArray()).ToArray();
        }

        private static string GenerateSafeHtmlId(string id)
        {
            // Only spaces are replaced; other characters pass through unchanged.
            return id.Replace(" ", "_");
        }

        public override void Localize()
        {
            base.Localize();
            this.Title = loc.key("Priority manager");
            this.saveButton.Text = loc.key("Save");
            this.cancelButton.Text = loc.key("Cancel");

            this.Window.Browser?.UpdateHtml("linbreaklink", HtmlAction.UpdateText,
                loc._("Add a new row"));
        }

        public override void OnDragDrop(NativeDragEventArgs ev)
        {
        }
    }
}
