/*
 * Builds Refit clients for the REST API. Market data clients use only the base endpoint and the
 * configured Newtonsoft serializer. Trading clients go through an HttpClient built on
 * BinanceSignatureHandler with the API key and secret, so every request from that client passes
 * through the handler.
 */
using BinanceAPI.Business;
using Newtonsoft.Json;
using Refit;
using StreamConnectionManager.Abstractions;
using System;
using System.Net;
using System.Net.Http;

namespace BinanceAPI.Clients.Extensions
{
    internal static class BinanceClientExtensions
    {
        public static TApi CreateMarketDataApi<TApi>(this BinanceClient binanceClient, BinanceClientConfig config)
        {
            return RestService.For<TApi>(config.BaseRestEndpoint, new RefitSettings
            {
                ContentSerializer = new NewtonsoftJsonContentSerializer(config.SerializerSettings)
            });
        }

        public static TApi CreateTradingApi<TApi>(
            this BinanceClient binanceClient, 
            BinanceClientConfig config, 
            IDebugLogger logger)
        {
            // Unpacks the config into the explicit overload.
            return CreateTradingApi<TApi>(
                binanceClient,
                logger,
                config.ApiKey, 
                config.SecretKey, 
                config.BaseRestEndpoint, 
                config.SerializerSettings);
        }
        public static TApi CreateTradingApi<TApi>(
            this BinanceClient binanceClient,
            IDebugLogger logger,
            string apiKey,
            string secretKey,
            string baseRestEndpoint,
            JsonSerializerSettings jsonSettings)
        {
            // Setting AutomaticDecompression on the handler makes gzip and deflate responses reach
            // Refit already decompressed; the explicit Accept-Encoding header asks the server to
            // send them that way.
            var handler = new BinanceSignatureHandler(logger, apiKey, secretKey){ AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate };

            var client = new HttpClient(handler)
            {
                BaseAddress = new Uri(baseRestEndpoint),
                DefaultRequestHeaders =
                {
                    { "Accept-Encoding", "gzip, deflate" }
                }
            };

            // BaseAddress on the client gives Refit its base URL, so relative routes resolve
            // against baseRestEndpoint.
            return RestService.For<TApi>(client, new RefitSettings
            {
                ContentSerializer = new NewtonsoftJsonContentSerializer(jsonSettings)
            });
        }
    }
}
