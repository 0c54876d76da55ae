using System.Dynamic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Plugins.PluginParameters;

namespace Panels.Tests;

public class PopupTests
{
    [Fact]
    public void Confirmation_popup_runs_its_callback_on_confirm()
    {
        bool confirmed = false;
        var panel = PanelTests.Open<ConfirmationPopupPlugin.ConfirmationPopupPlugin>("ConfirmationPopupPlugin",
            new PluginParameters { { "TEXT", "Close all?" }, { "CALLBACK", new Action(() => confirmed = true) } });

        Headless.Raise(panel.Window.Browser, "confirm_button", JavaScriptEvents.ON_CLICK);

        Assert.True(confirmed);
    }

    [Fact]
    public void Color_picker_hands_the_page_colour_to_its_callback()
    {
        var colors = new List<System.Drawing.Color>();
        var panel = PanelTests.Open<ColorPickerPlugin.ColorPickerPlugin>("ColorPickerPlugin",
            new PluginParameters { { "CALLBACK", new Action<System.Drawing.Color>(colors.Add) } });

        Headless.Raise(panel.Window.Browser, "ColorChanged", JavaScriptEvents.ON_CUSTOM_EVENT, "rgba(10, 20, 30, 1)");

        var color = Assert.Single(colors);
        Assert.Equal((10, 20, 30, 255), (color.R, color.G, color.B, color.A));
    }

    [Fact]
    public void Message_box_answers_the_clicked_button()
    {
        var results = new List<MessageBoxResult>();
        var panel = PanelTests.Open<MessageBoxScreenPlugin.MessageBoxScreenPlugin>("MessageBoxScreenPlugin",
            new MessageBoxParameters { Message = "Delete?", Buttons = MessageBoxButton.YesNo, Callback = results.Add });

        Headless.Raise(panel.Window.Browser, "buttons:nobutton", "onclick");

        Assert.Equal(MessageBoxResult.No, Assert.Single(results));
    }

    [Fact]
    public void Message_box_answers_No_to_Escape_and_Cancel_once_to_a_close_after_a_second_populate()
    {
        var results = new List<MessageBoxResult>();
        var args = new MessageBoxParameters { Message = "Delete?", Buttons = MessageBoxButton.YesNo, Callback = results.Add };
        var panel = PanelTests.Open<MessageBoxScreenPlugin.MessageBoxScreenPlugin>("MessageBoxScreenPlugin", args);
        panel.OnKeyDown(new NativeKeyEventArgs(NativeKey.Escape));
        Assert.Equal(MessageBoxResult.No, Assert.Single(results));

        // the singleton window shown again, then closed by its header button
        results.Clear();
        args.Callback = results.Add;
        panel.Populate(args);
        Headless.RaiseEvent(panel.Window, "ClosedNative");
        Assert.Equal(MessageBoxResult.Cancel, Assert.Single(results));
    }

    [Fact]
    public void Symbol_list_creator_adds_the_symbols_as_a_new_list_to_the_core()
    {
        var symbols = new List<Symbol> { TestMarket.AddSymbol("LST", 10, 10.1) };
        var panel = PanelTests.Open<SymbolListCreatorPlugin.SymbolListCreatorPlugin>("SymbolListCreatorPlugin", new PluginParameters { { "PARAMETER", symbols } });

        Headless.Raise(panel.Window.Browser, "savetext");

        var list = Assert.Single(Core.Instance.SymbolList, l => l.Symbols.SequenceEqual(symbols));
        Assert.StartsWith("New list", list.Name);
    }

    [Fact]
    public void Date_range_picker_returns_the_preset_a_pick_matches_else_the_picked_days()
    {
        var week = new DateTimeRange(new Period(BasePeriod.Day, 7));
        DatePickerParams picked = null;
        var args = new DatePickerParams
        {
            Format = DatePickerPluginFormat.Classic,
            Ranges = new() { ["Last week"] = week },
            RangeSelector = new DateTimeRange(DateTime.UtcNow.AddDays(-1), DateTime.UtcNow),
            Callback = p => picked = p,
        };
        var panel = PanelTests.Open<DateRangePicker.DateRangePickerPlugin>("DateRangePickerPlugin", new PluginParameters { { "PARAMETER", args } });
        var culture = Core.Instance.TimeUtils.CultureInfo;
        dynamic Pick(DateTime from, DateTime to)
        {
            dynamic range = new ExpandoObject();
            range.StartDate = from.ToString(culture.DateTimeFormat.ShortDatePattern, culture);
            range.EndDate = to.ToString(culture.DateTimeFormat.ShortDatePattern, culture);
            return range;
        }

        Headless.Raise(panel.Window.Browser, "demo", "oncustomevent", Pick(week.From, week.To));
        Assert.Equal(DateTimeRangeType.Backward, picked.RangeSelector.RangeType);
        Assert.NotSame(week, picked.RangeSelector);

        panel.Populate(new PluginParameters { { "PARAMETER", args } });
        Headless.Raise(panel.Window.Browser, "demo", "oncustomevent", Pick(new DateTime(2026, 3, 2), new DateTime(2026, 3, 5)));
        Assert.Equal(DateTimeRangeType.Custom, picked.RangeSelector.RangeType);
        Assert.Equal((new DateTime(2026, 3, 2), new DateTime(2026, 3, 5)), (picked.RangeSelector.From, picked.RangeSelector.To));
    }
}

public class DateRangePickerTests
{
    [Fact]
    public void Populate_runs_the_click_script_instead_of_replacing_the_markup()
    {
        var args = new PluginParameters { { "PARAMETER", new DatePickerParams { Format = DatePickerPluginFormat.Classic, Ranges = new(), RangeSelector = new DateTimeRange(DateTime.Today, DateTime.Today.AddDays(1)) } } };
        var panel = PanelTests.Open<DateRangePicker.DateRangePickerPlugin>("DateRangePickerPlugin", args);

        Assert.Contains(((Headless)(object)panel.Window.Browser).Updates, u => u.Value == "$('#demo').click();" && u.Action == HtmlAction.DoInJavaScript);
    }
}
