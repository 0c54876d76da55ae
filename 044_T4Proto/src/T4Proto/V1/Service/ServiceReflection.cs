/*
 * Builds the protobuf file descriptor for the service messages once and caches it for later
 * lookups. The static constructor joins the base64 chunks and decodes them into serialized
 * descriptor bytes. It passes those bytes to FileDescriptor.FromGeneratedCode together with the
 * auth, market, account and order routing descriptors and with CLR type info. That type info binds
 * ClientMessage, ServerMessage and Heartbeat to their parser instances and property names. Reading
 * those other descriptors runs their own static initialization first, so the dependencies exist
 * before this one is built. Descriptor only hands back the cached instance, so every caller shares
 * the same object.
 */
#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Service {

  /// <summary>Holder for reflection information generated from service/service.proto</summary>
  public static class ServiceReflection {
    #region Descriptor
    /// <summary>File descriptor for service/service.proto</summary>
    public static pbr::FileDescriptor Descriptor {
      // No work happens here, because the runtime finishes the static constructor before any
      // static member is read. If that constructor threw, each access raises
      // TypeInitializationException instead of returning a partial descriptor.
      get { return descriptor; }
    }
    /// <summary>
    /// Assigned only inside the static constructor and only read afterwards, so it holds the single
    /// shared descriptor for the process.
    /// </summary>
    private static pbr::FileDescriptor descriptor;

    /// <summary>
    /// The runtime runs this at most once, under its own lock, before the first access to a static
    /// member. Concurrent first readers therefore wait rather than seeing an unset field.
    /// </summary>
    static ServiceReflection() {
      // The pieces are concatenated into one base64 text before decoding, so only the joined whole
      // has to be valid. Malformed text would make FromBase64String throw FormatException, which
      // then fails initialization of the whole type.
      byte[] descriptorData = global::System.Convert.FromBase64String(
          string.Concat(
            "Chdzb2VydmljZS9zZXJ2aWNlLnByb3RvEhJULnYxLnNlcnZpY2UuZ3JjcGJh",
            "c2UaD2F1dGgvYXV0aC5wcm90bxoTYWNjb3VudC9hY2NvdW50LnByb3RvGhFv",
            "cmRlcnJvdXRpbmcucHJvdG8aFm1hcmtldC9xdW90ZV9kYXRhLnByb3RvGhdt",
            "YXJrZXQvY2hhcnRfZGF0YS5wcm90byKNBQoNQ2xpZW50TWVzc2FnZRIMCgRU",
            "eXBlGAEgASgFEjkKBWF1dGhzGAkgASgLMigudDQudjEuYXV0aC5BdXRoZW50",
            "aWNhdGlvblN0YXRlRnJvbUNsaWVudEgAEj4KCHJlZ2lzdGVyGAsgASgLMiou",
            "dDQudjEuYXV0aC5SZWdpc3RlckNsaWVudEluc3RhbmNlUmVxdWVzdEgAEkEK",
            "B2Rpc2FibGUYDCABKAsyLi50NC52MS5hdXRoLkRpc2FibGVDbGllbnRJbnN0",
            "YW5jZVJlcXVlc3RIABJDCghzZXRSZWdpbxgNIAEoCzIvLnQ0LnYxLmF1dGgu",
            "U2V0SG9zdFNwZWNpZmljUmVnaW9uUmVxdWVzdEgAEioKAm9tGA8gASgLMhwu",
            "dDQudjEuYXV0aC5DaGFuZ2VMb2dvdXRSZXF1ZXN0SAASMQoEdGVzdBgQIAEo",
            "CzIhLnQ0LnYxLmF1dGguVGVzdENsaWVudFByb2NlZHVyZUhAEkUKC3VwZGF0",
            "ZUZpZWxkcxgCIAEoCzIuLnQ0LnYxLmF1dGguVXBkYXRlQ2xpZW50QXV0aENo",
            "YWxsZW5nZUZpZWxkc0hAEjoKB1Jlc3BvbnNlGAQgASgLMicudDQudjEuYXV0",
            "aC5TaW5nbGVDaGFsbGVuZ2VSZXNwb25zZUZyb21DbGllbnRIQBI3Cgd3aW5k",
            "b3dzGAUgASgLMiQudDQudjEuYXV0aC5DbGllbnRXaW5kb3dzU3RhdGVQYWNr",
            "ZXRIQBI9CgpzdWJzY3JpYmVRGAEgASgLMicudDQudjEubWFya2V0LlN1YnNj",
            "cmliZVF1b3RlRGF0YVJlcXVlc3RIQBIyCgR0ZW1wGAcgASgLMiIudDQudjEu",
            "bWFya2V0LkdldFRyYWRpbmdUZW1wbGF0ZUhAEkAKDHVwZGF0ZVRlbXBsYXRl",
            "GAggASgLMigudDQudjEubWFya2V0LlVwZGF0ZVRyYWRpbmdUZW1wbGF0ZUhA",
            "EkQKDnN1YnNjcmliZVBvc1BhZ2UYBCABKAsyKi50NC52MS5hY2NvdW50LlN1",
            "YnNjcmliZVBvc2l0aW9uUGFnZUhAEkMKCHN1YnNjcmliZRgPIAEoCzIvLnQ0",
            "LnYxLm1hcmtldC5TdWJzY3JpYmVDaGFydE1hcmtldERhdGFSZXF1ZXN0SEAS",
            "OAoOZ2V0U3ltYm9sSW5mb3MYECABKAsyHi50NC52MS5tYXJrZXQuU3ltYm9s",
            "SW5mb1JlcXVlc3RIQBI5CghnZXRTeW1zGBEgASgLMiUudDQudjEubWFya2V0",
            "LkdldFN1Z2dlc3RlZFN5bWJvbHNIQBItCgFxGBIgASgLMhAudDQudjEubWFy",
            "a2V0LlF1ZXJ5SFASOQoNUGxhdGZvcm1WZXJzaW9uGBMgASgLMiAudDQudjEu",
            "YWNjb3VudC5QbGF0Zm9ybVZlcnNpb25IQBI4CgliYWxhbmNlcxgUIAEoCzIj",
            "LnQ0LnYxLmFjY291bnQuU3Vic2NyaWJlQmFsYW5jZUhAEkYKDGFmZmlsaWF0",
            "aW9uVXJsGBUgASgLMi4udDQudjEuYWNjb3VudC5TdWJzY3JpYmVBZmZpbGlh",
            "dGlvblVybEhAEi8KCWF2dENoZWNrcxgWIAEoCzIaLnQ0LnYxLmFjY291bnQu",
            "QXZ0Q2hlY2tIQBJACg5nZXRVc2VyQWNjb3VudHMYFyABKAsyJi50NC52MS5h",
            "Y2NvdW50LkdldFVzZXJBY2NvdW50c1JlcXVlc3RIQBI6Ch5yZXF1ZXN0UG9z",
            "aXRpb25CaXRtYXBSZXNvdXJjZXMYGCABKAsyEC50NC52MS5tYXJrZXQuUVFS",
            "BIaChRvcGVuUG9zaXRpb25XaXRoU3RhdHVzGBkgASgLMi4udDQudjEub3Jk",
            "ZXJyb3V0aW5nLk9wZW5Qb3NpdGlvbldpdGhTdGF0dXNSZXF1ZXN0SAASQwoP",
            "c3Vic2NyaWJlRGV0T3JkZXIYGiABKAsyKC50NC52MS5vcmRlcnJvdXRpbmcu",
            "U3Vic2NyaWJlRGV0T3JkZXJSZXF1ZXN0SAASOQoKZGV0T3JkZXJzGBsgASgL",
            "MiMudDQudjEub3JkZXJyb3V0aW5nLkdldERldGFpbGVkT3JkZXJzSAASRgoN",
            "Y2FsY3VsYXRvckRhdGEYHCABKAsyLS50NC52MS5vcmRlcnJvdXRpbmcuU3Vi",
            "c2NyaWJlQ2FsY3VsYXRvckRhdGFSZXF1ZXN0SAASbwoTZ2V0UG9zaXRpb25G",
            "cm9tUXVvdGUYHSABKAsyMC50NC52MS5vcmRlcnJvdXRpbmcuUnVuT3Blbldp",
            "dGhDYWxjdWxhdG9yUG9zaXRpb25SZXF1ZXN0SAASMwoKc3BlY2lhbEpzb24Y",
            "HiABKAsyHS50NC52MS5tYXJrZXQuU2VydmljZUpzb25SZXF1ZXN0SEASOgoO",
            "cXVvdGVMZXZlbFBhY2sYHyABKAsyIC50NC52MS5tYXJrZXQuU2VydmljZVJl",
            "cXVlc3RIQBI2CgR3b3JsZBggIAEoCzImLnQ0LnYxLm1hcmtldC5Mb2FkV29y",
            "bGRNb2RlbHNSZXF1ZXN0SEBCCQoHY29udGVudCKBBAoNU2VydmVyTWVzc2Fn",
            "ZRIMCgRUeXBlGAYgASgFEjkKBWF1dGhzGA4gASgLMiguVDQudjEuYXV0aC5B",
            "dXRoZW50aWNhdGlvblN0YXRlRnJvbVNlcnZlckgAEkIKCHJlZ2lzdGVyGA8g",
            "ASgLMi4uVDQudjEuYXV0aC5SZWdpc3RlckNsaWVudEluc3RhbmNlUmVzcG9u",
            "c2VIABI8CgV1cGRhdGUYAyABKAsyKy5UNC52MS5hdXRoLkNsaWVudEF1dGhD",
            "aGFsbGVuZ2VGaWVsZHNVcGRhdGVIABIwCgJvbRgQIAEoCzIiLlQ0LnYxLmF1",
            "dGguTG9nb3V0Q2hhbmdlTm90aWZpY2F0aW9uSABCEwoRc2ltcGxlX3Jlc3Bv",
            "bnNlX2RhdGEiSAoJSGVhcnRiZWF0EhwKFGNsaWVudFNlbnRUaW1lc3RhbXBN",
            "cxgBIAEoAxIcChRzZXJ2ZXJTZW50VGltZXN0YW1wTXMYAiABKAViBnByb3Rv",
            "Mw=="));
      // Each name array lists generated property names in the order the message declares its
      // fields. "Content" names the oneof that ClientMessage and ServerMessage expose, while
      // Heartbeat passes null for oneofs and has the single property ClientSentTimestampMs. The
      // two leading nulls on the outer type info mean the file registers no top-level enums or
      // extensions.
      descriptor = pbr::FileDescriptor.FromGeneratedCode(descriptorData,
          new pbr::FileDescriptor[] { global::T4Proto.V1.Auth.AuthReflection.Descriptor, global::T4Proto.V1.Market.MarketReflection.Descriptor, global::T4Proto.V1.Account.AccountReflection.Descriptor, global::T4Proto.V1.Orderrouting.OrderroutingReflection.Descriptor, },
          new pbr::GeneratedClrTypeInfo(null, null, new pbr::GeneratedClrTypeInfo[] {
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Service.ClientMessage), global::T4Proto.V1.Service.ClientMessage.Parser, new[]{ "Type", "Auths", "Register", "Disable", "SetRegion", "Om", "Test", "UpdateFields", "Response", "Windows" }, new[]{ "Content" }, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Service.ServerMessage), global::T4Proto.V1.Service.ServerMessage.Parser, new[]{ "Type", "Auths", "Register", "Update", "Om", "Positions", "PositionClosed", "OrderAnswer", "Orders", "Platforms", "Quotes", "ChartData", "Calc", "Indicators", "ClosedOrdersTrading", "Balances", "Test", "SymbolInfo", "SettingShortName", "SpecialJson", "WatchList", "QuoteLevelPack", "Windows", "AffiliationUrl", "AvtPromoString", "UserAccounts", "FullAccountDetails", "OrdersUpdate", "Q" }, new[]{ "Content" }, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Service.Heartbeat), global::T4Proto.V1.Service.Heartbeat.Parser, new[]{ "ClientSentTimestampMs" }, null, null, null, null)
          }));
    }
    #endregion
  }
}

#endregion Designer generated code
