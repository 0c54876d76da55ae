/*
 * Handles the fundamentals stream. On connect it sets the protocol and selects a fixed list of
 * fundamentals fields, and on disconnect it clears those selections. Each incoming line arrives
 * split into fields and is sorted by its first field into a response object, which is raised
 * through InvokeEvent. Lines that match no case are dropped. A key system message replaces the
 * column mapping that later quote and depth command responses receive, so that mapping always
 * reflects the latest such message.
 */
using System.Collections.Generic;

namespace IQFeedVendor
{
    internal class FundamentalsMessageProcessor : MessageProcessorBase
    {
        /// <summary>
        /// Maps 1-based field positions to the names from the latest key system message. It stays
        /// empty until such a message arrives.
        /// </summary>
        private readonly Dictionary<int, string> _columnMapping;

        public FundamentalsMessageProcessor() : base(QueryMessageType.Sused)
        {
            _columnMapping = new Dictionary<int, string>();
        }

        public override bool Connect()
        {
            bool connectResult = base.Connect();

            if(connectResult)
            {
                // The commands go out in a fixed order: protocol first, then the field selection,
                // then the end-of-selection command. Nothing is sent when the base connection
                // fails.
                Send(IQConstants.Commands.SetProtocol);
                // The order of FieldNames is the order in which the fields are requested.
                var msg = new SelectFundamentalsRequest()
                {
                    FieldNames = new[]
                    {
                        IQConstants.FundamentalsMessageField.Symbol,
                        IQConstants.FundamentalsMessageField.ExchangeID,
                        IQConstants.FundamentalsMessageField.ListedMarket,
                        IQConstants.FundamentalsMessageField.Split5Date,
                        IQConstants.FundamentalsMessageField.Split5Ratio,
                        IQConstants.FundamentalsMessageField.Split4Date,
                        IQConstants.FundamentalsMessageField.Split4Ratio,
                        IQConstants.FundamentalsMessageField.Split3Date,
                        IQConstants.FundamentalsMessageField.Split3Ratio,
                        IQConstants.FundamentalsMessageField.Split2Date,
                        IQConstants.FundamentalsMessageField.Split2Ratio,
                        IQConstants.FundamentalsMessageField.Split1Date,
                        IQConstants.FundamentalsMessageField.Split1Ratio,
                        IQConstants.FundamentalsMessageField.FundamentalsCompanyName,
                        IQConstants.FundamentalsMessageField.TickSize,
                        IQConstants.FundamentalsMessageField.PercentHeldByInsiders,
                        IQConstants.FundamentalsMessageField.PercentHeldByInstitutions,
                        IQConstants.FundamentalsMessageField.MaxDaysToExpiration,
                        IQConstants.FundamentalsMessageField.NoWebSearchIndicator,
                        IQConstants.FundamentalsMessageField.ShortablIndicator,
                        IQConstants.FundamentalsMessageField.Last
                    }
                };
                Send(msg.RawData);
                Send(IQConstants.Commands.SelectFundamentalsMessageOrderDone);
            }

            return connectResult;
        }

        public override void Disconnect()
        {
            // The field selections are cleared before base.Disconnect is called.
            Send(IQConstants.Commands.RemoveAllFundamentalsMessageFieldSelections);
            base.Disconnect();
        }

        public override void Process(string[] arg)
        {
            if(arg.Length == 0)
            {
                return;
            }

            ResponceBase processorRequest = null;

            if(arg[0] == IQConstants.SystemMessages.SystemMessage)
            {
                // System messages with two or fewer fields are ignored.
                if(arg.Length > 2)
                {
                    if(arg[1] == IQConstants.SystemMessages.SysMsgKey)
                    {
                        GetColumnMapping(arg);
                    }
                    else if(arg[1] == IQConstants.SystemMessages.Stats)
                    {
                        processorRequest = new StatisticsConnectionsInfo(arg);
                    }
                    else if(arg[1] == IQConstants.SystemMessages.Command)
                    {
                        processorRequest = new CommandInfo(arg);
                    }
                }
            }
            else if(arg[0] != IQConstants.InputMessage.RepeatLast)
            {
                if(arg[0] == IQConstants.InputMessage.SymbolNotFound)
                {
                    processorRequest = new SymbolNotFoundInfo(arg);
                }
                else if(arg[0] == IQConstants.QuoteMessageType.QuoteProcessCommand || arg[0] == IQConstants.L2MessageType.DepthProcessCommand)
                {
                    // Receives the current column mapping, so what these responses get depends on
                    // which key system message was processed before them.
                    processorRequest = new ServerCommandUquoteInfo(arg, _columnMapping);
                }
                else if(arg.Length != 3 || !(arg[1] == IQConstants.SystemMessages.CurrentWatches))
                {
                    if (arg[0] == IQConstants.QuoteMessageType.Last)
                    {
                        // The history processor builds FundamentalsInfo with false for month
                        // history; this stream passes true.
                        processorRequest = new FundamentalsInfo(arg, true);
                    }
                    else if(arg[0] == IQConstants.L2MessageType.ID_HEADER)
                    {
                        processorRequest = new DepthActionInfo(arg);
                    }
                }
            }

            if(processorRequest == null)
            {
                return;
            }

            InvokeEvent(processorRequest);
        }

        private void GetColumnMapping(string[] arg)
        {
            // Guards the mapping so a short message cannot empty it.
            if(arg.Length <= 2)
            {
                return;
            }

            // The old mapping is cleared so that no names remain from a longer earlier message.
            _columnMapping.Clear();
            for(int index = 2; index < arg.Length; index++)
            {
                // Fields from index 2 onward get keys starting at 1. A five-field message maps
                // arg[2], arg[3] and arg[4] to keys 1, 2 and 3.
                _columnMapping[index - 1] = arg[index];
            }
        }
    }
}
