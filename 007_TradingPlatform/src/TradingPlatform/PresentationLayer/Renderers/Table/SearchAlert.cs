/*
 * Implements table text search as an alert. For each row it checks whether any visible, non-hidden
 * cell contains the search text and sets the row's VisibleBySearching flag to match. The text
 * comes from the first condition of the first condition group. CreateInstance gives copies the
 * same table.
 */
using System.Globalization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class SearchAlert : AlertBase
    {
        private Table table;

        public SearchAlert(Table table)
        {
            this.table = table;
            // Marks this as a search alert, which keeps it out of the collection's saved settings.
            this.SearchAlert = true;
        }

        public override bool Check(object obj, List<Plugins.CustomActions.RunActionHandler> actionsRun, IColumnDefinitionProvider columnDefinition)
        {
            var turnExecuted = false;
            try
            {
                // Adds no actions, so CheckAlerts never counts it as executed; its effect is the
                // row flag. A non-TableItem object or any other error disables the alert and logs
                // it.
                var tableItem = (TableItem)obj;
                if (this.CheckTextFilter(tableItem))
                {
                    turnExecuted = true;
                    tableItem.QuickTableRow.VisibleBySearching = true;
                }
                else
                {
                    tableItem.QuickTableRow.VisibleBySearching = false;
                }
            }
            catch (Exception ex)
            {
                this.Enabled = false;
                string log = string.Format("{0}{1}{2}", Strings.ErrorOccuredWhileProcessing, this.Name, Strings.ItHasBeenDisabled);
                Core.Instance.Loggers.Log(ex, log);
            }

            return turnExecuted;
        }

        private bool CheckTextFilter(TableItem tableItem)
        {
            // Requires ConditionGroups[0].Conditions[0] to be a SearchCondition; otherwise the
            // cast throws and Check disables the alert.
            var value = ((SearchCondition)this.ConditionGroups[0].Conditions[0]).ConditionObject.value; //獲取搜索的目標文字
            for (int i = 0; i < tableItem.QuickTableRow.cells.Count; i++)
            {
                string cellText = tableItem.QuickTableRow.cells[i].FormattedValue;
                // Cell i is checked against column i, so cells and columns must line up. The
                // percent group separator is removed before an ordinal, case-insensitive substring
                // match: where it is ',', cell '1,234' matches search '1234'. An empty search
                // matches any non-empty visible cell.
                if (!string.IsNullOrEmpty(cellText)
                    && this.table.columns[i].Visible
                    && !this.table.columns[i].Hidden
                    && cellText.Replace(NumberFormatInfo.CurrentInfo.PercentGroupSeparator, "").IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    return true;
                }
            }
           
            return false;
        }

        protected override AlertBase CreateInstance()
        {
            return new SearchAlert(this.table);
        }

        public override ConditionBase CreateConditionInstance()
        {
            return new TableAlertCondition();
        }

        public override Plugins.CustomActions.CustomAction CreateActionInstance(Plugins.CustomActions.CustomActionType code, AlertBase alert)
        {
            return Plugins.CustomActions.CustomAction.Create(code, alert);
        }
    }
}
