using EasyRTD.Servers.DataType;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.RTD.Protocol;
using RtdProviders;

namespace RTD.Tests;

/// <summary>The topics the part's factory RtdDataProvider.Create adds to the Server generation's: more symbol
/// fields and the EasyRTD subscriptions (symbol by property, accounts, history value, symbol search, timer).</summary>
public class FactoryTopicsTests
{
    private static string AddAccount(double balance, List<AdditionalInfoItem> info = null)
    {
        string id = "A" + Guid.NewGuid().ToString("N")[..8];
        ExcelSide.Vendor.Push(new MessageAccount { AccountId = id, AccountName = id, Balance = balance, AccountAdditionalInfo = info });
        ExcelSide.WaitFor(() => Core.Instance.Accounts.Any(a => a.Id == id));
        return id;
    }

    // Job: a symbol field only the factory's providers serve (spread: the core's, in ticks of 0.01), from the quote.
    [Fact]
    public void QuoteKind_Spread_FromTheCoresQuote()
    {
        using var excel = new ExcelSide();
        string symbol = ExcelSide.AddSymbol(1.25, 1.5);
        excel.Connect(1, 낖.냶, symbol, 낖.냮, ExcelSide.Market.Name);
        Assert.Equal(25, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(1)).Data, 6);
    }

    // Job: the EasyRTD symbol subscription reads a symbol's property by name (the last price).
    [Fact]
    public void SymbolKind_Last_FromTheCore()
    {
        using var excel = new ExcelSide();
        string symbol = ExcelSide.AddSymbol(99, 101);
        ExcelSide.Vendor.Push(new Last(symbol, 100, 1, DateTime.UtcNow));
        ExcelSide.WaitFor(() => ExcelSide.Market.BusinessObjects.GetSymbol(symbol).Last == 100);
        excel.Connect(2, 낖.넌, symbol, "Last", ExcelSide.Market.Name);
        Assert.Equal(100.ToString(), Assert.IsType<RtdMessageDataUpdate<string>>(excel.Next(2)).Data);
    }

    // Job: an account's balance, and the account list growing when an account appears.
    [Fact]
    public void AccountKinds_BalanceAndList()
    {
        using var excel = new ExcelSide();
        string account = AddAccount(1500);
        excel.Connect(3, 낖.냯, account, DataType.Account.BALANCE, ExcelSide.Market.Name);
        Assert.Equal(1500, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(3)).Data);

        excel.Connect(4, 낖.낰);
        Assert.Contains(account, Assert.IsType<RtdMessageDataUpdate<string>>(excel.Next(4)).Data);
        string added = AddAccount(1);
        Assert.Contains(added, Assert.IsType<RtdMessageDataUpdate<string>>(excel.Next(4)).Data);
    }

    // Job: an account's additional figure held as a decimal is sent as a number.
    [Fact]
    public void AccountKind_DecimalAdditionalInfo()
    {
        using var excel = new ExcelSide();
        string account = AddAccount(1, new() { new AdditionalInfoItem { Id = "Margin", DataType = ComparingType.Decimal, Value = 12.5m } });
        excel.Connect(8, 낖.냯, account, "Margin", ExcelSide.Market.Name);
        Assert.Equal(12.5, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(8)).Data);
    }

    // Job: a history value (the newest one-minute bar's close) through the core's history.
    [Fact]
    public void AdditionalDataKind_NewestBarClose()
    {
        using var excel = new ExcelSide();
        string symbol = ExcelSide.AddSymbol(10, 11);
        var now = DateTime.UtcNow;
        ExcelSide.Vendor.Bars.Clear();
        ExcelSide.Vendor.Bars.Add(new HistoryItemBar { TicksLeft = now.AddMinutes(-2).Ticks, Open = 10, High = 11, Low = 9, Close = 10.5 });
        ExcelSide.Vendor.Bars.Add(new HistoryItemBar { TicksLeft = now.AddMinutes(-1).Ticks, Open = 10.5, High = 12, Low = 10, Close = 11.5 });
        excel.Connect(5, 낖.낭, symbol, "", "", "", "0", "", ExcelSide.Market.Name);
        Assert.Equal(11.5, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(5)).Data);
    }

    // Job: the symbol search lists the ids the filter finds.
    [Fact]
    public void ExchangesKind_ListsFoundSymbols()
    {
        using var excel = new ExcelSide();
        string symbol = ExcelSide.AddSymbol(1, 2);
        excel.Connect(6, 낖.낒, symbol);
        Assert.Equal(Strings.ArrayPrefix + symbol + Strings.ArraySuffix, Assert.IsType<RtdMessageDataUpdate<string>>(excel.Next(6)).Data);
    }

    // Job: the timer topic sends a table of numbers at once.
    [Fact]
    public void TimerKind_SendsATable()
    {
        using var excel = new ExcelSide();
        excel.Connect(7, 낖.납);
        string data = Assert.IsType<RtdMessageDataUpdate<string>>(excel.Next(7)).Data;
        Assert.StartsWith(Strings.ArrayPrefix, data);
        Assert.Equal(4, data.Split(Strings.SeparatorRows).Length);
    }
}
