using System;
using CoinbaseProVendor.Base;
using CoinbaseProVendor.Models;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer.Utils;

namespace CoinbaseProVendor.Net
{
    /// <summary>
    /// Parses the feed's raw text off the socket thread: reads the "type" tag first and raises OnReceived with the
    /// typed message for a Level2 snapshot, a Level2 change or a ticker. Other types and unparsable text are dropped.
    /// </summary>
    internal class CoinbaseWebsocketMessageProcessor : BufferedProcessor<string>
    {
        public event Action<JsonResponse> OnReceived;

        protected override void Process(string message)
        {
            message.TryDeserializeObject(out JsonResponse response);

            try
            {
                switch (response?.Type)
                {
                    case CoinbaseMessageType.Level2Snapshot:
                    case CoinbaseMessageType.Level2SnapshotNew:
                        OnReceived?.Invoke(JsonConvert.DeserializeObject<CoinbaseLevel2Snaphot>(message));
                        break;
                    case CoinbaseMessageType.Level2ChangeMessage:
                        OnReceived?.Invoke(JsonConvert.DeserializeObject<CoinbaseLevel2ChangeMessage>(message));
                        break;
                    case CoinbaseMessageType.Ticker:
                        OnReceived?.Invoke(JsonConvert.DeserializeObject<CoinbaseDayBarMessage>(message));
                        break;
                }
            }
            catch (Exception ex)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log("Feed message dropped - " + ex.Message, TradingPlatform.BusinessLayer.LoggingLevel.Error);
            }
        }
    }
}
