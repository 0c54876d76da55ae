/*
 * Binds one ParceColumnInfo to a templated row of controls: a checkbox that turns the column on or
 * off, a drop-down that picks which file column feeds it, and a read-only box that shows the
 * parsed preview. The owner must set CurrnetParceColumnInfo and ImportHistoryCSVFileParser before
 * calling Initialize and Populate, because OnPopulate reads both. User edits go straight back into
 * the shared ParceColumnInfo. UpdateValue copies the preview and error flag out of that object
 * whenever the owner asks for a refresh.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace HistoryImportFromFileScreenPlugin
{
    internal sealed class ConfigureColumnParsingTemplateViewController : TemplateViewController
    {
        private CheckBoxViewController checkBoxViewController;
        private DropDownViewController currentColumnForParceDropDownViewController;
        private HotInputViewController parsingColumnResultViewControlller;

        public ParceColumnInfo CurrnetParceColumnInfo;
        public ImportHistoryCSVFileParser ImportHistoryCSVFileParser;
        public ConfigureColumnParsingTemplateViewController(IHtmlBindable bindedObject, string templateName) : base(bindedObject, templateName)
        {
        }
        protected override void OnInitialize()
        {
            base.OnInitialize();
            // Each child id is this row's ElementId plus a suffix, so every row instance addresses
            // its own checkbox, drop-down and result box.
            this.checkBoxViewController = new CheckBoxViewController(this.BindedObject, this.ElementId + ":checkbox");
            this.checkBoxViewController.Initialize();
            this.checkBoxViewController.ValueChanged += this.CheckBoxViewController_ValueChanged;

            this.currentColumnForParceDropDownViewController = new DropDownViewController(this.BindedObject, this.ElementId + ":select_column");
            this.currentColumnForParceDropDownViewController.Initialize();
            this.currentColumnForParceDropDownViewController.ValueChanged += this.CurrentColumnForParceDropDownViewController_ValueChanged;

            this.parsingColumnResultViewControlller = new HotInputViewController(this.BindedObject, this.ElementId + ":parsing_result");
            this.parsingColumnResultViewControlller.Initialize();

        }
        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.checkBoxViewController.Populate();
            // The row's Enabled state and the checkbox both mirror the info's Enabled flag. The
            // checkbox is locked when AllowChangeEnability is false, so the user cannot toggle
            // that column.
            this.Enabled = this.checkBoxViewController.Checked = this.CurrnetParceColumnInfo.Enabled;
            this.checkBoxViewController.Enabled = this.CurrnetParceColumnInfo.AllowChangeEnability;

            this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.Text, this.CurrnetParceColumnInfo.Label);

            this.currentColumnForParceDropDownViewController.Populate();

            // Without a parser the drop-down is still populated but gets no items and no
            // selection.
            if (this.ImportHistoryCSVFileParser != null)
            {
                List<ComboItem> comboItems = new List<ComboItem>();
                ComboItem comboItem = null;
                for (int i = 0; i < this.ImportHistoryCSVFileParser.FileColumnsCount; i++)
                {
                    // A column with no header name falls back to a one-based label: index 0
                    // becomes "Column 1". The item's value is still the zero-based index.
                    if (!this.ImportHistoryCSVFileParser.FileColumnsNames.TryGetValue(i, out string columnHeader))
                        columnHeader = $"Column {i + 1}"; // by default name is just number columnt

                    ComboItem newComboItem = new ComboItem(columnHeader, i);

                    comboItems.Add(newComboItem);

                    // If ColumnIndex matches none of 0 to FileColumnsCount - 1, comboItem stays
                    // null and nothing is selected.
                    if (this.CurrnetParceColumnInfo.ColumnIndex == i)
                        comboItem = newComboItem;

                }
                this.currentColumnForParceDropDownViewController.Items = comboItems;
                this.currentColumnForParceDropDownViewController.SelectedItem = comboItem;
            }

            this.parsingColumnResultViewControlller.Populate();
            // The result box is display-only and shows the "- -" placeholder until UpdateValue
            // writes a preview.
            this.parsingColumnResultViewControlller.Enabled = false;

            this.parsingColumnResultViewControlller.Text = "- -";
        }

 
        /// <summary>
        /// Disabling the row disables only the column drop-down and sends the negated flag to the
        /// label's color filter. The checkbox keeps its own state, so the row can be switched back
        /// on.
        /// </summary>
        protected override void UpdateEnability()
        {
            this.currentColumnForParceDropDownViewController.Enabled = this.Enabled;
            this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.ColorFilter, (!this.Enabled).ToString());
            
        }

        public void UpdateValue()
        {
            // An empty string is passed when there is no parsing error. The preview goes into both
            // the tooltip title and the text.
            this.parsingColumnResultViewControlller.SetError(this.CurrnetParceColumnInfo.ParsingError ? "error" : string.Empty);
            this.parsingColumnResultViewControlller.Title = this.CurrnetParceColumnInfo.Preview;
            this.parsingColumnResultViewControlller.Text = this.CurrnetParceColumnInfo.Preview;
        }

        private void CurrentColumnForParceDropDownViewController_ValueChanged(ViewController viewController)
        {
            // The value is the boxed int index created when the items were built, hence the cast.
            this.CurrnetParceColumnInfo.ColumnIndex = (int)this.currentColumnForParceDropDownViewController.SelectedItem.Value;
        }

        private void CheckBoxViewController_ValueChanged(ViewController viewController)
        {
            // One checkbox change updates both the shared column info and this row's enabled
            // state.
            this.Enabled = this.CurrnetParceColumnInfo.Enabled = this.checkBoxViewController.Checked;
        }
    }
}
