/*
 * Routes each raw websocket text message to subscribers of GetNewResponse as a typed response. The
 * text is first parsed into JsonResponse only to read its type, then parsed again into the
 * concrete class that type selects.
 */
namespace CoinbaseProVendor.Base
{
    using CoinbaseProVendor.API;
    using System;
    using Newtonsoft.Json;
    using TradingPlatform.BusinessLayer.Utils;

    internal class CoinbaseAPIProcessor : BufferedProcessor<string>
    {
        #region Events

        private event Action<JsonResponse> NewResponse;
        public event Action<JsonResponse> GetNewResponse
        {
            add { NewResponse += value; }
            remove { NewResponse -= value; }
        }
        #endregion



        protected override void Process(string message)
        {
            message.TryDeserializeObject(out JsonResponse response);

            try
            {
                // A failed first parse leaves response null, so the switch takes default and
                // nothing is raised; any type other than the three listed is dropped the same way.
                switch (response?.Type)
                {
                    case CoinbaseMessageType.l3snapshot:
                        NewResponse?.Invoke(JsonConvert.DeserializeObject<CoinbaseLevel2Snaphot>(message));
                        break;
                    case CoinbaseMessageType.l2update:
                        NewResponse?.Invoke(JsonConvert.DeserializeObject<CoinbaseLevel2Update>(message));
                        break;
                    case CoinbaseMessageType.match:
                        CoinbaseMatch result = JsonConvert.DeserializeObject<CoinbaseMatch>(message);
                        NewResponse?.Invoke(result);

                        break;
                    default:
                        break;
                }
            }
            catch (Exception)
            {
            }
        }
    }

}
