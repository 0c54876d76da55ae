/*
 * Turns order-book lines on the HDT connection into depth responses and raises each through
 * InvokeEvent. After connecting it only sets the protocol. On disconnect it sends the same
 * field-clearing command as the fundamentals processor before calling the base. RepeatLast,
 * SymbolNotFound and system messages are ignored, as is any first field it does not recognise.
 */
namespace IQFeedVendor
{
    internal class HistoryDataTableMessageProcessor : MessageProcessorBase
    {
        public HistoryDataTableMessageProcessor() : base(QueryMessageType.HDT)
        {
        }

        public override bool Connect()
        {
            bool connectResult = base.Connect();

            if(connectResult)
            {
                // Sent only after the base connection succeeds. The result of the base call is
                // returned unchanged.
                Send(IQConstants.Commands.SetProtocol);
            }

            return connectResult;
        }

        public override void Disconnect()
        {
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

            // These three kinds of lines are excluded before any type test, so they never reach a
            // depth response.
            if(arg[0] != IQConstants.InputMessage.RepeatLast && arg[0] != IQConstants.InputMessage.SymbolNotFound && arg[0] != IQConstants.SystemMessages.SystemMessage)
            {
                // Add, update and summary lines for an order all produce DepthOrderInfo, so that
                // class receives all three layouts.
                if(arg[0] == IQConstants.L2MessageType.OrderAdd)
                {
                    processorRequest = new DepthOrderInfo(arg);
                }
                else if(arg[0] == IQConstants.L2MessageType.OrderUpdate)
                {
                    processorRequest = new DepthOrderInfo(arg);
                }
                else if(arg[0] == IQConstants.L2MessageType.OrderDelete)
                {
                    processorRequest = new DepthOrderDeleteInfo(arg);
                }
                else if(arg[0] == IQConstants.L2MessageType.OrderSummary)
                {
                    processorRequest = new DepthOrderInfo(arg);
                }
                else if(arg[0] == IQConstants.L2MessageType.PriceLevelUpdate)
                {
                    // Update and summary lines for a price level share DepthPriceLevelInfo.
                    // Deletes of orders and of levels each have their own type.
                    processorRequest = new DepthPriceLevelInfo(arg);
                }
                else if(arg[0] == IQConstants.L2MessageType.PriceLevelSummary)
                {
                    processorRequest = new DepthPriceLevelInfo(arg);
                }
                else if(arg[0] == IQConstants.L2MessageType.PriceLevelDelete)
                {
                    processorRequest = new DepthPriceLevelDeleteInfo(arg);
                }
                else if(arg[0] == IQConstants.L2MessageType.ID_HEADER)
                {
                    processorRequest = new DepthHeaderInfo(arg);
                }
                else if(arg[0] == IQConstants.L2MessageType.SnapshotEnd)
                {
                    processorRequest = new DepthSnapshotEndInfo(arg);
                }
            }

            if(processorRequest == null)
            {
                return;
            }

            InvokeEvent(processorRequest);
        }
    }
}
