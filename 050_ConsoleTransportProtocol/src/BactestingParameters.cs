/*
 * Bundles what a backtest start request needs: player speed, the run's time range, a quote
 * generation start time, per-symbol parameters, folder and cache paths, and a snapshot. It travels
 * inside BacktestingRequestStartBacktesting as a protobuf-net sub-message, with each member under
 * a fixed tag from 1 to 9.
 */
using ProtoBuf;
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer.Serialization;

namespace ConsoleTransportProtocol
{ 
    [ProtoContract]
    public class BactestingParameters
    {
        [ProtoMember(1)]
        public BacktestingRequestSetBackTestingSpeed Speed
        { get; set; }

        [ProtoMember(2)]
        public DateTime FromTime
        { get; set; }

        [ProtoMember(3)]
        public DateTime ToTime
        { get; set; }

        [ProtoMember(4)]
        public DateTime QuoteGenerationStartDateTime
        { get; set; }

        [ProtoMember(5)]
        public List<SymbolAdditionalParametersParameters> SymbolsParameters  
        { get; set; } 

        [ProtoMember(6)]
        public string HistoricalSymbolsFolderPath
        { get; set; } 

        [ProtoMember(7)]
        public SnapshotData Snapshot
        { get; set; } 
 
        [ProtoMember(8)]
        public string UserImportantDataFolderPath
        { get; set; } 

        [ProtoMember(9)]
        public string QuotesCachePath
        { get; set; } 
 
    }
}
