using System.Drawing;
using System.Reflection;
using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Table;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace PresentationLayer.Tests;

/// <summary>The test host with a theme (the grid reads its colours on creation); otherwise the same TestApplication.</summary>
public class ThemedTestApplication : TestApplication
{
    private static readonly IThemesManager Themes = TableHost.Create<IThemesManager>();

    /// <summary>Installed before any test runs, so TestApplication.Install finds it.</summary>
    [ModuleInitializer]
    internal static void InstallFirst()
    {
        if (Application.Instance == null)
            typeof(Application).GetProperty(nameof(Application.Instance), BindingFlags.Public | BindingFlags.Static)!
                .SetValue(null, Create<IApplication, ThemedTestApplication>());
    }

    protected override object? Invoke(MethodInfo? targetMethod, object?[]? args)
        => targetMethod?.Name == "get_" + nameof(IApplication.Themes) ? Themes : base.Invoke(targetMethod, args);
}

/// <summary>032's window and rendering control in the test: a 400x200 control; other members answer defaults.</summary>
public class TableHost : DispatchProxy
{
    private readonly Dictionary<string, object> children = new();

    public static T Create<T>() where T : class => DispatchProxy.Create<T, TableHost>();

    protected override object? Invoke(MethodInfo? targetMethod, object?[]? args)
    {
        var type = targetMethod!.ReturnType;
        if (type == typeof(Rectangle) && targetMethod.Name == "get_Bounds")
            return new Rectangle(0, 0, 400, 200);
        if (type == typeof(bool) && targetMethod.Name == "IsDisplayed")
            return true;
        if (type.IsInterface)
            lock (this.children)
            {
                string key = targetMethod.Name + (args?.FirstOrDefault() as string);
                if (!this.children.TryGetValue(key, out var child))
                    this.children[key] = child = typeof(DispatchProxy).GetMethod(nameof(DispatchProxy.Create), 2, Type.EmptyTypes)!
                        .MakeGenericMethod(type, typeof(TableHost)).Invoke(null, null)!;
                return child;
            }
        return type.IsValueType && type != typeof(void) ? Activator.CreateInstance(type) : null;
    }
}

/// <summary>A quote row: symbol name and last price.</summary>
public class QuoteItem : TableItem
{
    public static readonly List<TableColumnDefinition> Columns =
    [
        new("Symbol", TableComparingType.String),
        new("Last", TableComparingType.Double),
    ];

    public string Name;
    public double Last;
    public Symbol? Quote;

    public QuoteItem(string name, double last)
    {
        this.Name = name;
        this.Last = last;
    }

    public override List<TableColumnDefinition> ColumnsDefinition => Columns;
    public override Symbol CurrentSymbol => this.Quote!;

    public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        => columnIndex == 0 ? (this.Name, this.Name) : (this.Last, this.Last.ToString(System.Globalization.CultureInfo.InvariantCulture));
}

/// <summary>A table panel over quote rows; its selected row's symbol is its linking argument.</summary>
public class QuotesTablePlugin : TablePlugin, ILinkable, ILinkingArgumentProvider
{
    public LinkingPluginService LinkingService { get; }

    public QuotesTablePlugin()
    {
        this.AllowCustomTitle = false;
        this.LinkingService = this.RegisterService<LinkingPluginService>();
    }

    protected override TableItem AssociatedTableItem => new QuoteItem("", 0);

    public LinkingState LinkingState => this.LinkingService.LinkingState;

    public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
    {
        add => this.LinkingService.LinkingStateChanged += value;
        remove => this.LinkingService.LinkingStateChanged -= value;
    }

    public bool TryGetLinkingArgument(LinkingScope scope, out object argument)
    {
        argument = this.Table.SelectedItems.FirstOrDefault()?.CurrentSymbol!;
        return argument != null;
    }
}

public class TableTests
{
    private static QuotesTablePlugin Open(params (string Name, double Last)[] rows)
    {
        TestApplication.Install();
        if (Resources.Fonts == null)
        {
            // Resources.Initialize needs the hidden font family name (a marker here): the fonts the grid draws with
            var fonts = (Fonts)RuntimeHelpers.GetUninitializedObject(typeof(Fonts));
            foreach (var field in new[] { "tableDefault", "iconsFont9", "iconsFont10", "iconsFont12" })
                typeof(Fonts).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(fonts, new Font(FontFamily.GenericSansSerif, 9f));
            typeof(Resources).GetProperty(nameof(Resources.Fonts))!.SetValue(null, fonts);
        }
        var info = new PluginInfo { Name = "quotes-table", Title = "Quotes", Type = typeof(QuotesTablePlugin), WindowParameters = new NativeWindowParameters() };
        var plugin = Assert.IsType<QuotesTablePlugin>(info.CreatePlugin());
        plugin.Window = TableHost.Create<INativeWindow>();
        plugin.Initialize();
        foreach (var (name, last) in rows)
            plugin.Table.AddItem(new QuoteItem(name, last));
        plugin.Table.OnResize();
        return plugin;
    }

    private static List<string> Shown(Table table) =>
        table.RowsArray.Where(r => r.Visible).Select(r => (string)r.cells[0].Value).ToList();

    private static void Paint(Table table)
    {
        using var bitmap = new Bitmap(400, 200);
        using var graphics = Graphics.FromImage(bitmap);
        typeof(Table).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(table, [graphics]);
    }

    [Fact]
    public void RowsAddedThroughTheApiAreDrawnUnderTheColumns()
    {
        var table = Open(("EURUSD", 1.10), ("GBPUSD", 1.25)).Table;

        Assert.Equal(["Symbol", "Last"], table.columns.Select(c => c.HeaderKey));
        Assert.Equal(1.25, table.RowsArray[1].cells[1].Value);
        Paint(table);

        // both rows are on screen, one under the other, below the header row
        var (first, second) = (table.RowsArray[0], table.RowsArray[1]);
        Assert.True(first.IsDisplayed && second.IsDisplayed);
        Assert.Equal(table.RowHeight, first.DisplayRectangle.Y);
        Assert.Equal(first.DisplayRectangle.Bottom, second.DisplayRectangle.Y);
    }

    [Fact]
    public void SortingByAColumnOrdersTheRows()
    {
        var table = Open(("B", 2.0), ("C", 3.0), ("A", 1.0)).Table;

        table.SortIndex = 1;
        table.Asc = true;
        table.Resort();
        Assert.Equal(["A", "B", "C"], Shown(table));

        table.Asc = false;
        table.Resort();
        Assert.Equal(["C", "B", "A"], Shown(table));
    }

    [Fact]
    public void AColumnFilterShowsOnlyTheRowsItSelects()
    {
        var table = Open(("A", 1.0), ("B", 2.0), ("C", 3.0)).Table;

        table.TextBoxColumn_FilterUpdated(1, [new TableAlertCondition(1, TableConditionType.Greater, "1.5")], onlyAdd: false);
        Assert.Equal(["B", "C"], Shown(table));

        table.TextBoxColumn_FilterUpdated(1, null, onlyAdd: false);  // cleared: all rows again
        Assert.Equal(["A", "B", "C"], Shown(table));
    }

    [Fact]
    public void ATextFilterMenuRunsItsFilterOnceForEachChange()
    {
        var table = Open(("A", 1.0), ("B", 2.0), ("C", 3.0)).Table;
        TableFilterMenu? menu = null;
        table.TableFilterMenuReady += m => menu = m;

        TableColumn.ShowFilterMenu(Point.Empty, table.columns[0]);

        var textMenu = Assert.IsType<TableStringFilterMenu>(menu);
        Assert.Equal(3, textMenu.Items.Count);
        Assert.Equal((1, 1), (textMenu.ItemCheckedChanged.GetInvocationList().Length, textMenu.FilterStringChanged.GetInvocationList().Length));
    }

    [Fact]
    public void ARowAlertColoursTheRowsItMatches()
    {
        var table = Open(("A", 1.0), ("B", 2.0)).Table;
        var alert = new TableAlert { IsColoringAlert = true, Name = "High" };
        alert.ConditionGroups.Add(new ConditionGroupBase { Conditions = { new TableAlertCondition(1, TableConditionType.Greater, "1.5") } });
        alert.AddAction(new FillRowCustomAction(alert) { BackColor = Color.Red });
        table.alerts.alerts.Add(alert);

        table.ApplyAlertFilter();

        Assert.Equal(Color.Red.ToArgb(), table.RowsArray[1].BackColor.ToArgb());
        Assert.NotEqual(Color.Red.ToArgb(), table.RowsArray[0].BackColor.ToArgb());
    }

    [Fact]
    public void ARowAlertKeepsItsNameThroughSavingAndLoading()
    {
        var table = Open(("A", 1.0)).Table;
        var alert = new TableAlert { IsColoringAlert = true, Name = "Bob's & Co" };
        table.alerts.alerts.Add(alert);

        table.alerts.Settings = table.alerts.Settings;   // saved with the panel, then loaded

        Assert.Equal(alert.Name, table.alerts.alerts.Single(a => a.IsColoringAlert).Name);
    }

    [Fact]
    public void SelectingARowPublishesItsSymbolToTheLinkedGroup()
    {
        var plugin = Open(("TA", 1.0), ("TB", 2.0));
        var symbol = TestMarket.AddSymbol("TB");
        ((QuoteItem)plugin.Table.RowsArray[1].item).Quote = symbol;
        var follower = new LinkedPlugin();
        plugin.PluginState = follower.PluginState = PluginState.InitializeApplication;
        var colour = TestApplication.Linking.AllColors[2];   // a group no other test links in
        plugin.LinkingService.SelectedColor = colour;
        follower.LinkingService.SelectedColor = colour;

        plugin.LinkingService.UseTableAsSource();
        plugin.Table.SelectRow(plugin.Table.RowsArray[1].item.ItemId);

        Assert.Same(symbol, follower.CurrentSymbol);
        plugin.LinkingService.Dispose();
        follower.LinkingService.Dispose();
    }
}
