/*
 * Request of type ExecuteCustom whose only data is a HistoryRequestParameters object, held in
 * GetHistoryParameters.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace EmulatorBasedHelper.CustomMessages
{
    public class StartSendQuotesFromHistory : RequestParameters
    {
        public HistoryRequestParameters GetHistoryParameters { get; set; }

        public override RequestType Type => RequestType.ExecuteCustom;
    }
}
