/*
 * Table row for one copy-trading bot, showing its name, description, main connection, the
 * connections of its dependencies, an active flag, its status and a Run/Stop label. The
 * constructor subscribes to the bot's PropertyChanged and calls OnUpdate on every change so the
 * row is redrawn. Dispose removes that handler, so the bot keeps a reference to each row until the
 * row is disposed. The column definitions are static, and their order must follow the index
 * constants.
 */
using System.Collections.Generic;
using System.ComponentModel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;
using LocalCopyTradingPanel.BusinessLayer;
using System.Linq;

namespace LocalCopyTradingPanel.Misc;

internal class LocalCopyTradingTableItem : TableItem
{
    private readonly LocalCopyTradingBot bot;

    #region Column identifiers

    internal const int NAME_COLUMN_INDEX = 0;
    internal const int DESCRIPTION_COLUMN_INDEX = 1;
    internal const int MAIN_CONNECTION_COLUMN_INDEX = 2;

    internal const int DEPENDENCIES_COLUMN_INDEX = 3;
    internal const int ACTIVE_COLUMN_INDEX = 4;

    internal const int STATUS_COLUMN_INDEX = 5;
    internal const int ACTION_COLUMN_INDEX = 6;
    /// <summary>
    /// Settings and Delete have no case in GetCellValue, so their cells get null, which is
    /// formatted as "N/A" when a formatted value is requested.
    /// </summary>
    internal const int SETTINGS_COLUMN_INDEX = 7;
    internal const int DELETE_COLUMN_INDEX = 8;

    #endregion

    public override List<TableColumnDefinition> ColumnsDefinition => columnDefinitions;

    /// <summary>
    /// Creates a row with no bot and no subscription. The null-conditional reads in GetCellValue
    /// still let it render, with Status showing "Stopped" and Action empty.
    /// </summary>
    public LocalCopyTradingTableItem()
    {
    }

    public LocalCopyTradingTableItem(LocalCopyTradingBot bot)
    {
        this.bot = bot;
        this.bot.PropertyChanged += BotOnPropertyChanged;
        DataObject = bot;
    }

    public override (dynamic value, string formatted) GetCellValue(int columnIndex, bool requireFormattedValue = true, bool showUnit = true)
    {
        string formattedValue = null;

        // Each dependency contributes its connection name, or "N/A" when it has none. For example,
        // dependencies on connection A and on no connection give "A, N/A", and a missing bot or
        // dependency list gives an empty string. Status and Action both follow IsActive, for
        // example "• Working" with "Stop", or "Stopped" with "Run".
        dynamic value = columnIndex switch
        {
            NAME_COLUMN_INDEX => bot?.Name,
            DESCRIPTION_COLUMN_INDEX => bot?.Description ?? string.Empty,
            MAIN_CONNECTION_COLUMN_INDEX => bot?.Connection?.Name,
            DEPENDENCIES_COLUMN_INDEX => string.Join(", ", bot?.Dependencies?.Select(d => d.Connection?.Name ?? "N/A") ?? Enumerable.Empty<string>()),
            ACTIVE_COLUMN_INDEX => bot?.IsActive,
            STATUS_COLUMN_INDEX => bot is { IsActive: true } ? "• " + loc._("Working") : loc._("Stopped"),
            ACTION_COLUMN_INDEX => bot == null ? string.Empty : bot.IsActive ? loc._("Stop") : loc._("Run"),
            _ => null
        };

        if (requireFormattedValue)
        {
            formattedValue = value?.ToString() ?? "N/A";
        }

        return (value, formattedValue);
    }

    public override void Dispose()
    {
        // Unsubscribing first ensures the bot no longer calls back into a row that is being torn
        // down.
        bot.PropertyChanged -= BotOnPropertyChanged;
        base.Dispose();
    }

    private void BotOnPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        // Every property change redraws the row, whichever property changed.
        OnUpdate();
    }

    #region Addition ColumnDefinition

    /// <summary>
    /// Nine definitions in the order of indices 0 to 8. Dependencies sets no Width.
    /// </summary>
    private static readonly List<TableColumnDefinition> columnDefinitions =
        [
            
            new(loc.key("Name"), TableComparingType.String, 70, true)
            {
                Width = 30
            },
            new(loc.key("Description"), TableComparingType.String, 70, true)
            {
                Width = 50
            },
            new(loc.key("Main connection"), TableComparingType.String, 70, true)
            {

                Width = 30
            },

            new(loc.key("Dependencies"), TableComparingType.String, 70, true) { },
            new(loc.key("Active"), TableComparingType.String, 70, true)
            {

                Width = 15
            },
            new(loc.key("Status"), TableComparingType.String, 70, true)
            {
                Width = 30
            },
            new(loc.key("Action"), TableComparingType.String, 70, true)
            {

                Width = 15
            },
            new(loc.key("Settings"), TableComparingType.String, 70, true)
            {

                Width = 15
            },
            new(loc.key("Delete"), TableComparingType.String, 70, true)
            {

                Width = 15
            }
        ];

    #endregion Addition ColumnDefinition
}
