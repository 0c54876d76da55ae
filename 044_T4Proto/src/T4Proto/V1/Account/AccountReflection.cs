#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Account {
  /// <summary>
  /// Static holder with no instances or mutable state beyond the descriptor. Callers never need to
  /// initialise it explicitly, because any access to a static member first runs the static
  /// constructor.
  /// </summary>
  public static class AccountReflection {

    #region Descriptor
    /// <summary>
    /// Written once, by the static constructor, and never reassigned. If building the descriptor
    /// throws, the runtime raises TypeInitializationException on this access and every later one in
    /// the process. Readers therefore never see a partly built value.
    /// </summary>
    private static pbr::FileDescriptor descriptor;
    /// <summary>
    /// Entry point for reflection over the account messages. The first read from any thread
    /// triggers the static constructor, so the value returned is always the fully linked
    /// descriptor.
    /// </summary>
    public static pbr::FileDescriptor Descriptor {
      // Plain return of the cached field. No copy or rebuild happens, so repeated calls are cheap
      // and return the same instance.
      get { return descriptor; }
    }

    /// <summary>
    /// Runs exactly once per process, on first use of the class. The CLR serialises this, so
    /// concurrent first callers all wait for one build. Decoding must come before linking. Reading
    /// each dependency's Descriptor also runs that class's own static constructor first, so
    /// dependencies are built before this file.
    /// </summary>
    static AccountReflection() {
      // The string pieces are concatenated before decoding, so chunk boundaries need not fall on
      // base64 quartets; only the joined string must be valid. Convert.FromBase64String throws
      // FormatException on malformed input. Here that surfaces as a type-initialisation failure
      // rather than a recoverable error.
      byte[] descriptorData = global::System.Convert.FromBase64String(
          string.Concat(
            "Ch5pbnRlcm5hbC92MS9hY2NvdW50L2FjY291bnQucHJvdG8SD3Q0cHJvdG8u",
            "djEuYWNjb3VudBoRdjEvY29tbW9uL2VudW1zLnByb3RvGhN2MS9jb21tb24v",
            "cHJpY2UucHJvdG8aFXYxL21hcmtldC9tYXJrZXQucHJvdG8aG3YxL29yZGVy",
            "cm91dGluZy9vcmRlci5wcm90bxoXZ29vZ2xlL3Byb3RvYnVmL3RpbWVzdGFt",
            "cC5wcm90byJFChBBY2NvdW50U3Vic2NyaWJlEhEKCWFjY291bnRfaWQYASAB",
            "KAkSEAoIcmVxdWVzdElkGAIgASgFEgwKBHVzZXIYAyABKAkiRQoYQWNjb3Vu",
            "dFN1YnNjcmliZVJlc3BvbnNlEhAKCHJlcXVlc3RJZBgBIAEoBRINCgVlcnJv",
            "chgCIAEoCSJCCg9BY2NvdW50Q3VycmVuY3kSEAoIY3VycmVuY3kYASABKAkS",
            "EAoIZGl2aXNvcnMYAiABKAUSDQoFYXNzZXRzGAMgASgFItABCg9BY2NvdW50",
            "UG9zaXRpb24SEAoIcG9zaXRpb24YASABKAkSEQoJcG9zaXRpb25JZBgCIAEo",
            "CRIqCgRzaWRlGAMgASgOMhwucHJvdG9idWYuY29tbW9uLk9yZGVyU2lkZRIt",
            "ChFpbml0aWFsT3JkZXJUeXBlGAQgASgOMhIucHJvdG9idWYuT3JkZXJUeXBl",
            "EikKCW9yZGVyU3RhdGUYBSABKA4yFi5wcm90b2J1Zi5PcmRlclN0YXRlEhAK",
            "CG1hcmtldElkGAYgASgJIsoBCg1BY2NvdW50VXBkYXRlEige2XHjAQ8MCAES",
            "Dwg9EgYI1brjBxIGEBAYASACEjDZcePCDzYaGAoOChIxLjEuNDdUZXN0LUNv",
            "bXBhbnkQABAGGhgKDgoSMS4xLjQ3VGVzdC1Db21wYW55EAESFAoIZW50aXR5",
            "SWQYAyABKAJIAIgBARISCgpvcGVyYXRpb25JZBgEIAEoCRIOCgZyZWFzb24Y",
            "BSABKAlCCwoJX2VudGl0eUlkIpkFCg5BY2NvdW50RGV0YWlscxJOChBhY2Nv",
            "dW50UHJvZml0SW5mbxgCIAMoCzIkLnQ0cHJvdG8udjEuYWNjb3VudC5BY2Nv",
            "dW50UG9zaXRpb25Qcm9maXQSHwoXYWNjb3VudEN1cnJlbmN5RGl2aXNvchgD",
            "IAEoAxIoCglhY2NvdW50SUQYBCABKAlIAIgBARIbCg5hY2NvdW50Q3VycmVu",
            "Y3kYBSABKAlIAYgBARIqChdhY2NvdW50RG9sbGFyVG9Vc2RSYXRlGAYgASgC",
            "SAKIAQESJwoPYWNjb3VudEVxdWl0eURhdBgHIAEoAkgDiAEBEksKDWFjY291",
            "bnREZXRhaWxzGAggAygLMjQudDRwcm90by52MS5hY2NvdW50LkFjY291bnRE",
            "ZXRhaWxzLkFjY291bnREZXRhaWxzRW50cnkSEgoOYWNjb3VudEZyZWV6ZUQY",
            "CSABKAgSKwoPYWNjb3VudEZsb2F0aW5nKBgKIAEoAkgEiAEBEikKEWFjY291",
            "bnRFeGNlc3NEZWZpY2l0GAsgASgCSAWIAQESHwoRYWNjb3VudE1hcmdpbkxl",
            "dmVsGAwgASgCSAaIAQESIQoUYWNjb3VudE1hcmdpbk1pbkxldmVsGA0gASgC",
            "SAeIAQESGAoQYWNjb3VudE1hcmdpbkRheRgOIAEoFhImChRhY2NvdW50TWFy",
            "Z2luRGlzdHJpYnV0aW9uGA8gASgBSAiIAQESJgoUYWNjb3VudE5ldExpcXVp",
            "ZGl0eVZhbHVlGBAgASgBSAmIAQESFgoJcmV0dXJuQ29kZRgRIAEoBUgKiAEB",
            "El8KF2FjY291bnRQcm9maXRDdXJyZW5jaWVzGBUgAygLMj4udDRwcm90by52",
            "MS5hY2NvdW50LkFjY291bnREZXRhaWxzLkFjY291bnRQcm9maXRDdXJyZW5j",
            "aWVzRW50cnkaVwoTUG9zaXRpb25JbmZvRW50cnkSCwoDa2V5GAEgASgJEisK",
            "BXZhbHVlGAIgASgLMhwudDRwcm90by52MS5hY2NvdW50LlBvc2l0aW9uOgI4",
            "ARpmChJBY2NvdW50UHJvZml0RW50cnkSCwoDa2V5GAEgASgJEj4KBXZhbHVl",
            "GAIgASgLMi8udDRwcm90by52MS5hY2NvdW50LkFjY291bnRQb3NpdGlvblBy",
            "b2ZpdDoCOAEaTAoaQWNjb3VudFByb2ZpdEN1cnJlbmNpZXNFbnRyeRILCgNr",
            "ZXkYASABKAkSJgoFdmFsdWUYAiABKAsyFy50NHByb3RvLnYxLnByaWNlLlBy",
            "aWNlOgI4AUINCgtfYWNjb3VudElEQhEKD19hY2NvdW50Q3VycmVuY3lCCgoI",
            "X2RvbGxhclRvQVVEQgoKCF9lcXVpdHlEYXRCEgoQX2FjY291bnRGbG9hdGlu",
            "Z0IUChJfYWNjb3VudEV4Y2Vzc0RlZmljaXRCFAoSX2FjY291bnRNYXJnaW5M",
            "ZXZlbEIXChVfYWNjb3VudE1hcmdpbk1pbkxldmVsQhcKFV9hY2NvdW50TWFy",
            "Z2luRGlzdHJpYnV0aW9uQhcKFV9hY2NvdW50TmV0TGlxdWlkaXR5VmFsdWVC",
            "DAoKX3JldHVybkNvZGUioAkKEkFjY291bnRQb3NpdGlvblByb2ZpdBIuCgdt",
            "YXJrZXRJZBgBIAEoCzIdLnQ0cHJvdG8udjEubWFya2V0Lk1hcmtldE1vbmlr",
            "ZXISEAoIYWNjb3VudElkGAIgASgJEhAKCHRyYWRlU2lkGAMgASgJEhAKCGFz",
            "c2V0SWQYBCABKAkSEAoIcG9zaXRpb24YBSABKAkSGQoRcXVhbnRpdHlOb3RD",
            "b252ZXJ0GAYgASgCEhAKCGNvbW1hbmQYByABKAkSEwoLY3VycmVuY3lOYW1l",
            "GAggASgJEhkKD2N1cnJlbmN5RGl2aXNvchgJIAEoAxIVCg1jdXJyZW5jeUFz",
            "c2V0cxgKIAEoBRInCgRzaWRlGAsgASgOMhkudDRwcm90by52MS5jb21tb24u",
            "U2lkZRI3CglvcmRlclR5cGUYDCABKA4yJC50NHByb3RvLnYxLm9yZGVycm91",
            "dGluZy5PcmRlclR5cGVOYW1lEjoKC29yZGVyU3RhdGUYDSABKA4yJS50NHBy",
            "b3RvLnYxLm9yZGVycm91dGluZy5PcmRlclN0YXRlTmFtZRIoCgVhbW91bnQY",
            "DiABKAsyGS50NHByb3RvLnYxLnByaWNlLkFtb3VudBIiCgRyYXRlGA8gASgL",
            "MhQudDRwcm90by52MS5wcmljZS5SYXRlEi0KCm9wZW5EYXRlVGltZRgQIAEo",
            "CzIZLnQ0cHJvdG8udjEuY29tbW9uLkRhdGVFEhAKCGlzQ2xvc2luZxgRIAEo",
            "CBIwCgpwcmljZVR5cGUYEiABKA4yHC50NHByb3RvLnYxLmNvbW1vbi5XQVBU",
            "eXBlEjcKDnRpbWVJbkZvcmNlTW9kZRgTIAEoDjIfLnQ0cHJvdG8udjEuY29t",
            "bW9uLlRpbWVJbkZvcmNlEi4KBWdyb3NzGBQgASgLMh8udDRwcm90by52MS5w",
            "cmljZS5Nb25leUFtb3VudBInCgpleHRyYUZlZXMYGyADKAsyEy50NHByb3Rv",
            "LnByaWNlLkZlZRIoCgt0aW1lSW5Gb3JjZRgaIAEoCzITLmdvb2dsZS5wcm90",
            "b2J1Zi5EdXJhdGlvbhItCgpsaW1pdE9yZGVyGBUgASgLMhkudDRwcm90by52",
            "MS5wcmljZS5SYXRlQW1vdW50EiwKCXN0b3BPcmRlchgWIAEoCzIZLnQ0cHJv",
            "dG8udjEucHJpY2UuUmF0ZUFtb3VudBIbCg5vcmRlclN0b3BMb3NzSWQYFyAB",
            "KAlIAIgBARIZCgxvcmRlclRha2VJZBgYIAEoCUgBiAEBEhcKCnByb2R1Y3RJ",
            "ZBgZIAEoCUgCiAEBQhEKD19vcmRlclN0b3BMb3NzSWRCDwoNX29yZGVyVGFr",
            "ZUlkQg0KC19wcm9kdWN0SWQi7g0KDUFjY291bnRVcGRhdGUSFAoIY29tbWFu",
            "ZElkGAEgASgFSACIAQESEQoJb3BlcmF0aW9uGAIgASgJEhAKCHJlYXNvbklk",
            "GAMgASgJEhAKCHJlcXVlc3ROchgEIAEoBRIRCglvcGVyYXRpb24YNSABKAkS",
            "NwoPb3BlcmF0aW9uUmVzdWx0GDYgASgOMh4udDRwcm90by52MS5jb21tb24u",
            "T3BlcmF0aW9uUmVzdWx0SAGIAQESMwoEbW9kZRg3IAEoDjIfLnQ0cHJvdG8u",
            "djEuYWNjb3VudC5BY2NvdW50TW9kZUgCiAEBEgwKBGRhdGUYWCABKAkSEgoK",
            "d2l0aEhlZGdlGFkgASgIEhQKDHVzZXJEZXRhaWxzGFogASgJEjEKDG9yZGVy",
            "U3RhdHVzGDggASgOMhsudDRwcm90by52MS5jb21tb24uU3RhdHVzEhAKCGdy",
            "b3VwSWQYOSABKAkSEAoIdGltZXN0YW1wGOYBIAEoChIUCgxjYW5jZWxSZWFz",
            "b24Y5wEgASgJEjQKCHByb3BlcnR5GOgBIAEoCzIfLnQ0cHJvdG8udjEuY29t",
            "bW9uLlByb3BlcnR5VmFsdWUSEwoJdGltZUNhY2hlGOkBIAEoChINCgVwb2lu",
            "dBjqASABKAIidAoSQWNjb3VudE1vbmV5T3BlcmF0aW9uEkoKBmFtb3VudBgB",
            "IAEoCzIaLnQ0cHJvdG8udjEucHJpY2UuQmFsYW5jZUgAiAEBEhcKCmFjY291",
            "bnRJbmZvGAIgASgJSACIAQFCCQoHX2Ftb3VudEINCgtfYWNjb3VudEluZm8q",
            "LgoLQWNjb3VudE1vZGUSDwoLUmVhbE1vZGVOb25lEAASEAoMRGVtb01vZGVO",
            "b25lEAFCrgEKE2NvbS5UcmFkaW5nLlByb3RvQnVmQg5BY2NvdW50UHJvdG9z",
            "UAGaAgdUNHByb3RvqgIPVDRQcm90by5WMS5BY2NvdW50ygIPVDRQcm90b1xW",
            "MVxBY2NvdW50igIQVDRQcm90bzo6VjE6OkFjY291bnTiAhxUNFByb3RvXFYx",
            "XEFjY291bnRcR1BCTWV0YWRhdGGqAhJUMjQwNjcxUHJvdG8uVjEuQWNjb3Vu",
            "dGIGcHJvdG8z"));
      // The dependency array must match the imports listed inside the serialized descriptor;
      // otherwise building fails. In GeneratedClrTypeInfo, the first two arguments are the
      // file-level enum types and extensions, passed as null. The inner array maps message types
      // by position, in declaration order. Each entry gives the CLR type, its parser, property
      // names in field order and oneof names, where proto3 optional fields appear as their own
      // oneofs. For example, the first entry maps AccountSubscribe to AccountId, RequestId and
      // User, with one oneof named AccountId.
      descriptor = pbr::FileDescriptor.FromGeneratedCode(descriptorData,
          new pbr::FileDescriptor[] { global::Google.Protobuf.WellKnownTypes.TimestampReflection.Descriptor, global::T4Proto.V1.Common.EnumsReflection.Descriptor, global::T4Proto.V1.Common.PriceReflection.Descriptor, global::T4Proto.V1.Market.MarketReflection.Descriptor, global::T4Proto.V1.Orderrouting.OrderroutingReflection.Descriptor, },
          new pbr::GeneratedClrTypeInfo(null, null, new pbr::GeneratedClrTypeInfo[] {
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountSubscribe), global::T4Proto.V1.Account.AccountSubscribe.Parser, new[]{ "AccountId", "RequestId", "User" }, new[]{ "AccountId" }, null, null, null)
            , new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountSubscribeResponse), global::T4Proto.V1.Account.AccountSubscribeResponse.Parser, new[]{ "RequestId", "Error" }, null, null, null, null)
            , new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountCurrency), global::T4Proto.V1.Account.AccountCurrency.Parser, new[]{ "Currency", "Divisors", "Assets" }, null, null, null, null)
            , new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountPosition), global::T4Proto.V1.Account.AccountPosition.Parser, new[]{ "Position", "PositionId", "Side", "InitialOrderType", "OrderState", "MarketId" }, new[]{ "Side", "InitialOrderType", "OrderState", "MarketId" }, null, null, null)
            , new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountUpdate), global::T4Proto.V1.Account.AccountUpdate.Parser, new[]{ "AccountId", "ApiVersion", "EntityId", "Operation", "Reason", "RequestId", "CommandId", "Reason_", "OperationResult", "Mode", "Date", "WithHedge", "UserDetails", "OrderStatus", "GroupId", "Timestamp", "CancelReason", "Property", "TimeCache", "Point" }, null, null, null, null)
            , new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountDetails), global::T4Proto.V1.Account.AccountDetails.Parser, new[]{ "AccountId", "AccountProfitInfo", "AccountCurrencyDivisor", "AccountID", "AccountCurrency", "DollarToUsdRate", "EquityDat", "AccountDetails_", "AccountFreezed", "AccountFloating", "AccountExcessDeficit", "AccountMarginLevel", "AccountMarginMinLevel", "AccountMarginDay", "AccountMarginDistribution", "AccountNetLiquidityValue", "ReturnCode", "AccountProfitCurrencies" }, null, null, null, null)
            , new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountSnapshotMessage), global::T4Proto.V1.Account.AccountSnapshotMessage.Parser, new[]{ "AccountId", "SnapshotId", "Sequence", "AccountDetails", "MarketDetails", "IsLastMessage" }, new[]{ "IsLastMessage" }, null, null, null)
            , new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountSnapshot), global::T4Proto.V1.Account.AccountSnapshot.Parser, new[]{ "AccountId", "RequestId", "IsNeeded", "AccountDetails", "Positions" }, null, null, null, null)
            , new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountProfit), global::T4Proto.V1.Account.AccountProfit.Parser, new[]{ "AccountId", "PositionProfit", "SafeTradeRate", "IsDemoAccount", "RequestId", "CalculateMarginByMarketID", "CalculateCommisionAndConvert", "AllowAccountHistoryLook", "IsInMargin", "IsMarginWarning", "IsMarginCall", "IsStopOut", "Date", "Resolution", "BarClosingConvert" }, new[]{ "SafeTradeRate", "IsDemoAccount", "RequestId", "CalculateMarginByMarketID", "CalculateCommisionAndConvert", "AllowAccountHistoryLook", "IsInMargin", "IsMarginWarning", "IsMarginCall", "IsStopOut", "Date", "Resolution", "BarClosingConvert" }, null, null, null)
            , new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountPositionProfit), global::T4Proto.V1.Account.AccountPositionProfit.Parser, new[]{ "MarketId", "AccountId", "TradeSid", "AssetId", "Position", "QuantityNotConvert", "Command", "CurrencyName", "CurrencyDivisor", "CurrencyAssets", "Side", "OrderType", "OrderState", "Amount", "Rate", "OpenDateTime", "IsClosing", "PriceType", "TimeInForce", "Gross", "ExtraFees", "TimeInForce_", "LimitOrder", "StopOrder", "OrderStopLossId", "OrderTakeId", "ProductId" }, new[]{ "AccountSid", "RequestId", "ActionType", "OrderType", "OrderState", "Amount", "Rate", "Gross", "LimitOrder", "StopOrder", "OrderStopLossId", "OrderTakeId", "ProductId" }, null, null, null)
          }));
    }
    #endregion
  }
}
#endregion
