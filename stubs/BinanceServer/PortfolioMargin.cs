// Stands in for the exchange's portfolio-margin REST API (/papi, signed) the COIN-M trading connection calls in that mode:
// listen keys, the unified account (equity, margins, total available balance, in USD at the mark prices) and its
// per-asset balances, the COIN-M positions, leverage brackets, position mode and the referral check. The account's
// COIN-M wallet and positions are the /dapi ones (CoinFutures.cs); its orders are the /papi/v1/cm routes' (mended: a plain
// one that fills moves the position and pushes the account update, with its events route "fs"; it moved nothing). On 127.0.0.1.
using System.Text.Json.Nodes;
using static BinanceServer.MarketState;

namespace BinanceServer;

public sealed partial class BinanceTestServer
{
    private void MapPortfolioMargin()
    {
        Rest("POST", "/papi/v1/listenKey", 1, ctx => ApiKeyed(ctx, a =>
        {
            var key = Convert.ToHexString(Guid.NewGuid().ToByteArray()).ToLowerInvariant();
            listenKeys[key] = a;
            return new JsonObject { ["listenKey"] = key };
        }));
        Rest("PUT", "/papi/v1/listenKey", 1, ctx => ApiKeyed(ctx, a => KnownListenKey(ctx.Request.Query["listenKey"], a)));
        Rest("DELETE", "/papi/v1/listenKey", 1, ctx => ApiKeyed(ctx, a =>
        {
            KnownListenKey(ctx.Request.Query["listenKey"], a);
            listenKeys.TryRemove(ctx.Request.Query["listenKey"].ToString(), out _);
            return new JsonObject();
        }));
        Rest("GET", "/papi/v1/account", 20, ctx => Signed(ctx, (a, _) => PmAccount(a)));
        Rest("GET", "/papi/v1/balance", 20, ctx => Signed(ctx, (a, _) => PmBalances(a)));
        Rest("GET", "/papi/v1/cm/positionRisk", 1, ctx => Signed(ctx, (a, _) => new JsonArray(CoinFuturesSymbols.Select(s => CmPosition(a, s)).ToArray())));
        Rest("GET", "/papi/v1/cm/leverageBracket", 1, ctx => Signed(ctx, (_, _) => new JsonArray(CoinFuturesSymbols.Select(s => (JsonNode)new JsonObject
        {
            ["symbol"] = s.Symbol,
            ["brackets"] = new JsonArray(new JsonObject { ["bracket"] = 1, ["initialLeverage"] = 125, ["qtyCap"] = 5, ["qtylFloor"] = 0, ["maintMarginRatio"] = 0.004, ["cum"] = 0 }),
        }).ToArray())));
        Rest("GET", "/papi/v1/cm/positionSide/dual", 30, ctx => Signed(ctx, (_, _) => new JsonObject { ["dualSidePosition"] = false }));
        Rest("GET", "/papi/v1/apiReferral/ifNewUser", 1, ctx => Signed(ctx, (a, p) => new JsonObject
        {
            ["brokerId"] = TradingState.Get(p, "brokerId"), ["rebateWorking"] = false, ["ifNewUser"] = Trading.OrderCount(a) == 0,
        }));
    }

    /// <summary>The coins of the COIN-M wallet: (asset, wallet, unrealized profit, initial margin, available), in coin, and the coin's mark price.</summary>
    private IEnumerable<(string Asset, decimal Wallet, decimal Unrealized, decimal Initial, decimal Available, decimal Mark)> PmCoins(Account account)
        => CoinFuturesSymbols.GroupBy(s => s.BaseAsset).Select(g => g.First())
            .Select(s => (s.BaseAsset, CoinWallet(account, s).Free, CmUnrealizedProfit(account, s), CmInitialMargin(account, s), CmAvailable(account, s), MarkPrice(s)));

    /// <summary>The unified account, in USD: each coin's value at its mark price.</summary>
    public JsonNode PmAccount(Account account)
    {
        lock (Trading.Lock)
        {
            var coins = PmCoins(account).ToList();
            var equity = coins.Sum(c => (c.Wallet + c.Unrealized) * c.Mark);
            var initial = coins.Sum(c => c.Initial * c.Mark);
            var available = coins.Sum(c => c.Available * c.Mark);
            return new JsonObject
            {
                ["uniMMR"] = "0", ["accountEquity"] = D(equity), ["actualEquity"] = D(equity), ["accountInitialMargin"] = D(initial),
                ["accountMaintMargin"] = D(initial / 5), ["accountStatus"] = "NORMAL", ["virtualMaxWithdrawAmount"] = D(available),
                ["totalAvailableBalance"] = D(available), ["totalMarginOpenLoss"] = "0", ["updateTime"] = Now,
            };
        }
    }

    private JsonNode PmBalances(Account account)
    {
        lock (Trading.Lock)
            return new JsonArray(PmCoins(account).Select(c => (JsonNode)new JsonObject
            {
                ["asset"] = c.Asset, ["totalWalletBalance"] = D(c.Wallet), ["crossMarginAsset"] = "0", ["crossMarginBorrowed"] = "0",
                ["crossMarginFree"] = "0", ["crossMarginInterest"] = "0", ["crossMarginLocked"] = "0", ["umWalletBalance"] = "0",
                ["umUnrealizedPNL"] = "0", ["cmWalletBalance"] = D(c.Wallet), ["cmUnrealizedPNL"] = D(c.Unrealized), ["negativeBalance"] = "0",
                ["updateTime"] = Now,
            }).ToArray());
    }
}
