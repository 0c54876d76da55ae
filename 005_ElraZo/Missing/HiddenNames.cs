// The names ElraZo.FinancialReportsAndStreams.cs gives, in the hidden namespace 낤, to classes the part holds under plain names: 낤냟 is the REST
// calls (NorbefenHttpClientExtensions: 낿 one order, 낒 the positions, 낰 the financials), 낤냪 the account stream's
// converter (MessageAccountConverter), 낤냧 the market stream's (MarketEventJsonConverter). Each passes on to the
// class it names.
using System.Net.Http;
using System.Text.Json;
using System.Text.Json.Serialization;
using ElraZo.RestApi;
using ElraZo.RestApi.Models.Account.Orders;
using ElraZo.RestApi.Models.Account.Position;
using ElraZo.RestApi.Models.Fundamentals;
using ElraZo.WebSocketApi.Account;
using ElraZo.WebSocketApi.Market;

namespace 낤
{
    internal static class 낤냟
    {
        internal static Orders 낿(HttpClient client, string accountId, string orderId, CancellationToken token) => client.GetOrder(accountId, orderId, token);

        internal static PositionsRootObject 낒(HttpClient client, string accountId, CancellationToken token) => client.GetPositions(accountId, token);

        internal static FundamentalReportRootObject<FinancialInformationTable>[] 낰(HttpClient client, string[] symbols, CancellationToken token) => client.GetFinancials(symbols, token);
    }

    internal sealed class 낤냪 : JsonConverter<MessageAccountBase>
    {
        private readonly MessageAccountConverter converter = new();
        public override bool CanConvert(Type objectType) => converter.CanConvert(objectType);
        public override MessageAccountBase Read(ref Utf8JsonReader reader, Type type, JsonSerializerOptions options) => converter.Read(ref reader, type, options);
        public override void Write(Utf8JsonWriter writer, MessageAccountBase value, JsonSerializerOptions options) => converter.Write(writer, value, options);
    }

    internal sealed class 낤냧 : JsonConverter<MessageMarketEventBase>
    {
        private readonly MarketEventJsonConverter converter = new();
        public override bool CanConvert(Type objectType) => converter.CanConvert(objectType);
        public override MessageMarketEventBase Read(ref Utf8JsonReader reader, Type type, JsonSerializerOptions options) => converter.Read(ref reader, type, options);
        public override void Write(Utf8JsonWriter writer, MessageMarketEventBase value, JsonSerializerOptions options) => converter.Write(writer, value, options);
    }
}
