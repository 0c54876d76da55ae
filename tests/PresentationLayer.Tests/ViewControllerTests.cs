using System.Drawing;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace PresentationLayer.Tests;

public class ViewControllerTests
{
    [Fact]
    public void NumberEditorEditsItsSettingAndRefusesAValueOutOfRange()
    {
        var setting = new SettingItemInteger("Depth", 10) { Minimum = 1, Maximum = 50, Increment = 1 };
        var settingChanges = new List<object>();
        setting.ValueChanged += (_, e) => settingChanges.Add(e.NewValue);

        var page = new FakeHtml();
        var editor = SettingItemViewController.CreateController(page, setting);
        int editorChanges = 0;
        editor.ValueChanged += _ => editorChanges++;

        // the editor shows the setting (its limits and value come through the bindings)
        var numeric = (NumericViewController)typeof(SettingItemNumberViewController<int>)
            .GetField("numericViewController", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
            .GetValue(editor);
        Assert.Equal(10m, numeric.Value);
        Assert.Equal(50m, numeric.Maximum);

        // the user enters 25: the setting takes it and both raise their changed events
        numeric.Value = 25;
        Assert.Equal(25, setting.Value);
        Assert.Equal(new object[] { 25 }, settingChanges);
        Assert.Equal(1, editorChanges);

        // 500 is beyond the setting's maximum: the editor refuses it and stores the limit
        numeric.Value = 500;
        Assert.Equal(50, setting.Value);
        Assert.Equal(new object[] { 25, 50 }, settingChanges);

        // a change of the setting (e.g. loaded settings) shows in the editor
        setting.Value = 7;
        Assert.Equal(7m, numeric.Value);
    }

    // A symbol list's editor shows a row for each entry, also for one with no symbol chosen yet (which it can then edit or remove).
    [Fact]
    public void Symbol_list_editor_shows_a_row_for_an_entry_without_a_symbol()
    {
        var list = new SettingItemList("Symbols", new List<SettingItem> { new SettingItemSymbol("S1", TestMarket.AddSymbol("SLE")), new SettingItemSymbol("S2") });
        var type = typeof(SettingItemViewController).Assembly.GetType("SettingListViewControllers.SymbolListSettingItemViewController", true);
        var editor = (ViewController)Activator.CreateInstance(type, [new FakeHtml(), list, null]);

        editor.Populate();

        var rows = (System.Collections.ICollection)type.BaseType.GetField("items", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).GetValue(editor);
        Assert.Equal(2, rows.Count);
    }

    [Fact]
    public void RadioSwitchSelectsTheItemItShowsChecked()
    {
        var radio = new RadioButtonSwitcherViewController(new FakeHtml(), "mode");
        Assert.Empty(radio.Items);

        var items = new List<SelectItem> { new("Simple", 0), new("Multi", 1) };
        radio.Items = items;
        Assert.Same(items[0], radio.SelectedItem);
    }

    private static T Field<T>(object owner, string name)
        => (T)owner.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(owner);

    [Fact]
    public void ColourSwitchedOffAndOnAgainGetsItsLoadedColourBack()
    {
        var setting = new SettingItemColor("Line", Color.Red) { AllowDisableColor = true };
        var editor = SettingItemViewController.CreateController(new FakeHtml(), setting);
        editor.Populate();
        Assert.Equal(Color.Red, setting.Value);
        var enable = Field<CheckBoxViewController>(editor, "enableColorCheckBox");

        enable.Checked = false;
        Assert.Equal(Color.Empty, setting.Value);
        enable.Checked = true;
        Assert.Equal(Color.Red, setting.Value);
    }

    [Fact]
    public void DateOnlySettingShowsItsOwnDayInAZoneWestOfUtc()
    {
        var time = Core.Instance.TimeUtils;
        var before = time.SelectedTimeZone;
        time.SelectedTimeZone = new TradingPlatform.BusinessLayer.TimeZone { Id = "America/New_York" };
        try
        {
            var day = new DateTime(2024, 3, 15, 0, 0, 0, DateTimeKind.Utc);
            var setting = new SettingItemDateTime("Expiry", day) { Format = DatePickerFormat.Date };
            var editor = SettingItemViewController.CreateController(new FakeHtml(), setting);
            editor.Populate();

            var picker = Field<TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController.DateTimeViewController>(editor, "dateTimeViewController");
            Assert.Equal(day.Date, picker.SelectedDate?.Date);
        }
        finally
        {
            time.SelectedTimeZone = before;
        }
    }

    [Fact]
    public void FilePickedInTheDefaultFolderIsStoredRelativeToIt()
    {
        var folder = Directory.CreateTempSubdirectory().FullName;
        var inside = Path.Combine(folder, "a.csv");
        var beside = folder + "base.csv"; // a sibling whose name begins with the folder's
        File.WriteAllText(inside, "");
        File.WriteAllText(beside, "");
        try
        {
            var setting = new SettingItemFile("Data", null) { DefaultFolder = folder + Path.DirectorySeparatorChar };
            var editor = SettingItemViewController.CreateController(new FakeHtml(), setting);
            editor.Initialize();
            var pick = editor.GetType().GetMethod("SetFile", BindingFlags.Instance | BindingFlags.NonPublic)!;

            pick.Invoke(editor, new object[] { inside });
            Assert.Equal("a.csv", setting.Value);

            setting.DefaultFolder = folder;
            pick.Invoke(editor, new object[] { beside });
            Assert.Equal(beside, setting.Value);
        }
        finally
        {
            File.Delete(beside);
            Directory.Delete(folder, true);
        }
    }

    [Fact]
    public void PasswordTypedIntoAnEmptySettingIsKeptAsTheBoxSays()
    {
        var setting = new SettingItemPassword("Secret", null);
        var editor = SettingItemViewController.CreateController(new FakeHtml(), setting);
        editor.Initialize();
        editor.BindingContext = setting;
        editor.Populate();

        Field<PasswordViewController>(editor, "passwordViewController").Text = "pa55";

        var holder = Assert.IsType<PasswordHolder>(setting.Value);
        Assert.Equal("pa55", holder.Password);
        Assert.False(holder.SavePassword);
    }
}
