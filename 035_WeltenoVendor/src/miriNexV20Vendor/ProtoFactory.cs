/*
 * Builds outgoing miriNex Open API envelopes and tracks replies to them. Each request builder
 * fills one typed protobuf request and hands it, with its own payload type number, to
 * CreateMessage, which serializes the request with protobuf-net into the envelope's Payload bytes
 * and copies the optional client message id. Deserialize reverses the serialization for incoming
 * payloads. ResponseWaiter holds a reply that another thread assigns to Response; a caller first
 * calls Wait, which polls until the reply arrives, a cancellation fires or 15 seconds pass, and
 * then calls a CheckResponse overload to turn a missing reply into a TimeoutException or an error
 * payload into a decoded error object.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using miriNex.ProtoFiles;
using ProtoBuf;

namespace miriNexV20Vendor
{
    static class ProtoFactory
    {
        /// <summary>
        /// The payload type number is stored as given and is not checked against the payload
        /// object; a null payload leaves Payload unset and a null id leaves clientMsgId unset.
        /// </summary>
        internal static ProtoMessage CreateMessage(uint payloadType, object payload = null, string clientMsgId = null)
        {
            var result = new ProtoMessage
            {
                payloadType = payloadType
            };

            if (payload != null)
            {
                byte[] buffer;
                // The stream is disposed before Payload is assigned; ToArray copies the written
                // bytes out, so the buffer outlives the stream.
                using (var stream = new MemoryStream())
                {
                    Serializer.Serialize(stream, payload);
                    buffer = stream.ToArray();
                }
                result.Payload = buffer;
            }

            if (clientMsgId != null)
            {
                result.clientMsgId = clientMsgId;
            }

            return result;
        }

        /// <summary>
        /// Application-level authorization carrying the client credentials, built before any
        /// account-level request.
        /// </summary>
        internal static ProtoMessage CreateAppAuthorizationRequest(string clientId, string clientSecret, string clientMsgId = null)
        {
            var request = new ProtoOAApplicationAuthReq
            {
                clientId = clientId,
                clientSecret = clientSecret
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }
        /// <summary>
        /// Uses ProtoPayloadType.HeartbeatEvent directly instead of reading payloadType from the
        /// message, with a new empty heartbeat event as payload.
        /// </summary>
        internal static ProtoMessage CreateHeartBeatRequest(string clientMsgId = null) => CreateMessage((uint)ProtoPayloadType.HeartbeatEvent, new ProtoHeartbeatEvent(), clientMsgId);

        /// <summary>
        /// Asks for the accounts reachable with an access token; unlike the account builders below
        /// it takes no account id.
        /// </summary>
        internal static ProtoMessage CreateAccountIDsRequest(string accessToken, string clientMsgId = null)
        {
            var request = new ProtoOAGetAccountListByAccessTokenReq()
            {
                accessToken = accessToken
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// Authorizes one trading account with the same access token used for the account list.
        /// </summary>
        internal static ProtoMessage CreateAccountAuthorizationRequest(string accessToken, long miriNexAccountId, string clientMsgId = null)
        {
            var request = new ProtoOAAccountAuthReq
            {
                accessToken = accessToken,
                ctidTraderAccountId = miriNexAccountId
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// Logs the account out; here the client message id has no default and must be passed.
        /// </summary>
        internal static ProtoMessage CreateAccountUnauthorizationRequest(long ctidTraderAccountId, string clientMsgId)
        {
            var request = new ProtoOAAccountLogoutReq
            {
                ctidTraderAccountId = ctidTraderAccountId
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        internal static ProtoMessage CreateTraderAccountInfoRequest(long ctidTraderAccountId, string clientMsgId = null)
        {
            var request = new ProtoOATraderReq
            {
                ctidTraderAccountId = ctidTraderAccountId
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        internal static ProtoMessage CreateLightSymbolsListRequest(long ctidTraderAccountId, string clientMsgId = null)
        {
            var request = new ProtoOASymbolsListReq
            {
                ctidTraderAccountId = ctidTraderAccountId
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// The id sequence is copied into an array once with ToArray; a null sequence throws
        /// ArgumentNullException before any message is built.
        /// </summary>
        internal static ProtoMessage CreateFullSymbolsRequest(long ctidTraderAccountId, IEnumerable<long> symbolIDs, string clientMsgId = null)
        {
            var request = new ProtoOASymbolByIdReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                symbolIds = symbolIDs.ToArray()
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        internal static ProtoMessage CreateAssetClassesRequest(long ctidTraderAccountId, string clientMsgId)
        {
            var request = new ProtoOAAssetClassListReq
            {
                ctidTraderAccountId = ctidTraderAccountId
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        internal static ProtoMessage CreateAssetsRequest(long ctidTraderAccountId, string clientMsgId)
        {
            var request = new ProtoOAAssetListReq
            {
                ctidTraderAccountId = ctidTraderAccountId
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// This and the other spot and depth subscribe and unsubscribe builders send a one-element
        /// id array, so each symbol needs its own message.
        /// </summary>
        internal static ProtoMessage CreateSubscribeSpotsRequest(long ctidTraderAccountId, long symbolId, string clientMsgId)
        {
            var request = new ProtoOASubscribeSpotsReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                symbolIds = new[] { symbolId },
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        internal static ProtoMessage CreateSubscribeLevel2Request(long ctidTraderAccountId, long symbolId, string clientMsgId)
        {
            var request = new ProtoOASubscribeDepthQuotesReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                symbolIds = new[] { symbolId },
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        internal static ProtoMessage CreateUnsubscribeSpotsRequest(long ctidTraderAccountId, long symbolId, string clientMsgId)
        {
            var request = new ProtoOAUnsubscribeSpotsReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                symbolIds = new[] { symbolId },
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// Subscribes to live trend bars of one symbol; the period argument is copied into the
        /// request unchanged.
        /// </summary>
        internal static ProtoMessage CreateSubscribeLiveDayBarRequest(long ctidTraderAccountId, long symbolId, ProtoOATrendbarPeriod d1, string clientMsgId)
        {
            var request = new ProtoOASubscribeLiveTrendbarReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                symbolId = symbolId,
                Period = d1
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// Mirror of the live trend bar subscription, carrying the same three fields.
        /// </summary>
        internal static ProtoMessage CreateUnsubscribeLiveDayBarRequest(long ctidTraderAccountId, long symbolId, ProtoOATrendbarPeriod d1, string clientMsgId)
        {
            var request = new ProtoOAUnsubscribeLiveTrendbarReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                symbolId = symbolId,
                Period = d1
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        internal static ProtoMessage CreateUnsubscribeLevel2Request(long ctidTraderAccountId, long symbolId, string clientMsgId)
        {
            var request = new ProtoOAUnsubscribeDepthQuotesReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                symbolIds = new[] { symbolId },
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// The from and to timestamps are copied without conversion, so callers must supply them in
        /// the unit the API expects.
        /// </summary>
        internal static ProtoMessage CreateLoadBarHistoryRequest(long ctidTraderAccountId, long symbolId, ProtoOATrendbarPeriod protoOATrendbarPeriod, long fromTimeStamp, long toTimeStamp, string clientMsgId)
        {
            var request = new ProtoOAGetTrendbarsReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                symbolId = symbolId,
                Period = protoOATrendbarPeriod,
                fromTimestamp = fromTimeStamp,
                toTimestamp = toTimeStamp
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// Tick history uses the same pass-through time range as bar history, plus the quote type
        /// as given.
        /// </summary>
        internal static ProtoMessage CreateLoadTickHistoryRequest(long ctidTraderAccountId, long symbolId, ProtoOAQuoteType type, long fromTimeStamp, long toTimeStamp, string clientMsgId)
        {
            var request = new ProtoOAGetTickDataReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                symbolId = symbolId,
                Type = type,
                fromTimestamp = fromTimeStamp,
                toTimestamp = toTimeStamp
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        internal static ProtoMessage CreateReconcileRequest(long ctidTraderAccountId, string clientMsgId)
        {
            var request = new ProtoOAReconcileReq
            {
                ctidTraderAccountId = ctidTraderAccountId
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// No scaling is applied to volume here; the value is sent exactly as passed.
        /// </summary>
        internal static ProtoMessage CreateClosePositionRequest(long ctidTraderAccountId, long positionId, long volume, string clientMsgId)
        {
            var request = new ProtoOAClosePositionReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                positionId = positionId,
                Volume = volume
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// NaN means leave that level unset: with stopLoss NaN and takeProfit 1.25 only takeProfit
        /// is assigned. Zero is not NaN, so a zero level is assigned.
        /// </summary>
        internal static ProtoMessage CreateAmendPositionSLTPRequest(long ctidTraderAccountId, long positionId, double stopLoss, double takeProfit, string clientMsgId)
        {
            var request = new ProtoOAAmendPositionSLTPReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                positionId = positionId,
            };
            if(!double.IsNaN(stopLoss))
            {
                request.stopLoss = stopLoss;
            }

            if(!double.IsNaN(takeProfit))
            {
                request.takeProfit = takeProfit;
            }
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        internal static ProtoMessage CreateCancelOrderRequest(long ctidTraderAccountId, long orderId, string clientMsgId)
        {
            var request = new ProtoOACancelOrderReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                orderId = orderId
            };

            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// Symbol categories are requested through whatever account id is passed in.
        /// </summary>
        internal static ProtoMessage GetSymbolCategoriesRequest(long defaultAccountId, string clientMsgId)
        {
            var request = new ProtoOASymbolCategoryListReq
            {
                ctidTraderAccountId = defaultAccountId
            };

            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// Argument order matters: the quoting asset fills firstAssetId and the deposit asset fills
        /// lastAssetId.
        /// </summary>
        internal static ProtoMessage CreateSymbolsForConversionRequest(long defaultAccountId, long quottingAssetID, long depositAssetId, string clientMsgId)
        {
            var request = new ProtoOASymbolsForConversionReq
            {
                ctidTraderAccountId = defaultAccountId,
                firstAssetId = quottingAssetID,
                lastAssetId = depositAssetId
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// Deal history for one account within the given time range, with timestamps passed through
        /// unchanged.
        /// </summary>
        internal static ProtoMessage CreateGetDealsHistoryRequest(long ctidTraderAccountId, long fromTimeStamp, long toTimeStamp, string clientMsgId)
        {
            var request = new ProtoOADealListReq
            {
                ctidTraderAccountId = ctidTraderAccountId,
                fromTimestamp = fromTimeStamp,
                toTimestamp = toTimeStamp,
            };
            return CreateMessage((uint)request.payloadType, request, clientMsgId);
        }

        /// <summary>
        /// Reads a T from the whole byte array; a null array makes the MemoryStream constructor
        /// throw ArgumentNullException.
        /// </summary>
        internal static T Deserialize<T>(byte[] data)
        {
            using (var stream = new MemoryStream(data))
                return Serializer.Deserialize<T>(stream);
        }
    }

    /// <summary>
    /// Holds one awaited reply; whatever thread receives the reply assigns Response, and the
    /// waiting thread sees it on its next poll.
    /// </summary>
    sealed class ResponseWaiter
    {
        private ProtoMessage protoMessage;

        private readonly CancellationTokenSource cancellationTokenSource;

        public ProtoMessage Response
        {
            get => protoMessage;
            set { protoMessage = value; }
        }

        public ResponseWaiter()
        {
            cancellationTokenSource = new CancellationTokenSource();
        }

        /// <summary>
        /// Blocks the calling thread, checking every 200 ms until Response is set or the linked
        /// token fires; the link ends the wait when the external token, this waiter's own source or
        /// the 15-second timer is cancelled. A reply arriving just after a check is noticed up to
        /// 200 ms later, and a timeout returns silently, leaving Response null for CheckResponse to
        /// report.
        /// </summary>
        public void Wait(CancellationToken externalToken)
        {
            try
            {
                // A new timer is created on each call, so each Wait gets its own full 15 seconds.
                var timeout = new CancellationTokenSource(TimeSpan.FromSeconds(15));
                var tokens = new CancellationToken[] { externalToken, cancellationTokenSource.Token, timeout.Token };
                using CancellationTokenSource tokenSource = CancellationTokenSource.CreateLinkedTokenSource(tokens);
                var ctoken = tokenSource.Token;
                while (!ctoken.IsCancellationRequested && Response == null)
                {
                    Thread.Sleep(200);
                }
            }
            catch (OperationCanceledException) { }
        }

        /// <summary>
        /// Call after Wait: a null Response means no reply came in time or the wait was cancelled,
        /// and throws TimeoutException. An ErrorRes payload is decoded into protoErrorRes and
        /// returns false; any other payload type returns true without checking that it is the
        /// expected reply.
        /// </summary>
        public bool CheckResponse(out ProtoOAErrorRes protoErrorRes)
        {
            protoErrorRes = null;

            if (Response == null)
            {
                throw new TimeoutException();
            }

            if (Response.payloadType == (int)ProtoOAPayloadType.ErrorRes)
            {
                protoErrorRes = ProtoFactory.Deserialize<ProtoOAErrorRes>(Response.Payload);
                return false;
            }
            else
                return true;
        }

        /// <summary>
        /// Same contract as the other overload but detects order error events; the caller picks the
        /// overload by the type of its out variable, and a general ErrorRes reply passes this check
        /// as true.
        /// </summary>
        public bool CheckResponse(out ProtoOAOrderErrorEvent protoErrorRes)
        {
            protoErrorRes = null;

            if (Response == null)
            {
                throw new TimeoutException();
            }

            if (Response.payloadType == (int)ProtoOAPayloadType.OrderErrorEvent)
            {
                protoErrorRes = ProtoFactory.Deserialize<ProtoOAOrderErrorEvent>(Response.Payload);
                return false;
            }
            else
                return true;
        }
    }
}
