/*
 * Declares the shared vocabulary of the vendor layer: enums for order, position, connection,
 * subscription and market-data states, callback delegates for streamed data, and interfaces for
 * endpoint, credential and symbol metadata. There is no logic here, only declarations. Market-data
 * callbacks receive the IDeltaSymbol they belong to along with the payload, while account
 * callbacks for products, orders, positions and fills receive only the payload. Every enum sets
 * its numeric values explicitly, so the member with value zero is what an unassigned field or
 * default(T) reads as.
 */
using System.ComponentModel;
using DeltaVendor.API;
using DeltaVendor.API.Models;
using DeltaVendor.Extensions;
using DeltaVendor.Helper;
using DeltaVendor.Helper.ws;
using DeltaVendor.WsEntities;
using System.Net.WebSockets;
using System.Runtime.Serialization;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading;
using System.Threading.Channels;
using System.Diagnostics.CodeAnalysis;
using System.Net.Http.Json;
using StreamConnection.Shared;
using TradingPlatform.BusinessLayer;
using JsonException = System.Text.Json.JsonException;
using System.Net.NetworkInformation;
using Timer = System.Timers.Timer;
using TradingPlatform.BusinessLayer.Utils;
using System.ComponentModel.DataAnnotations;

namespace DeltaVendor.Common
{
    /// <summary>
    /// An unassigned SubscriptionStatus field reads as None, because None holds the value zero.
    /// </summary>
    internal enum SubscriptionStatus : int
    {
        None = 0,
        Pending = 1,
        Subscribed = 2,
        Unsubscribing = 3,
        Failed = 4,
    }

    /// <summary>
    /// The isSnapshot flag lets a handler tell a full book from an incremental change, so it knows
    /// whether to replace or merge its stored orderBook.
    /// </summary>
    internal delegate void OrderBookUpdateHandler(IDeltaSymbol symbol, DeltaOrderBook orderBook, bool isSnapshot);

    /// <summary>
    /// Receives ConnectionEvent values; Reconnected is the only member of that enum.
    /// </summary>
    internal interface IConnectionEventListener
    {
        void Handle(ConnectionEvent connectionEvent);
    }

    internal delegate void TradeHandler(IDeltaSymbol symbol, DeltaTrade trade);

    internal delegate void QuoteHandler(IDeltaSymbol symbol, DeltaQuote quote);

    /// <summary>
    /// Last is zero, so a PriceSource that is never set reads as Last.
    /// </summary>
    internal enum PriceSource : int
    {
        Last = 0,
        Mark = 1,
        Spot = 2,
    }

    internal delegate void MarkPriceHandler(IDeltaSymbol symbol, DeltaMarkPrice markPrice);

    /// <summary>
    /// Extends IDeltaEndpoints, so any credentials object also supplies the REST and WebSocket
    /// addresses, the testnet flag and the connection name, and both can travel as one value.
    /// </summary>
    internal interface IDeltaCredentials : IDeltaEndpoints
    {
        string ApiKey
        {
            get;
        }

        string SecretKey
        {
            get;
        }
    }

    internal delegate void TickerHandler(IDeltaSymbol symbol, DeltaTicker ticker);

    internal delegate void FundingRateHandler(IDeltaSymbol symbol, DeltaFundingRate fundingRate);

    /// <summary>
    /// Groups the REST address, the WebSocket address, the testnet flag and a connection name so
    /// that callers can take one object instead of separate strings.
    /// </summary>
    internal interface IDeltaEndpoints
    {
        string Rest
        {
            get;
        }

        string Ws
        {
            get;
        }

        bool IsTestnet
        {
            get;
        }
        string ConnectionName
        {
            get;
        }
    }

    /// <summary>
    /// Limit is zero, so an OrderType that is never set reads as Limit rather than Market.
    /// </summary>
    internal enum OrderType : int
    {
        Limit = 0,
        Market = 1,
        StopLimit = 2,
        StopMarket = 3,
    }

    /// <summary>
    /// Each member carries two text forms: Description holds a readable label such as "Liquidation
    /// fee", and EnumMember holds a lowercase snake_case token such as "liquidation_fee". Values
    /// run without gaps from 0 to 32, and a new member needs both attributes so that it matches the
    /// others.
    /// </summary>
    internal enum TransactionType : int
    {
        [Description("Cashflow")]
        [EnumMember(Value = "cashflow")]
        Cashflow = 0,

        [Description("Deposit")]
        [EnumMember(Value = "deposit")]
        Deposit = 1,

        [Description("Withdrawal")]
        [EnumMember(Value = "withdrawal")]
        Withdrawal = 2,

        [Description("Commission")]
        [EnumMember(Value = "commission")]
        Commission = 3,

        [Description("Conversion")]
        [EnumMember(Value = "conversion")]
        Conversion = 4,

        [Description("Funding")]
        [EnumMember(Value = "funding")]
        Funding = 5,

        [Description("Settlement")]
        [EnumMember(Value = "settlement")]
        Settlement = 6,

        [Description("Liquidation fee")]
        [EnumMember(Value = "liquidation_fee")]
        LiquidationFee = 7,

        [Description("Spot trade")]
        [EnumMember(Value = "spot_trade")]
        SpotTrade = 8,

        [Description("Withdrawal cancellation")]
        [EnumMember(Value = "withdrawal_cancellation")]
        WithdrawalCancellation = 9,

        [Description("Referral bonus")]
        [EnumMember(Value = "referral_bonus")]
        ReferralBonus = 10,

        [Description("Sub account transfer")]
        [EnumMember(Value = "sub_account_transfer")]
        SubAccountTransfer = 11,

        [Description("Commission rebate")]
        [EnumMember(Value = "commission_rebate")]
        CommissionRebate = 12,

        [Description("Promo credit")]
        [EnumMember(Value = "promo_credit")]
        PromoCredit = 13,

        [Description("Trading credits")]
        [EnumMember(Value = "trading_credits")]
        TradingCredits = 14,

        [Description("Trading credits forfeited")]
        [EnumMember(Value = "trading_credits_forfeited")]
        TradingCreditsForfeited = 15,

        [Description("Trading credits paid")]
        [EnumMember(Value = "trading_credits_paid")]
        TradingCreditsPaid = 16,

        [Description("Trading fee credits paid liquidation fee")]
        [EnumMember(Value = "trading_fee_credits_paid_liquidation_fee")]
        TradingFeeCreditsPaidLiquidationFee = 17,

        [Description("Trading credits reverted")]
        [EnumMember(Value = "trading_credits_reverted")]
        TradingCreditsReverted = 18,

        [Description("Interest credit")]
        [EnumMember(Value = "interest_credit")]
        InterestCredit = 19,

        [Description("External deposit")]
        [EnumMember(Value = "external_deposit")]
        ExternalDeposit = 20,

        [Description("Credit line")]
        [EnumMember(Value = "credit_line")]
        CreditLine = 21,

        [Description("Trading competition")]
        [EnumMember(Value = "trading_competition")]
        TradingCompetition = 22,

        [Description("Fund deposit")]
        [EnumMember(Value = "fund_deposit")]
        FundDeposit = 23,

        [Description("Fund withdrawal")]
        [EnumMember(Value = "fund_withdrawal")]
        FundWithdrawal = 24,

        [Description("Fund wallet deposit")]
        [EnumMember(Value = "fund_wallet_deposit")]
        FundWalletDeposit = 25,

        [Description("Fund wallet withdrawal")]
        [EnumMember(Value = "fund_wallet_withdrawal")]
        FundWalletWithdrawal = 26,

        [Description("Fund reward")]
        [EnumMember(Value = "fund_reward")]
        FundReward = 27,

        [Description("Trade farming reward")]
        [EnumMember(Value = "trade_farming_reward")]
        TradeFarmingReward = 28,

        [Description("Revert")]
        [EnumMember(Value = "revert")]
        Revert = 29,

        [Description("Raf bonus")]
        [EnumMember(Value = "raf_bonus")]
        RafBonus = 30,

        [Description("Fill appropriation")]
        [EnumMember(Value = "fill_appropriation")]
        FillAppropriation = 31,

        [Description("Incident compensation")]
        [EnumMember(Value = "incident_compensation")]
        IncidentCompensation = 32,
    }

    /// <summary>
    /// GoodTillCancel is zero, so an unset TimeInForce reads as GoodTillCancel.
    /// </summary>
    internal enum TimeInForce : int
    {
        GoodTillCancel = 0,
        ImmediateOrCancel = 1,
        FillOrKill = 2,
    }

    /// <summary>
    /// Open is zero, so an OrderStatus that is never assigned reads as Open, not Pending.
    /// </summary>
    internal enum OrderStatus : int
    {
        Open = 0,
        Pending = 1,
        Closed = 2,
        Cancelled = 3,
        Rejected = 4,
    }

    /// <summary>
    /// Describes a tradable instrument by name, identifiers and type. The three Has flags state
    /// which streams, mark, quotes or order book, the symbol provides.
    /// </summary>
    internal interface IDeltaSymbol
    {
        string SymbolName
        {
            get;
        }
        DeltaIdentifier QuoteAssetId
        {
            get;
        }
        DeltaIdentifier UnderlyingAssetId
        {
            get;
        }
        string Description
        {
            get;
        }
        DeltaIdentifier Id
        {
            get;
        }
        string FormattedName
        {
            get;
        }
        DeltaSymbolType SymbolType
        {
            get;
        }
        bool HasMarkData
        {
            get;
        }
        bool HasQuotesData
        {
            get;
        }
        bool HasOrderBookData
        {
            get;
        }
    }

    /// <summary>
    /// Unknown is zero, so an unset DeltaSymbolType reads as Unknown.
    /// </summary>
    internal enum DeltaSymbolType : int
    {
        Unknown = 0,
        Perpetual = 1,
        Futures = 2,
        CallOption = 3,
        PutOption = 4,
        Spot = 5,
    }

    /// <summary>
    /// Here Unknown is the last value, 11, not zero; an unset ContractType therefore reads as
    /// PerpetualFutures, unlike DeltaSymbolType.
    /// </summary>
    internal enum ContractType : int
    {
        PerpetualFutures = 0,
        Futures = 1,
        CallOptions = 2,
        PutOptions = 3,
        MoveOptions = 4,
        Spreads = 5,
        InterestRateSwaps = 6,
        Spot = 7,
        TurboCallOptions = 8,
        TurboPutOptions = 9,
        OptionsCombos = 10,
        Unknown = 11,
    }

    /// <summary>
    /// Takes only the product, with no separate symbol argument, unlike the market-data handlers
    /// above.
    /// </summary>
    internal delegate void ProductHandler(DeltaProduct product);

    /// <summary>
    /// Each numeric value equals the bar length in minutes. For example, FourHours is 4 × 60 = 240,
    /// OneDay is 24 × 60 = 1440 and OneWeek is 7 × 1440 = 10080, so a value can be turned into a
    /// TimeSpan with TimeSpan.FromMinutes((int)resolution).
    /// </summary>
    internal enum Resolution : int
    {
        /// <summary>
        /// None has no EnumMember token, so it has no text form like the other members.
        /// </summary>
        None = 0,

        [EnumMember(Value = "1m")]
        OneMinute = 1,

        [EnumMember(Value = "3m")]
        ThreeMinutes = 3,

        [EnumMember(Value = "5m")]
        FiveMinutes = 5,

        [EnumMember(Value = "15m")]
        FifteenMinutes = 15,

        [EnumMember(Value = "30m")]
        ThirtyMinutes = 30,

        [EnumMember(Value = "1h")]
        OneHour = 60,

        [EnumMember(Value = "2h")]
        TwoHours = 120,

        [EnumMember(Value = "4h")]
        FourHours = 240,
        [EnumMember(Value = "6h")]
        SixHours = 360,
        [EnumMember(Value = "1d")]
        OneDay = 1440,
        [EnumMember(Value = "1w")]
        OneWeek = 10080,
    }

    /// <summary>
    /// Takes only the order; any symbol has to be found from the order's own data.
    /// </summary>
    internal delegate void OrderHandler(DeltaOrder order);

    internal enum MarginMode : int
    {
        Isolated = 0,
        Cross = 1,
        Portfolio = 2,
    }

    internal delegate void PositionHandler(DeltaPosition position);

    /// <summary>
    /// None is zero, so an unset TriggerMethod names no trigger price.
    /// </summary>
    internal enum TriggerMethod : int
    {
        None = 0,
        LastTradedPrice = 1,
        MarkPrice = 2,
        SpotPrice = 3,
    }

    /// <summary>
    /// Disconnected is zero, so a ConnectionStatus that is never set reads as Disconnected.
    /// </summary>
    internal enum ConnectionStatus : int
    {
        Disconnected = 0,
        Connecting = 1,
        Connected = 2,
        Reconnecting = 3,
    }

    /// <summary>
    /// None is zero and stands for having no side; Long and Short follow it.
    /// </summary>
    internal enum PositionSide : int
    {
        None = 0,
        Long = 1,
        Short = 2,
    }

    /// <summary>
    /// Normal is zero, so a FillType that is never set reads as Normal.
    /// </summary>
    internal enum FillType : int
    {
        Normal = 0,
        Adl = 1,
        Liquidation = 2,
        Settlement = 3,
    }

    /// <summary>
    /// The only member, Reconnected, also has the value zero, so an unset ConnectionEvent field
    /// cannot be told apart from a real Reconnected event.
    /// </summary>
    internal enum ConnectionEvent : int
    {
        Reconnected = 0,
    }

    /// <summary>
    /// Takes only the fill, in the same way as the order and position handlers.
    /// </summary>
    internal delegate void FillHandler(DeltaFill fill);

}
