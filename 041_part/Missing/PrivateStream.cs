// The spot private stream the part's trading client (HuobiTradingClient, left out on absent bases) subscribes to:
// absent here, written from its callers. The account WebSocket (HuobiGlobalConsts.SpotWebsocketUrl) takes a signed
// "auth" request (the part's signer over the sign-in method, host, path and the sorted parameters; the names and values
// the part's client takes from its hidden Literals table come from the same accessors here; the request is the part's
// HuobiAuthRequest), then subscriptions to the part's
// topics (HuobiSpotTopics: "orders#*" for the order events, fills and cancellations, "accounts.update#2" for the balances);
// {"action":"ping"} is answered "pong";
// pushes carry the topic in "ch" and the event in "data".
using System.Collections.Concurrent;
using HuobiGlobalVendor;
using HuobiGlobalVendor.SignGeneration;
using HuobiGlobalVendor.Trading;
using HuobiGlobalFullVendor.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;

namespace HuobiGlobalFullVendor
{
    internal sealed class HuobiPrivateStream : HuobiStreamBase
    {
        private readonly string accessKey;
        private readonly string secretKey;
        /// <summary>The answers awaited, by action and topic ("req auth", "sub orders#*").</summary>
        private readonly ConcurrentDictionary<string, TaskCompletionSource<JObject>> waiters = new();

        public HuobiPrivateStream(Uri uri, string accessKey, string secretKey) : base(uri)
        {
            this.accessKey = accessKey;
            this.secretKey = secretKey;
        }

        /// <summary>Connects, signs in and subscribes the topics; a refusal throws with the exchange's message.</summary>
        public void Connect(CancellationToken token, params string[] topics)
        {
            Open(token);

            // One time for the signed parameters and the request, as the part's client does.
            var signatureVersion = Literals.SignatureVersionValue();
            var signatureMethod = Literals.SignatureMethodValue();
            var timestamp = Core.Instance.TimeUtils.DateTimeUtcNow.ToString(Literals.TimestampFormat());
            var parameters = new HuobiGlobalParametersCollection()
                .AddParam(Literals.AccessKeyIdParam(), accessKey)
                .AddParam(Literals.SignatureMethodParam(), signatureMethod)
                .AddParam(Literals.SignatureVersionParam(), signatureVersion)
                .AddParam(Literals.TimestampParam(), timestamp);
            var auth = new HuobiAuthRequest
            {
                Params = new HuobiAuthRequest.AuthParams
                {
                    AuthType = Literals.AuthTypeValue(),
                    AccessKey = accessKey,
                    SignatureMethod = signatureMethod,
                    SignatureVersion = signatureVersion,
                    Timestamp = timestamp,
                    Signature = HuobiGlobalSigner.CreateSignature(secretKey, Literals.SignHttpMethod(), uri.Authority, uri.AbsolutePath, parameters.BuildParams())
                }
            };
            Request(auth.Action, auth.Channel, JsonConvert.SerializeObject(auth), token);
            foreach (var topic in topics)
                Request("sub", topic, new JObject { ["action"] = "sub", ["ch"] = topic }.ToString(Formatting.None), token);
        }

        private void Request(string action, string channel, string request, CancellationToken token)
        {
            var waiter = new TaskCompletionSource<JObject>(TaskCreationOptions.RunContinuationsAsynchronously);
            waiters[action + " " + channel] = waiter;
            Send(request);
            if (!waiter.Task.Wait(TimeSpan.FromSeconds(10), token))
                throw new HuobiApiException($"No answer to {action} {channel}");
            var answer = waiter.Task.Result;
            if ((int?)answer["code"] != 200)
                throw new HuobiApiException((string)answer["message"] ?? $"{action} {channel}: {(string)answer["code"]}");
        }

        protected override void OnMessage(string text)
        {
            var json = JObject.Parse(text);
            var action = (string)json["action"];
            var channel = (string)json["ch"];
            if (action == "ping")
                Send(new JObject { ["action"] = "pong", ["data"] = json["data"] }.ToString(Formatting.None));
            else if (action == "push" && channel != null)
                RaiseData(channel, json["data"]);
            else if (action != null && channel != null && waiters.TryRemove(action + " " + channel, out var waiter))
                waiter.TrySetResult(json);
        }
    }
}
