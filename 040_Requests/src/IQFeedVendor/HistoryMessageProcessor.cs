/*
 * Routes history replies to response objects by the request that asked for them. Send records each
 * outgoing RequestResponce under its request id. Process looks up the first field of every
 * incoming line in that map and drops lines with no recorded request. Remove and stop lines end
 * the request and drop it from the map, and all other lines are parsed according to the
 * ResponceType of the stored request. The map is the only state shared between the two methods, so
 * a reply is handled only after its request has been sent through this class.
 */
using System;
using System.Collections.Concurrent;

namespace IQFeedVendor
{
    internal class HistoryMessageProcessor : MessageProcessorBase
    {
        /// <summary>
        /// Keyed by RequestId.ToString(), which Process compares with the first field of each line.
        /// ConcurrentDictionary lets Send and Process use the map from different threads without a
        /// lock.
        /// </summary>
        private readonly ConcurrentDictionary<string, RequestResponce> _dictEE;

        public HistoryMessageProcessor(QueryMessageType messageType) : base(messageType)
        {
            _dictEE = new ConcurrentDictionary<string, RequestResponce>();
        }

        public override void Process(string[] arg)
        {
            if(arg.Length == 0)
            {
                return;
            }
            // A line goes on only when its first field is a key recorded by Send. Every branch
            // below therefore sees arg[0] equal to a registered request id.
            if(!_dictEE.TryGetValue(arg[0], out RequestResponce request))
            {
                return;
            }
            if(request == null)
            {
                return;
            }

            ResponceBase processorRequest = null;

            if(arg[0] == IQConstants.SystemMessages.SystemMessage)
            {
                processorRequest = new SystemMessageResponce();
            }
            else if(arg.Length == 3 && arg[1] == IQConstants.SystemMessages.CurrentWatches || arg[0] == IQConstants.OptionMessageType.Remove)
            {
                // With the entry removed, later lines for this id find no request and are dropped.
                _dictEE.TryRemove(arg[0], out RequestResponce _);
                processorRequest = new RemoveInfo(arg);
            }
            else if(arg.Length > 1 && (arg[1] == IQConstants.QuoteMessageType.Stop || arg[0] == IQConstants.QuoteMessageType.Stop))
            {
                _dictEE.TryRemove(arg[0], out _);
                processorRequest = new StopInfo(arg);
            }
            else
            {
                // The response class is chosen by what was requested, not by the content of the
                // line. A type with no case leaves the line unhandled.
                switch(request.ResponceType)
                {
                    case RequestResponceType.EquityOptionsRTSummaryReq:
                        {
                            processorRequest = new UnderlyingLookupInfo(arg);
                            break;
                        }
                    case RequestResponceType.HistoricalTimeframeReq:
                        {
                            processorRequest = new RTWeekHistoryInfo(arg);
                            break;
                        }
                    case RequestResponceType.Sused:
                        {
                            processorRequest = new RTHistoryInfo(arg);
                            break;
                        }
                    case RequestResponceType.HDT:
                        {
                            processorRequest = new HDTHistoryInfo(arg);
                            break;
                        }
                    case RequestResponceType.Timestamp:
                        {
                            processorRequest = new TimestampHistoryResponce(arg);
                            break;
                        }
                    case RequestResponceType.HourDataRequest:
                        {
                            processorRequest = new HourDataHistoryInfo(arg);
                            break;
                        }
                    case RequestResponceType.AbormalHistory:
                        {
                            processorRequest = new IntervalHistoryInfo(arg);
                            break;
                        }
                    case RequestResponceType.DailyHistory:
                        {
                            processorRequest = new DailyHistoryInfo(arg);
                            break;
                        }
                    case RequestResponceType.TickHistory:
                        {
                            processorRequest = new TickHistoryInfo(arg);
                            break;
                        }
                    case RequestResponceType.MonthHistory:
                        {
                            // MonthHistory replies reuse FundamentalsInfo with false, where the
                            // fundamentals stream passes true.
                            processorRequest = new FundamentalsInfo(arg, false);
                            break;
                        }
                    case RequestResponceType.MarketCenters:
                        {
                            processorRequest = new MarketCenterInfo(arg);
                            break;
                        }
                    default:
                        {
                            break;
                        }
                }
            }

            if(processorRequest == null)
            {
                return;
            }

            InvokeEvent(processorRequest);
        }

        internal override void Send(RequestProcessingEventArgs e)
        {
            // Only a RequestResponce can be matched to replies, so any other argument throws
            // before anything is sent.
            if(!(e is RequestResponce requestResponce))
            {
                throw new Exception(IQConstants.Messages.ErrorNeedRequestResponce);
            }
            // Registered before base.Send, so a reply that arrives at once can already be matched.
            // The indexer overwrites an earlier request with the same id.
            _dictEE[requestResponce.RequestId.ToString()] = requestResponce;
            base.Send(e);
        }
    }
}
