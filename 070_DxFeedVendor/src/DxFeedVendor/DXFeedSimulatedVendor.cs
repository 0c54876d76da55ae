/*
 * Simulated trading vendor that draws market data from a DxFeedSourceVendor. Connect connects that
 * source first and runs the simulator's own connection only after the source succeeds. Messages
 * from both the source vendor and the base simulator go through PushMessage into this class's
 * NewMessage event, which hides the base event. Strikes, option series, futures contracts and
 * volume analysis queries go to the source vendor; volume analysis falls back to the simulator
 * when the source returns nothing.
 */
using DxFeedVendor;
using DxFeedVendor.Internal;
using TradingEmulator.TradingSimulationWithExternalSorce;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace DxFeedVendor
{
    public class DXFeedSimulatedVendor : TradingSimulatorWithSourceVendor
    {
        #region Public events

        /// <summary>
        /// Hides the base event; the base event is subscribed in the constructor, so messages it
        /// raises are re-raised here.
        /// </summary>
        public new event Action<Message> NewMessage;

        #endregion


        #region Private fields

        internal const string VENDOR_NAME = "LorleBex Simulated";
        private readonly DxFeedSourceVendor _vendor;
        #endregion


        #region Protected overrides

        protected override string VendorName => a.z.냎냲();

        #endregion


        public DXFeedSimulatedVendor()
        {
            // The cast selects DxFeedCommonVendor's NewMessage event, whose sender and
            // VendorEventArgs handler is the first OnMessage overload.
            _vendor = new DxFeedSourceVendor();
            ((DxFeedCommonVendor)_vendor).NewMessage += OnMessage;

            // Messages raised by the base simulator reach the Message overload of OnMessage and
            // are re-raised on this class's event.
            base.NewMessage += OnMessage;
        }

        private void OnMessage(object sender, VendorEventArgs args)
        {
            PushMessage(args.Message);
        }
        private void OnMessage(Message message)
        {
            PushMessage(message);
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // The source must be connected before the simulator; on any state other than
            // Connected, its result is returned and base.Connect is never called.
            var result = _vendor.Connect(connectRequestParameters);
            if (result.State != TradingPlatform.BusinessLayer.ConnectionState.Connected)
                return result;

            // If the settings hold an object item under this name, the connected source vendor is
            // stored in it before the same parameters go to base.Connect.
            var vendorSettingsItem = connectRequestParameters.ConnectionSettings.GetItemByName(a.z.냎넂()) as TradingPlatform.BusinessLayer.SettingItemObject;
            if(vendorSettingsItem!=null)
                vendorSettingsItem.Value = _vendor;

            return base.Connect(connectRequestParameters);
        }
        
        public override PingResult Ping()
        {
            // The constructor always sets _vendor, so the base Ping is reached only when the
            // source's Ping returns null.
            return _vendor?.Ping() ?? base.Ping();
        }

        protected void PushMessage(Message message)
        {
            try
            {
                // A handler that throws stops the later handlers for that message; the exception
                // is logged at Error level and not rethrown to the vendor.
                NewMessage?.Invoke(message);
            }
            catch (Exception ex)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log($"{a.z.냎냏()}{ex.Message}", TradingPlatform.BusinessLayer.LoggingLevel.Error);
            }
        }

        #region Overrides of VendorSimulator
        public override bool AllowNonFixedList => true;

        public override IList<TradingPlatform.BusinessLayer.Integration.MessageSymbolInfo> GetStrikes(TradingPlatform.BusinessLayer.GetStrikesRequestParameters requestParameters)
        {
            return _vendor.GetStrikes(requestParameters);
        }

        public override IList<TradingPlatform.BusinessLayer.Integration.MessageOptionSerie> GetOptionSeries(TradingPlatform.BusinessLayer.GetOptionSeriesRequestParameters requestParameters)
        {
            return _vendor.GetOptionSeries(requestParameters);
        }

        public override IList<TradingPlatform.BusinessLayer.Integration.MessageSymbolInfo> GetFutureContracts(TradingPlatform.BusinessLayer.GetFutureContractsRequestParameters requestParameters)
        {
            return _vendor.GetFutureContracts(requestParameters);
        }

        #endregion

        #region Overrides of VendorSimulator

        public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
        {
            // A null result from the source falls back to the simulator's own volume analysis.
            return _vendor.LoadVolumeAnalysis(requestParameters) ?? base.LoadVolumeAnalysis(requestParameters);
        }
        public override VolumeAnalysisMetadata GetVolumeAnalysisMetadata()
        {
            // Metadata comes only from the source vendor, with no fallback to the base.
            return _vendor?.GetVolumeAnalysisMetadata();
        }

        #endregion
    }
}
