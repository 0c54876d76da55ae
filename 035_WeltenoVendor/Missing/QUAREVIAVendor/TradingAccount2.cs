// Account information messages of the web API (namespace TradingAccount2), absent from the repository: the accounts
// report the vendor turns into accounts (QUAREVIAVendor.Accounts.cs) and the currency rates it turns into assets (QUAREVIAVendor.Connection.cs).
// Written from the callers; field numbers are this program's own.
using System.Collections.Generic;
using ProtoBuf;

namespace TradingAccount2
{
    [ProtoContract]
    public class AccountsRequest
    {
    }

    /// <summary>Brokerages, each with its sales series, each with its accounts.</summary>
    [ProtoContract]
    public class AccountsReport
    {
        [ProtoMember(1)] public List<Brokerage> Brokerages { get; } = new();
    }

    [ProtoContract]
    public class Brokerage
    {
        [ProtoMember(1)] public uint Id { get; set; }
        [ProtoMember(2)] public string Name { get; set; }
        [ProtoMember(3)] public List<SalesSeries> SalesSeries { get; } = new();
    }

    [ProtoContract]
    public class SalesSeries
    {
        [ProtoMember(1)] public string Number { get; set; }
        [ProtoMember(2)] public string Name { get; set; }
        [ProtoMember(3)] public List<Account> Accounts { get; } = new();
    }

    [ProtoContract]
    public class Account
    {
        [ProtoMember(1)] public int AccountId { get; set; }
        [ProtoMember(2)] public string Name { get; set; }
        [ProtoMember(3)] public string BrokerageAccountId { get; set; }
        [ProtoMember(4)] public bool IsViewOnly { get; set; }
        [ProtoMember(5)] public bool IsGroupMember { get; set; }
    }

    [ProtoContract]
    public class CurrencyRatesRequest
    {
    }

    [ProtoContract]
    public class CurrencyRatesReport
    {
        [ProtoMember(1)] public List<BrokerageCurrencyRates> BrokerageCurrencyRates { get; } = new();
    }

    [ProtoContract]
    public class BrokerageCurrencyRates
    {
        [ProtoMember(1)] public uint BrokerageId { get; set; }
        [ProtoMember(2)] public List<CurrencyRate> CurrencyRates { get; } = new();
    }

    [ProtoContract]
    public class CurrencyRate
    {
        [ProtoMember(1)] public string Currency { get; set; }
        [ProtoMember(2)] public double Rate { get; set; }
        [ProtoMember(3)] public uint DecimalPlaces { get; set; }
    }
}
