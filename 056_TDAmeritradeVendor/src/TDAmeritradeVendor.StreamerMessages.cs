/*
 * Handles each text frame from the streaming WebSocket by deserializing it as JSON and processing
 * its sections in a fixed order: notify, response, data, then snapshot. A notify heartbeat updates
 * _serverTimeShift. A quote response is stored in _callResponce, and a failed subscription is
 * logged. Data items with the subscription command are sent to a parser chosen by service, one
 * content entry at a time. GET snapshots for the futures chart history service go to the chart
 * history parser.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Net.Http;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TDAmeritradeVendor.DataStreaming;
using TDAmeritradeVendor.DataStreaming.StreamingMessages;
using TDAmeritradeVendor.RestApi;
using TDAmeritradeVendor.SocketApi;
using TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WebSocket4Net;

namespace TDAmeritradeVendor
{
    public sealed partial class TDAmeritradeVendor : Vendor
    {
        /// <summary>
        /// Event handler for WebSocket4Net MessageReceived events. Processes incoming messages from TD Ameritrade's WebSocket connection.
        /// </summary>
        /// <param name="sender">Sender Object</param>
        /// <param name="e">Message arguements in JSON format</param>
        private void WebSocket4Net_MessageReceived(object? sender, MessageReceivedEventArgs e)
        {
            // The whole handler sits in one try block, so an exception in any section is logged
            // and every later section of the same frame is skipped.
            try
            {
                // A null result makes the access on the next line throw, and the catch below logs
                // it.
                SocketMessage? message = JsonConvert.DeserializeObject<SocketMessage>(e.Message);

                if (message!.notify != null)
                {
                    // Only the last notify entry is read, so an empty notify array throws here.
                    // Its heartbeat is a string of Unix milliseconds, and long.Parse throws on
                    // non-numeric text.
                    DateTimeOffset unixDataTime = DateTimeOffset.FromUnixTimeMilliseconds(long.Parse(message.notify.Last().heartbeat));
                    DateTime serverTime = unixDataTime.UtcDateTime;
                    // The shift is local UTC minus server UTC. For example, a local 12:00:05 and a
                    // server 12:00:02 give +3 seconds, so a positive value means the local clock
                    // is ahead.
                    _serverTimeShift = Core.Instance.TimeUtils.DateTimeUtcNow - serverTime;
                }

                if (message.response != null)
                {
                    foreach (SocketResponce response in message.response)
                    {
                        switch (response.command)
                        {
                            case QUOTE_COMMAND:
                                // Each quote response overwrites the stored content, so the last
                                // one in a frame wins.
                                _callResponce = response.content;
                                break;

                            case SUBS_COMMAND:
                                // Code 0 is success. Any other code is only logged, with no retry
                                // or unsubscribe.
                                if (response.content.code != 0)
                                {
                                    Core.Instance.Loggers.Log($"{response.command} call on {response.service} service failed with code {response.content.code} and message {response.content.msg}");
                                }
                                break;
                        }
                    }
                }

                if (message.data != null)
                {
                    foreach (DataBase data in message.data)
                    {
                        // Data entries with any command other than the subscription command are
                        // skipped.
                        if (data.command != SUBS_COMMAND)
                        {
                            continue;
                        }

                        // Services not listed below fall through the switch and are ignored
                        // without logging.
                        switch (data.service)
                        {
                            case QUOTE_SERVICE:
                                for (int i = 0; i < data.content.Count; i++)
                                {
                                    ParseQuoteData(data.content[i]);
                                }
                                break;

                            case LEVELONE_FOREX_SERVICE:
                                for (int i = 0; i < data.content.Count; i++)
                                {
                                    ParseForexQuoteData(data.content[i]);
                                }
                                break;

                            case LEVELONE_FUTURES_SERVICE:
                            // Both level-one futures services share one parser, and the service
                            // name is passed so it can tell them apart.
                            case LEVELONE_FUTURES_OPTIONS_SERVICE:
                                for (int i = 0; i < data.content.Count; i++)
                                {
                                    ParseFuturesQuoteData(data.content[i], data.service!);
                                }
                                break;

                            case OPTION_SERVICE:
                                for (int i = 0; i < data.content.Count; i++)
                                {
                                    ParseOptionQuoteData(data.content[i]);
                                }
                                break;

                            // All four time-and-sale services share one parser, which gets the
                            // service name to tell the instrument kind.
                            case TIMESALE_EQUITY_SERVICE:
                            case TIMESALE_FOREX_SERVICE:
                            case TIMESALE_FUTURES_SERVICE:
                            case TIMESALE_OPTION_SERVICE:
                                for (int i = 0; i < data.content.Count; i++)
                                {
                                    ParseTimeSaleData(data.content[i], data.service!);
                                }
                                break;

                            // The six order book services share one parser, which is given the
                            // service name.
                            case LISTED_BOOK_SERVICE:
                            case NASDAQ_BOOK_SERVICE:
                            case OPTIONS_BOOK_SERVICE:
                            case FUTURES_BOOK_SERVICE:
                            case FOREX_BOOK_SERVICE:
                            case FUTURES_OPTIONS_BOOK_SERVICE:
                                for (int i = 0; i < data.content.Count; i++)
                                {
                                    ParseBookData(data.content[i], data.service!);
                                }
                                break;

                            case ACCT_ACTIVITY_SERVICE:
                                // Account activity entries go to the contra parser one at a time,
                                // in arrival order.
                                for(int i = 0; i < data.content.Count; i++)
                                {
                                    ParseContraInfo(data.content[i]);
                                }
                                break;
                        }
                    }
                }

                if (message.snapshot != null)
                {
                    foreach (DataBase data in message.snapshot)
                    {
                        // Snapshot entries are only processed for the GET command, and only for
                        // the futures chart history service.
                        if(data.command != GET_COMMAND)
                        {
                            continue;
                        }

                        if(data.service == CHART_HISTORY_FUTURES_SERVICE)
                        {
                            for (int i = 0; i < data.content.Count; i++)
                            {
                                ParseChartHistorySnapshot(data.content[i]);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and the handler returns, so the WebSocket keeps
                // receiving later frames.
                Core.Instance.Loggers.Log(ex);
            }
        }
    }
}
