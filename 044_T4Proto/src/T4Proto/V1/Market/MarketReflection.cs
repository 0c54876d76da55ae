#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Market {

  /// <summary>Holder for reflection information generated from t4/v1/market/market.proto</summary>
  public static class MarketReflection {
    #region Descriptor

    /// <summary>File descriptor for t4/v1/market/market.proto</summary>
    public static pbr::FileDescriptor Descriptor {
      // Reading this property is what first triggers the static constructor, so callers always get
      // the built descriptor rather than null; every later read returns the same instance.
      get { return descriptor; }
    }
    /// <summary>
    /// Written once, by the static constructor, and never again; there is no setter, so every
    /// consumer shares this single descriptor object for the process.
    /// </summary>
    private static pbr::FileDescriptor descriptor;

    /// <summary>
    /// The runtime runs this at most once per application domain, before the first access to any
    /// static member, and makes other threads wait until it finishes. If anything in it throws, the
    /// error surfaces as a TypeInitializationException on that access, and every later access to
    /// the class fails the same way.
    /// </summary>
    static MarketReflection() {
      // The chunks are joined into one string before decoding because only the whole text is valid
      // base64; a break between two pieces falls at an arbitrary character, not at a message
      // boundary. An invalid character or a bad length makes FromBase64String throw
      // FormatException, which ends initialization as described above.
      byte[] descriptorData = global::System.Convert.FromBase64String(
          string.Concat(
            "Chx0NC92MS9tYXJrZXQvbWFya2V0LnByb3RvEghUNC5WMS50NBofdDQvdjEv",
            "Y29tbW9uL3RpbWVzdGFtcC5wcm90bxoXdDQvdjEvY29tbW9uL2VudW1zLnBy",
            "b3RvGhd0NC92MS9jb21tb24vcHJpY2UucHJvdG8igwEKFE1hcmtldERlcHRo",
            "U3Vic2NyaWJlEhkKDWNvbm5lY3Rpb25faWQYASADKAlIABIbCg1wcm9maWxl",
            "X3VzZW1hcBgCIAMoCUgAEg8KBXN5bmNpGAYgASgISAASEAoGcHJwU2V0GAcg",
            "ASgISAASDwoHaW5zdF9pZBgDIAEoBSJoChlNYXJrZXREZXB0aFN1YnNjcmli",
            "ZVJlamVjdBIXCg91bnN1Yl9kZXB0aF9pZHMYASADKAUSIAoUcmVmdXNhbF9y",
            "ZWFzb25fdGV4dBgCIAEoCUgAiAEBQhcKFV9yZWZ1c2FsX3JlYXNvbl90ZXh0",
            "IoEBChJNYXJrZXRCeU9yZGVyU3Vic2NyaWJlEhkKDWNvbm5lY3Rpb25faWQY",
            "ASADKAlIABIbCg1wcm9maWxlX3VzZW1hcBgCIAMoCUgAEg8KBXN5bmNpGAYg",
            "ASgISAASEAoGcHJwU2V0GAcgASgISAASDwoHaW5zdF9pZBgDIAEoBSKFAQoX",
            "TWFya2V0QnlPcmRlclN1YnNjcmliZVJlamVjdBIgChh1bnN1Yl9tYXJrZXRf",
            "b3JkZXJfaWRzGAIgAygFEigKFXVuc3ViX3JlZnVzYWxfcmVhc29uGAcgASgL",
            "MgkudWludDMyX3QSIAoUcmVmdXNhbF9yZWFzb25fdGV4dBgDIAEoCUgAiAEB",
            "QhcKFV9yZWZ1c2FsX3JlYXNvbl90ZXh0IsMEChJNYXJrZXREZXRhaWxzEjsK",
            "CW1hcmtldF9pZBgBIAEoCzIoLlQ0LlYxLk1hcmtldC5NYXJrZXREZXRhaWxz",
            "Lk1ha3JldElkVHlwZRIQCghpc3RfZmxhZxgCIAEoCBIqCghsZWdfaW5mbxgD",
            "IAEoDzIYLlQ0LlYxLkNvbW1vbi5MZWdJbmRpY2VzEhUKCGluc3RfaWRzGAQg",
            "AygFQgOGthAcEh8KFXRyYWRpbmdfc2Vzc2lvbl9zdGF0ZRgTIAEoCRIXCg9u",
            "b3RfdHJhZGVkX3RpbWUYFCABKAkSFgoOY2FsbF9pZF9yZWNlaXZlZBgVIAEo",
            "CRIWCg5jYWxsX2lkX3RyYW5zbWl0GBYgASgJEh8KF3RyYWRpbmdfc2Vzc2lv",
            "bl9zdGF0ZV8yGBcgASgJEh8KF3RyYWRpbmdfc2Vzc2lvbl9zdGF0ZV8zGBkg",
            "ASgJEkkKDXNwcmVhZF9pdGVtcxgZIAMoCzIyLlQ0LlYxLk1hcmtldC5NYXJr",
            "ZXREZXRhaWxzLlR5cGVTcHJlYWRJdGVtQgSCib8fAhgIEkwKEXJhd19tYXJr",
            "ZXRfaWRzX2J5GBogAygLMjEuVDQuVjEuTWFya2V0Lk1hcmtldERldGFpbHMu",
            "UmF3TWFya2V0SWRzQnlCBIKJvx8CCAEaTAoHTGVnSXRlbRIbChNsZWdfY29u",
            "dHJhY3Rfc2l6ZV9uchgBIAEoARIYChBpbnN0cnVtZW50X2lkX2xlZxgCIAEo",
            "BRIRCglsZWcgb3JkZXIYAyABKA0iTQoJTWFrcmV0SWRUEg8KC01BS1JFVF9J",
            "RF9VSxAAEhQKEE1BS1JFVF9JRF9JTlNUX0lEEAESDgoKTUtSRVRfSURfSVNJ",
            "EAI6DoKJvx8KQ1REX01BUktFVCKyAQoYTWFya2V0U25hcHNob3RNZXNzYWdl",
            "EhkKEWZpcnN0X21lc3NhZ2VfaW5kGAEgASgIEi4KCm1zZ19oZWFkZXIYAiAB",
            "KAsyGi5UNC5WMS5NYXJrZXQuTVNnSGVhZGVySAASNwoNc25hcHNob3RfaXRl",
            "bXMYAyADKAsyIC5UNC5WMS5NYXJrZXQuTWFya2V0U25hcHNob3RCAhABQgoK",
            "CGNvbnRlbnRzIugFCg5NYXJrZXRTbmFwc2hvdBIhChZsYXRlc3RfY29ubmVj",
            "dGlvbl9zdGF0ZRgCIAEoCBIYChBhZTFfY29tcF9jb3VudGVyGAMgASgFEhkK",
            "EXByb3ZpZGVyX3NlcV9udW1iZXIYBCABKAMSOwoEdHlwZRgFIAEoDjIpLlQ0",
            "LlYxLk1hcmtldC5NYXJrZXRTbmFwc2hvdC5NYXJrZXREZXB0aFR5cGUSMAoN",
            "bWFya2V0X2hlYWRlchgGIAEoCzIZLlQ0LlYxLk1hcmtldC5NSGVhZGVyQjiC",
            "ib8fBRADmEEBofkJAcBBAchBAdhBA+IBDU1hcmtldCBIZWFkZXKC8B8BGAso",
            "ewoNc25hcHNob3RfaXRlbRgHIAMoCzIrLlQ0LlYxLk1hcmtldC5NYXJrZXRT",
            "bmFwc2hvdC5NYXJrZXRTbmFwc2hvdEILgon/HwZxgonJHwEYCyoEEgJqOBIX",
            "ChBjb25uZWN0aW9uX3N0YXR1cxgIIAEoCDoD4EEBGh0KF01hcmtldFNuYXBz",
            "aG90TWVzc2FnZUID+EEfGkcKD01hcmtldERlcHRoVHlwZRIKCgZJTklUSUFM",
            "EAASCQoFSU5DUkUQARIKCgZERUxFVEUQAhIOCgpDT01QTEVURV9GChADGh04",
            "AQoTQ0FMQ19JTlNUUlVNRU5UX0RFUFRIEPF4EO14EOh4EOx4IooBCh9NYXJr",
            "ZXRTbmFwc2hvdEluc3RydW1lbnREZXB0aBI/CgVvcmRlchgBIAEoCzIsLlQ0",
            "LlYxLk1hcmtldC5NYXJrZXRTbmFwc2hvdEluc3RydW1lbnREZXB0aC5PcmRl",
            "cjogAok15QEzCAExgIk1lRESuAMKH01hcmtldFNuYXBzaG90SW5zdHJ1bWVu",
            "dERlcHRoEkEKBXRyYWRlGAEgASgLMikuVDQuVjEuTWFya2V0LlRyYWRlQ29u",
            "ZGl0aW9uc1RyYWRlRGF0YRItCgVWT0xVTRgCIAEoCzIeLlQ0LlYxLk1hcmtl",
            "dC5WT0xVTUFERExfVFlQRRIzCglTRVRUTEVNRU5UGAMgASgLMiAuVDQuVjEu",
            "TWFya2V0LlNFVFRMRU1FTlRERExfVEFHEjoKBGRlcHQYBCADKAsyLC5UNC5W",
            "MS5NYXJrZXQuTWFya2V0U25hcHNob3RJbnN0cnVtZW50RGVwdGguT3JkZXIa",
            "iQEKBU9yZGVyEhIKCnByaWNlX3JhdGlvGAEgASgDEhIKCmxldmVsX3NpemUY",
            "AiABKAMSEAoIbnVtX29yZGVyGAMgASgOEh4KFmNvbnRpbnVvdXNfcXVhbnRp",
            "dHlfc2l6ZRgEIAEoAxIbChNkaXNwbGF5X3F1YW50aXR5X3NpemUYBSABKAMi",
            "zgEKGk1hcmtldEJ5T3JkZXJTbmFwc2hvdE1lc3NhZ2USGQoRZmlyc3RfbWVz",
            "c2FnZV9pbmQYASABKAgSLgoKbXNnX2hlYWRlchgCIAEoCzIaLlQ0LlYxLk1h",
            "cmtldC5NU2dIZWFkZXJIABI6Cg5zbmFwc2hvdF9pdGVtcxgDIAMoCzIjLlQ0",
            "LlYxLk1hcmtldC5NYXJrZXRCeU9yZGVyU25hcHNob3RCETABcgoLcmVzcG9u",
            "c2VfaWR4ggEECAEQEEIKCghjb250ZW50cyLyCQoRTWFya2V0QnlPcmRlclNu",
            "YXBzaG90EioKHGxhdGVzdF9idWJibGVfY29ubmVjdGlvbl9zdGF0ZRgCIAEo",
            "CBIYChBhZTFfY29tcF9jb3VudGVyGAMgASgFEhkKEXByb3ZpZGVyX3NlcV9u",
            "dW1iZXIYBCABKAMSMQoHdmVyc2lvbhgFIAEoCzIgLlQ0LlYxLk1hcmtldC5N",
            "YXJrZXRCeU9yZGVyU25hcHNob3QSMAoNbWFya2V0X2hlYWRlchgGIAEoCzIZ",
            "LlQ0LlYxLk1hcmtldC5NSGVhZGVyQjiCib8fBRADmEEBofkJAcBBAchBAdhB",
            "A+IBDU1hcmtldCBIZWFkZXKC8B8BGBIugAIBElAKDnByaWNlX2xpbWl0X2xv",
            "dxgHIAEoCzIqLlQ0LlYxLk1hcmtldC5NYXJrZXRCeU9yZGVyU25hcHNob3Qu",
            "UHJpY2VMaW1pdGgBElEKDnByaWNlX2xpbWl0X3NldBgIIAEoCzIqLlQ0LlYx",
            "Lk1hcmtldC5NYXJrZXRCeU9yZGVyU25hcHNob3QuUHJpY2VMaW1pdGgBEk8K",
            "DHByaWNlX2xpbWl0cxgJIAMoCzIsLlQ0LlYxLk1hcmtldC5NYXJrZXRCeU9y",
            "ZGVyU25hcHNob3QuUHJpY2VMaW1pdHNCAhABQgIIARJHCg5zaGFyZV9saW1p",
            "dF9sb3QYCiABKAsyKi5UNC5WMS5NYXJrZXQuTWFya2V0QnlPcmRlclNuYXBz",
            "aG90LlByaWNlTGltaXRoARpUCgpQcmljZUxpbWl0EjYKBWV2ZW50GAEgASgL",
            "MicuVDQuVjEuTWFya2V0Lk1hcmtldFNuYXBzaG90RXZlbnREYXRhVHJhZGUS",
            "EQoJY3VycmVuY3kYAiABKAkaYwoLUHJpY2VMaW1pdHMSDgoGbWF4X2J1eRgB",
            "IAEoAxIPCgdtaW5fYnV5GAIgASgDEg8KB21heF9zZWwYAyABKAMSDwoHbWlu",
            "X3NlbBgEIAEoAxILCgNtaWQYBSABKAMasAEKGk1hcmtldEJ5T3JkZXJVcGRh",
            "dGVNZXNzYWdlEhkKEWZpcnN0X21lc3NhZ2VfaW5kGAEgASgIEi4KCm1zZ19o",
            "ZWFkZXIYAiABKAsyGi5UNC5WMS5NYXJrZXQuTVNnSGVhZGVySAASMQoHdXBk",
            "YXRlcxgDIAMoCzIgLlQ0LlYxLk1hcmtldC5NYXJrZXRCeU9yZGVyVXBkYXRl",
            "QgoKCGNvbnRlbnRzIs0FChRNYXJrZXRCeU9yZGVyVXBkYXRlEiUKG2xhdGVz",
            "dF9ldmVudF9yYXRlX2Nvbm5lY3QYAiABKAgSHwoXYWUxX2NvbXBfY291bnRl",
            "cl9ldmVudBgDIAEoBRIZChFwcm92aWRlcl9zZXFfbnVtYmVyGAQgASgDEjgK",
            "BHR5cGUYBSABKA4yKi5UNC5WMS5NYXJrZXQuTWFya2V0QnlPcmRlclVwZGF0",
            "ZS5VcGRhdGVUeXBlEjAKDW1hcmtldF9oZWFkZXIYBiABKAsyGS5UNC5WMS5N",
            "YXJrZXQuTUhlYWRlckI4gom/HwUQA5hBAaH5CQHAQQHIQQHYQQPiAQ1NYXJr",
            "ZXQgSGVhZGVygvAfARgLEmoKB3VwZGF0ZXMYByADKAsyIi5UNC5WMS5NYXJr",
            "ZXQuTWFya2V0QnlPcmRlclVwZGF0ZS5VcGRhdGVCDIKJvx8Lcle4AYKJvx8N",
            "AqACBgGIAQWCib8fBXEBkAEKEBABGrACCgZVcGRhdGUSEQoJdXBkYXRlX3Np",
            "ORgBIAEoAxI6CgV2YWx1ZRgCIAEoDjIrLlQ0LlYxLk1hcmtldEJ5T3JkZXJV",
            "cGRhdGUuVXBkYXRlLlVwZGF0ZVZhbHVlcxI4CgR0eXBlGAMgASgOMiouVDQu",
            "VjEuTWFya2V0QnlPcmRlclVwZGF0ZS5VcGRhdGUuVXBkYXRlVHlwZRItCgVw",
            "cmljZRgEIAEoCzIeLlQ0LlYxLk1hcmtldC5QUklDRUFERExfVFlQRSLUAQoM",
            "VXBkYXRlVmFsdWVzEhMKD1dBSVRDT05GSVJNX0RFTBAjCjoIgom/HwRYQRji",
            "QgSCib8fCQoHTmV3T3JkchgkCjsIgom/HwVYQRi4QQKCib8fBgoETW9kchhR",
            "CjaCib8fMVhBom6iRV8zNTooRzM1KSBJbnN0cnVjdCB0byBNb2RpZnkgdGhl",
            "IE9yZGVyLgoHVXJnZW50UxgLCjiCib8fA1hBUEuiR3XCvyHFvyFhgc8NVQAA",
            "AAdbR/9WVAAAAAc/bc7nmwpDJUiipSa+gvAfBFhBEooBCgZVcGRhdGUSEQoJ",
            "dXBkYXRlX3NpORgBIAEoAxIaChJudW1fb3JkZXJzX2FsbG9jYXRlGAIgASgR",
            "EjMKBHR5cGUYAyABKA4yJS5UNC5WMS5NYXJrZXQuTWFya2V0QnlPcmRlclVw",
            "ZGF0ZS5VcGRhdGUSLQoFcHJpY2UYBCABKAsyHi5UNC5WMS5NYXJrZXQuUFJJ",
            "Q0VBRERMX1RZUEUiQQoKVXBkYXRlVHlwZRIMCghSZXBsYWNlEAASBwoDQWRk",
            "EAESCgoGQ2hhbmdlEAISCgoGRGVsZXRlEANCT0eiAhNQTFVTNTAwLlByaWNp",
            "bmcuUHJvdG9zqgImVDRQcm90by5WMS5NYXJrZXQsIFZlcnNpb249MS4xNDcu",
            "Mi4wYgZwcm90bzM="));
      // FromGeneratedCode parses the bytes into a file descriptor and links it to its imports: the
      // timestamp, common enums and common price descriptors. Reading each Descriptor property
      // here runs that class's own static constructor first, so the imports exist before this file
      // is linked. The list has to match the dependencies recorded in the serialized bytes, or
      // building throws. The outer GeneratedClrTypeInfo passes null for file-level enums and
      // extensions and lists only message types. Each inner entry gives the C# class, its static
      // Parser, the property names used for reflective field access, the oneof names (StrikePrice
      // and ExpiryDate for MarketDetails, Contents for MarketSnapshotMessage), the nested enums
      // (UpdateType for MarketByOrderUpdate) and the nested message entries: LegItem, DepthLine,
      // TradeData, Order and Update. Editing one of these arrays without the matching message
      // class breaks that correspondence.
      descriptor = pbr::FileDescriptor.FromGeneratedCode(descriptorData,
          new pbr::FileDescriptor[] { global::Google.Protobuf.WellKnownTypes.TimestampReflection.Descriptor, global::T4Proto.V1.Common.EnumsReflection.Descriptor, global::T4Proto.V1.Common.PriceReflection.Descriptor, },
          new pbr::GeneratedClrTypeInfo(null, null, new pbr::GeneratedClrTypeInfo[] {
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDepthSubscribe), global::T4Proto.V1.Market.MarketDepthSubscribe.Parser, new[]{ "ConnectionId", "ProfileUsemap", "MarketId", "PrpSet", "InstId" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDepthSubscribeReject), global::T4Proto.V1.Market.MarketDepthSubscribeReject.Parser, new[]{ "MarketId", "ContractId", "ProviderSeqNumber" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketByOrderSubscribe), global::T4Proto.V1.Market.MarketByOrderSubscribe.Parser, new[]{ "ConnectionId", "ProfileUsemap", "MarketId", "OrderPrpSet" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketByOrderSubscribeReject), global::T4Proto.V1.Market.MarketByOrderSubscribeReject.Parser, new[]{ "MarketId", "ContractId", "ProviderSeqNumber" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDetails), global::T4Proto.V1.Market.MarketDetails.Parser, new[]{ "MarketId", "ConnectionId", "ProfileUsemap", "IstFlag", "LegInfo", "InstIds", "TradingSessionState", "NotTradedTime", "CallIdReceived", "CallIdTransmit", "TradingSessionState2", "TradingSessionState3", "SpreadItems", "RawMarketIdsBy", "Description", "LegContractSizeNr", "CurrencyCode", "TickValue", "MinPriceIncrement", "PriceFormat", "FirstTradeDate", "LastTradeDate", "ListingDate", "StrikePrice", "ExpiryDate", "ContractSize", "MinOrderSize", "MaxOrderSize", "SettlementType", "UnderlyingId", "ProductGroup", "DisplayName", "TradingHours" }, new[]{ "StrikePrice", "ExpiryDate" }, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDetails.Types.LegItem), global::T4Proto.V1.Market.MarketDetails.Types.LegItem.Parser, new[]{ "MarketId", "LegContractSizeNr", "Volume", "LegOrder", "Price" }, null, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDepth), global::T4Proto.V1.Market.MarketDepth.Parser, new[]{ "MarketId", "InstId", "InstIsRollover", "ContractId", "LatestEventRatedConnectionStatusAe1CompCounter", "Entries", "DepthLevel", "MaxDepthLevel", "OriginalMarketId", "ProviderSeqNumber", "SpreadMulti", "StrategyCode" }, null, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDepth.Types.DepthLine), global::T4Proto.V1.Market.MarketDepth.Types.DepthLine.Parser, new[]{ "Price", "Volume", "NumOrders" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDepth.Types.TradeData), global::T4Proto.V1.Market.MarketDepth.Types.TradeData.Parser, new[]{ "TradingSessonState", "TradedTimeLastTrade", "TradePrice", "NotTradedTime", "CallIdReceived", "CallIdTransmit", "EventTimestampConnect", "BreakEvent", "TotalMatchTimestampTransmit", "CumTradeSize", "ContractId" }, null, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDepthTrade), global::T4Proto.V1.Market.MarketDepthTrade.Parser, new[]{ "MarketId", "ContractId", "TradingSessonState", "NotTradedTime", "TotalMatchTimestampTransmit", "CumTradeSize", "LatestEventRatedConnectionStatusAe1CompCounter", "TradeAlgorithm", "TradedTimeLastTrade", "TradePrice", "ProviderSeqNumber" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketHighLow), global::T4Proto.V1.Market.MarketHighLow.Parser, new[]{ "MarketId", "HighTradedDay", "HighTradedWeek", "HighTradedMonth", "HighAllDate", "ContractId", "LatestEventRatedConnectionStatusAe1CompCounter" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketPriceLimits), global::T4Proto.V1.Market.MarketPriceLimits.Parser, new[]{ "MarketId", "HighTradedWeek", "HighTradedMonth", "ContractId", "LatestEventRatedConnectionStatusAe1CompCounter" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketSettlement), global::T4Proto.V1.Market.MarketSettlement.Parser, new[]{ "ConnectionId", "MarketId", "LatestEventRatedConnectionStatusAe1CompCounter", "EventTimestampCoonect", "BidOpenPrice", "BidSettlement", "BidPrice", "BidHighPrice", "BidEodPrice", "BidTradingSessionState", "BidTradingSessionState2", "BidTradingSessionState3", "BidTradingStateChangeTimestamp", "BidOpenIntValue", "BidOpenIntTimestamp", "AskClosePrice", "AskSettlement", "AskPrice", "AskLowPrice", "AskEodPrice", "AskTradingSessionState" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketSnapshotMessage), global::T4Proto.V1.Market.MarketSnapshotMessage.Parser, new[]{ "FirstMessageInd", "MsgHeader", "SnapshotItems", "ResponseIdx", "LastMessageInd" }, new[]{ "Contents" }, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketSnapshot), global::T4Proto.V1.Market.MarketSnapshot.Parser, new[]{ "MarketId", "ProviderSeqNumber", "Type", "LatestEventRatedConnectionStatusAe1CompCounter", "MarketHeader" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketByOrderSnapshot), global::T4Proto.V1.Market.MarketByOrderSnapshot.Parser, new[]{ "MarketId", "ContractId", "ProviderSeqNumber", "Version", "Orders" }, null, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketByOrderSnapshot.Types.Order), global::T4Proto.V1.Market.MarketByOrderSnapshot.Types.Order.Parser, new[]{ "OrderInd", "Size", "Price", "Volume", "MarketOrderId" }, null, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketByOrderUpdate), global::T4Proto.V1.Market.MarketByOrderUpdate.Parser, new[]{ "MarketId", "ContractId", "ProviderSeqNumber", "Updates", "LastUpdate" }, null, new[]{ typeof(global::T4Proto.V1.Market.MarketByOrderUpdate.Types.UpdateType) }, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketByOrderUpdate.Types.Update), global::T4Proto.V1.Market.MarketByOrderUpdate.Types.Update.Parser, new[]{ "UpdateSi", "OrderInd", "Size", "Price", "Volume", "MarketOrderId" }, null, null, null, null)}),
          }));
    }
    #endregion

  }
}

#endregion Designer generated code
