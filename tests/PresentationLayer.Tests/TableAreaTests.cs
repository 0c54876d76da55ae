using System.Collections.ObjectModel;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace PresentationLayer.Tests;

/// <summary>The table area's pieces in the build: the row-alert editor with its filter editors, the watchlist menu.</summary>
public class TableAreaTests
{
    [Fact]
    public void AlertEditorAddsAConditionToTheAlertsFilterGroup()
    {
        var price = new ColumnBaseInformation("Last", TableBaseType.Double, "Last");
        var alert = new AlertData { Name = "Spike", Columns = { price, new ColumnBaseInformation("Sym", TableBaseType.String, "Symbol") } };
        alert.Groups.Add(new ConditionGroup
        {
            ConditionItems = { new ConditionItem { Column = price, ConditionType = TableConditionType.Equal, ConditionValue = "10" } },
        });
        var page = new FakeHtml();
        var editor = SettingItemViewController.CreateController(page, new SettingItemAlert("Alert", alert));
        editor.Initialize();
        editor.Populate();

        // the group's add button (its id ends with "add"): a second condition on the first column joins the group
        var add = page.Handlers.First(h => h.Key.Id.StartsWith("conditionGroup") && h.Key.Id.EndsWith("addtext") && h.Key.Event == "click").Value;
        add("add", null);

        var items = Assert.Single(alert.Groups).ConditionItems;
        Assert.Equal(2, items.Count);
        Assert.Equal(price, items[1].Column);
    }

    [Fact]
    public void AlertEditorShownAgainKeepsOneEditorPerGroupAndCondition()
    {
        var price = new ColumnBaseInformation("Last", TableBaseType.Double, "Last");
        var alert = new AlertData { Name = "Spike", Columns = { price } };
        alert.Groups.Add(new ConditionGroup { ConditionItems = { new ConditionItem { Column = price, ConditionValue = "10" } } });
        var editor = SettingItemViewController.CreateController(new FakeHtml(), new SettingItemAlert("Alert", alert));
        editor.Initialize();
        editor.Populate();

        editor.Populate();
        var set = (TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers.ConditionSetViewController)editor.GetType()
            .GetField("conditionSetViewController", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(editor);
        var group = Assert.Single(set.groupControllers);
        group.Populate();
        Assert.Single((System.Collections.IList)group.GetType().GetField("conditionItems", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(group));
    }

    private sealed class Cell : ITableDataObject { }

    private sealed class CellText : ITableCellDataProvider
    {
        public object GetCellData(ITableDataObject rowDataObject, ITableDataObject columnDataObject) => "x";
    }

    [Fact]
    public void TableGivenNewColumnsKeepsOnlyTheirCellsInItsRows()
    {
        var table = new TableViewController(new FakeHtml(), "table", new CellText());
        table.AddRow(new Cell());
        var columns = typeof(TableViewController).GetProperty("ColumnsObjects", BindingFlags.Instance | BindingFlags.NonPublic)!;

        columns.SetValue(table, new ObservableCollection<ITableDataObject> { new Cell(), new Cell() });
        columns.SetValue(table, new ObservableCollection<ITableDataObject> { new Cell() });

        var row = Assert.Single((List<TableRowViewController>)typeof(TableViewController).GetField("_bodyRows", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(table));
        Assert.Single((System.Collections.IList)typeof(TableRowViewController).GetField("_tableCells", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(row));
    }

    [Fact]
    public void WatchlistMenuNestsLoadedListsByGroupAndRemovesAStoredList()
    {
        TestApplication.Install();
        var loaded = new SymbolList("Majors") { AllowToModify = false, Group = "FX/Spot" };
        var stored = new SymbolList("Mine");
        Core.Instance.AddSymbolList(loaded);
        Core.Instance.AddSymbolList(stored);
        try
        {
            new SymbolListContextMenuManager().ShowContextMenu(Array.Empty<Symbol>());
            ApplicationCommandOpenPlugin open;
            lock (TestApplication.Commands)
                open = TestApplication.Commands.OfType<ApplicationCommandOpenPlugin>().Last(c => c.Name == "NativeContextMenu");
            var menu = (NativeContextMenu)open.Parameters["Menu"];

            // FX > Spot > Majors: the loaded list sits under its group path
            var fx = menu.Items.Single(i => i.Text == "FX");
            var majors = Assert.Single(Assert.Single(fx.Items, i => i.Text == "Spot").Items);
            Assert.Equal("Majors", majors.Text);
            Assert.Contains(menu.Items, i => i.Text == "Mine");

            Core.Instance.RemoveSymbolList("Mine");
            Assert.DoesNotContain(stored, Core.Instance.SymbolList);
        }
        finally
        {
            Core.Instance.RemoveSymbolList("Majors");
            Core.Instance.RemoveSymbolList("Mine");
        }
    }
}
