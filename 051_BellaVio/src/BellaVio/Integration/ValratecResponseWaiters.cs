/*
 * Collects the JSON replies for one request id and decides, by waiter kind, when the reply set is
 * complete. AddResponse appends each reply to Response and then sets isFinish from IsLastResponse.
 * The base kind finishes on a reply whose TO_BE_CONTINUED flag is not true, and the any-response
 * kind finishes on the first reply. The request-id kind finishes when a reply's REQUEST_ID equals
 * the waiter's id. The depth-indicators kind finishes once the replies collected so far together
 * name all six bid and ask labels.
 */
using System.Linq;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer.Integration;

namespace BellaVio.Integration;

internal class ValratecAnyResponseWaiter : ValratecResponseWaiter {
    public ValratecAnyResponseWaiter(long requestId) : base(requestId) { }

    /// <summary>
    /// AddResponse adds the reply before calling this check, so Response already holds at least one
    /// item and the first reply ends the wait.
    /// </summary>
    protected override bool IsLastResponse(JContainer response) { return Response.Count > 0; }
}

internal class ValratecDepthIndicatorsWaiter : ValratecResponseWaiter {
    private const string IndicatorsKey = "INDICATORS";
    private const string IndicatorLabelKey = "IND_LABEL";

    public ValratecDepthIndicatorsWaiter(long requestId) : base(requestId) { }

    /// <summary>
    /// Labels are gathered across every reply collected so far, not just the latest one, so the six
    /// labels may arrive spread over several messages.
    /// </summary>
    protected override bool IsLastResponse(JContainer response) {
        var labels = new System.Collections.Generic.HashSet<string>();
        if (Response.Count > 0) {
            foreach (var item in Response) {
                if (item.SelectToken("INDICATORS") is JArray indicators) {
                    foreach (var indicator in indicators) {
                        var label = indicator.SelectToken("IND_LABEL")?.ToString();
                        if (label != null) {
                            labels.Add(label);
                        }
                    }
                }
            }
        }

        return labels.Contains("BID") && labels.Contains("ASK") &&
               labels.Contains("BID_SIZE") && labels.Contains("ASK_SIZE") &&
               labels.Contains("BID_ORDERS") && labels.Contains("ASK_ORDERS");
    }
}

internal class ValratecResponseWaiter : ResponseWaiter<System.Collections.Generic.IList<JContainer>> {
    protected const string ToBeContinuedKey = "TO_BE_CONTINUED";

    public ValratecResponseWaiter(long requestId) : base(requestId) {
        Response = new System.Collections.Generic.List<JContainer>();
    }

    internal void AddResponse(JContainer response) {
        Response.Add(response);
        // isFinish is overwritten on each reply, so it reflects only the verdict for the most
        // recent reply.
        isFinish = IsLastResponse(response);
    }

    protected virtual bool IsLastResponse(JContainer response) {
        // A missing flag counts as false, so a reply without TO_BE_CONTINUED ends the wait.
        return !(response.SelectToken("TO_BE_CONTINUED")?.Value<bool>() ?? false);
    }
}

internal class ValratecRequestIdResponseWaiter : ValratecResponseWaiter {
    private const string RequestIdKey = "REQUEST_ID";

    public ValratecRequestIdResponseWaiter(long requestId) : base(requestId) { }

    protected override bool IsLastResponse(JContainer response) { return RequestId == response.SelectToken("REQUEST_ID").Value<long>(); }
}
