#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::System.Collections.Generic;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Orderrouting {

  /// <summary>Holder for reflection information of the order routing messages</summary>
  public static class OrderroutingReflection {
    #region Descriptor
    /// <summary>File descriptor for the order routing messages</summary>
    public static pbr::FileDescriptor Descriptor {
      // The static constructor always runs before this getter's first use, so callers get a built
      // descriptor. If that constructor threw, every access here throws
      // TypeInitializationException instead.
      get { return descriptor; }
    }
    /// <summary>
    /// Written only by the static constructor, once per application domain. Everything else reads
    /// it through the Descriptor property.
    /// </summary>
    private static pbr::FileDescriptor descriptor;

    /// <summary>
    /// The runtime runs this once, under its own lock, before any static member is first used. The
    /// steps must stay in order: decode the bytes, then build the descriptor from them. Reading
    /// each dependency's Descriptor property runs that class's own static setup first, so those
    /// descriptors exist before this one is linked to them.
    /// </summary>
    static OrderroutingReflection() {
      // The base64 text is split into many literals, which string.Concat joins back into one
      // string before decoding. The decoded bytes are a serialized protobuf file descriptor. If
      // the text is not valid base64, Convert.FromBase64String throws FormatException. That
      // exception surfaces as TypeInitializationException on first access.
      byte[] descriptorData = global::System.Convert.FromBase64String(
          string.Concat(
            "Ci5WMS9vcmRlcnJvdXRpbmcvT3JkZXJyb3V0aW5nLnByb3RvEg9UNFByb3Rv",
            "LlYxLk9yZGVycm91dGluZxoLRW52ZWxvcGUucHJvdG8aD1YxL2NvbW1vbi9F",
            "bnVtcy5wcm90bxoXVjEvY29tbW9uL1ByaWNlLnByb3RvIoMCCg1PcmRlckFj",
            "dGl2YXRpb24SEAoIRW52ZWxvcGUYASABKAkSFwoPQWNjb3VudE51bWJlckhh",
            "c2gYAiABKA0SFAoMSWRlbnRpZmllckJpbhgDIAEoBRISCgpSZXF1ZXN0VHlw",
            "ZRgEIAEoCRIRCglSZXF1ZXN0SWQYBSABKAkSQAoOUmVxdWVzdFN1Y2Nlc3MY",
            "BiABKA4yKC5UNFByb3RvLlYxLk9yZGVycm91dGluZy5SZXF1ZXN0U3VjY2Vz",
            "cxImCgxFcnJvck1lc3NhZ2UYByABKA4yEC5UNFByb3RvLlYxLkVycm9yEhQK",
            "DENsaWVudE9yZGVySWQYCCABKA0SFAoMU2Vzc2lvbklkaGFzaBgJIAEoDRIc",
            "ChRTZXNzaW9uU2VxdWVuY2VOdW1iZXIYCiABKA0SEAoIVGltZVN0YW1wGAsg",
            "ASgJIr0BCgtPcmRlclN1Ym1pdBIQCghFbnZlbG9wZRgBIAEoCRJAChNPcGVy",
            "YXRpb25UZWNobmlxdWUYAiABKA4yIy5UNFByb3RvLlYxLkNvbW1vbi5PcGVy",
            "YXRpb25UZWNobmlxdWUSGgoSQ3JlYXRlU3luY2hyb25Pcmib","USGwoTQ3Jl",
            "YXRlQXN5bmNocm9uT3JkZXIY5gcaSwoFT3JkZXISDQoFTGVncyhUEkAKE09w",
            "ZXJhdGlvblRlY2huaXF1ZRgIIAEoDjIjLlQ0UHJvdG8uVjEuQ29tbW9uLk9w",
            "ZXJhdGlvblRlY2huaXF1ZSK2AQoLT3JkZXJSZXZpc2USEAoIRW52ZWxvcGUY",
            "ASABKAkSQAoTT3BlcmF0aW9uVGVjaG5pcXVlGAIgASgOMiMuVDRQcm90by5W",
            "MS5Db21tb24uT3BlcmF0aW9uVGVjaG5pcXVlGh4KBlJldmlzZRIUCgxBbW91",
            "bnREZWx0YXMYDSABKAMiqAEKCU9yZGVyUHVsbBIQCghFbnZlbG9wZRgBIAEo",
            "CRJAChNPcGVyYXRpb25UZWNobmlxdWUYAiABKA4yIy5UNFByb3RvLlYxLkNv",
            "bW1vbi5PcGVyYXRpb25UZWNobmlxdWUaLQoEUHVsbBIQCghFbnZlbG9wZRgK",
            "IAEoCRITCgtFbnZlbG9wZXNJZBgMIAEoCSKoAQoJQ3JlYXRlVURTEhoKE0Ny",
            "ZWF0ZUFzeW5jaHJvbk9yZGVyGOYHEDEKE09wZXJhdGlvblRlY2huaXF1ZRgC",
            "IAEoDjIjLlQ0UHJvdG8uVjEuQ29tbW9uLk9wZXJhdGlvblRlY2huaXF1ZRpf",
            "CgNMZWcSDAoETGVnSRgBIAEoBRINCgVQdXRPchgCIAEoCBIOCghSYXRpb0xl",
            "ZxgDIAEoBRISCgpBbW91bnRMZWdzGAQgASgFEhMKC1N0cnVjdHVyZUJpbhgF",
            "IAEoBSKoAgoRT3JkZXJVcGRhdGVGYWlsZWQSEAoIRW52ZWxvcGUYASABKAkS",
            "QAoTT3BlcmF0aW9uVGVjaG5pcXVlGAIgASgOMiMuVDRQcm90by5WMS5Db21t",
            "b24uT3BlcmF0aW9uVGVjaG5pcXVlEhQKDEV4Y2hhbmdlRXJyABggASgNEhIK",
            "CkJyb2tlckVycnMYGSABKAkSEwoLRXh0ZXJuYWxFcnIYGiABKAkSDwoHRXJy",
            "Q29kZRgbIAEoDRIUCgxDbGllbnRPcmRlcklkGAMgASgNEjAKBEVycnMYBCAD",
            "KAsyIi5UNFByb3RvLlYxLk9yZGVycm91dGluZy5PcmRlckVyckoECAUQBiKz",
            "CQoPT3JkZXJVcGRhdGVTdGF0dXMSEAoIRW52ZWxvcGUYASABKAkSQAoTT3Bl",
            "cmF0aW9uVGVjaG5pcXVlGAIgASgOMiMuVDRQcm90by5WMS5Db21tb24uT3Bl",
            "cmF0aW9uVGVjaG5pcXVlEiQKHFByb3ZpZGVyT3JwTnVtYmVyZGVwcmVjYXRl",
            "ZBgFIAEoCRIUCgxFeGNoYW5nZUVycnMYGCABKA0SEgoKQnJva2VyRXJycxgZ",
            "IAEoCRITCgtFeHRlcm5hbEVycnMYGiABKAkSEwoLTGFzdFN0YXR1c1MYISAB",
            "KAkSFwoPTGFzdFN0YXR1c01lc3NhZ2UYIiABKAkSEwoLQ2hhbmdlUmVhc29u",
            "GCMgASgJEhAKCE9yZGVyTnVtGAogASgJEhQKDFByaW54Q2xPcmRJZBgLIAEo",
            "BRIUCgxUcmFpbGluZ0RhdGEYDyABKAkSCAoAGB0gASgJEgwKBFNpZGUYESAB",
            "KAUSEAoIUXVhbnRpdHkYEiABKBASCwoDTGVmGBMgASgFEggKAFgYNSABKAUS",
            "CAoAWRiHASABKAUSCAoAWhiIASABKAUSFAoMUXVhbnRpdHlSZW1haW4YFCAB",
            "KAQSEAoITG92UHJpY2UYFiABKAkSEwoLTGltaXROckxldmVsGCcgASgJEhMK",
            "C0xvdnN0UHJpY2VTGCkgASgJEhQKDFNob3J0UXRNaW51cxgYIAEoBRIoCgxM",
            "YXN0QmlkUHJpY2UYOSABKAsyEi5UNFByb3RvLlYxLkNvbW1vbhIoCgxMYXN0",
            "QXNrUHJpY2UYOiABKAsyEi5UNFByb3RvLlYxLkNvbW1vbhIpCgxCb29rQmlk",
            "UHJpY2UYLSABKAsyEi5UNFByb3RvLlYxLkNvbW1vbjoCGAESKQoMQm9va0Fz",
            "a1ByaWNlGC4gASgLMhIuVDRQcm90by5WMS5Db21tb25CAhgBEikKDEJpZFBy",
            "aWNlTWtyZxgyIAEoCzISLlQ0UHJvdG8uVjEuQ29tbW9uEikKDEFza1ByaWNl",
            "TWtyZxgzIAEoCzISLlQ0UHJvdG8uVjEuQ29tbW9uEhAKCExhc3RUcmFkZUEY",
            "MyABKAUSEAoITGFzdFRyYWRlQhg0IAEoBRI/CgxDb21tb25Ab3BhcXVlGDUg",
            "ASgLMikuVDRQcm90by5WMS5PcmRlcnJvdXRpbmcuT3BhcXVlVmFsdWVDb3Vu",
            "dBIOCgZBY3RpdmUYLyABKAgSEQoJSXNNb2RpZmllZBgwIAEoCBIUCgxTdHJh",
            "dGVneU5hbWUYPyABKAkSEwoLVHJhaWxpbmdUeXBlGD4gASgGEhQKDE9yZGVy",
            "SW5pdGlhdG9yGCIgASgNEiYKDENyZWF0ZVN0YXR1cxgOIAEoDjIQLlQ0UHJv",
            "dG8uVjEuRXJyb3ISHgoWQ3JlYXRlRXhjaGFuZ2VTZXNzaW9uSWQYCSABKAgS",
            "FAoMTGltaXRDaGFuZ2VkGDIgASgIEhYKDlNMVG9OZXh0TGV2ZWxMTxgqIAEo",
            "CBIxCgVDbG9zZRgoIAEoDjIiLlQ0UHJvdG8uVjEuQ2xvc2VMaW1pdFJhc2lu",
            "Z01vZGUSEwoLQWN0aXZhdGVkQnkYFyABKAUSGAoQVHJhaWxpbmdWYWx1ZUJh",
            "c2UYHSABKARCAigBEhUKC1VzaW5nVHJhZGVzGB4gASgIEhUKC0lzU3ludGhl",
            "dGljGCYgASgIEhEKCUlnbm9yZVJpc2sYHyABKAgSDwoHSWdub3JlTU0YICAB",
            "KAgSGAoQQ3JlYXRlVW5kZXJseWluZxgpIAEoCBIRCglPbkJhY2tHcm91bmQY",
            "JSABKAgSMAoFT3B0aW9uGDMgASgDMiEuVDRQcm90by5WMS5PcmRlcnJvdXRp",
            "bmcuT3B0aW9uEhEKCUltcGxpZWRJdlitBRIJCgFBGDQgASgFEgoKAkExGDkg",
            "ASgFEgkKAUQYPSABKAUSDgoGSXNJdnJUEIkCEgkKAUcYPiABKAUSCwoDSXZy",
            "GBMgASgFEg4KBkxhc3RMZWcYGiABKAUSCgoCTTEYLiABKAUSCgoCTTIYLyAB",
            "KAUSCwoDTTMYMCABKAUSCAoAWRgsIAEoBRIbChNFeHRCb29sQ3VzdG9tRmll",
            "bGRzGIoCIAEoCRIQCgdDb3ZlcmVkGCUgASgIEg8KBkNhcExpbUyeBiABKAYS",
            "EAoHQ2FwU3RvcFKfBiABKAYSGQoRSG9nQ2hhcmdlc0VxdWl0eRitCSABKAgS",
            "FgoOSG9nQ2hhcmdlc0NhbGMYrgkgASgFEhUKC1BhcmVudE9yZGVyGCcgASgD",
            "EhYKDkxheWVyU2NhbGVDb3VudBgoIAEoBSyRAQoRT3JkZXJVcGRhdGVUcmFk",
            "ZRIQCghFbnZlbG9wZRgBIAEoCRINCglEZWFsSWRoYXNoGAIgASgNEkAKE09w",
            "ZXJhdGlvblRlY2huaXF1ZRgDIAEoDjIjLlQ0UHJvdG8uVjEuQ29tbW9uLk9w",
            "ZXJhdGlvblRlY2huaXF1ZRIjChtQcm92aWRlck9ycE51bWJlcmRlcHJlY2F0",
            "ZWQYBCABKAli0QcKEE9yZGVyVXBkYXRlVHJhZGVMZWcSEAoIRW52ZWxvcGUY",
            "ASABKAkSDQoJRGVhbElkaGFzaBgCIAEoDRIuChJEZWFsTGVnUXVhbnRpdGlk",
            "aGFzaBgDIAEoDRJAChNPcGVyYXRpb25UZWNobmlxdWUYBCABKA4yIy5UNFBy",
            "b3RvLlYxLkNvbW1vbi5PcGVyYXRpb25UZWNobmlxdWUSIwobUHJvdmlkZXJP",
            "cnBOdW1iZXJkZXByZWNhdGVkGAYgASgJElIKD0V4Y2hhbmdlVHJhZGVJZBgH",
            "IAEoCzI5LlQ0UHJvdG8uVjEuT3JkZXJyb3V0aW5nLk9yZGVyVXBkYXRlVHJh",
            "ZGVMZWcuVHlwZXMuRXhjaGFuZ2VUcmFkZUlkEjkKEVRyYWRlQWNjb3VudERl",
            "dGFpbHMYCCABKAsyHi5UNFByb3RvLlYxLlRyYWRlQWNjb3VudERldGFpbHMS",
            "NwoHVHJhZGVzTxgJIAEoCzImLlQ0UHJvdG8uVjEuT3JkZXJyb3V0aW5nLk9w",
            "YXF1ZVZhbHVlQ291bnQSEwoLVHJhY2VJZGhhc2gYCiABKA0SIAoYU2Vzc2lv",
            "blNlcXVlbmNlTnVtYmVyaGFzaBgLIAEoDRIlCh1DYXRhbG9nU2Vzc2lvblNl",
            "cXVlbmNlTnVtYmVyGA4gASgJElsKFkV4Y2hhbmdlVHJhZGVEZXRhaWxzQ291",
            "bnQYDyADKAsyOy5UNFByb3RvLlYxLk9yZGVycm91dGluZy5PcmRlclVwZGF0",
            "ZVRyYWRlTGVnLlR5cGVzLkV4Y2hhbmdlVHJhZGVEZXRhaWxzElMKEkJyb2tl",
            "clRyYWRlRGV0YWlsc0NvdW50GBAgAygLMjcuVDRQcm90by5WMS5PcmRlcnJv",
            "dXRpbmcuT3JkZXJVcGRhdGVUcmFkZUxlZy5UeXBlcy5Ccm9rZXJUcmFkZURl",
            "dGFpbHMasgMKBVR5cGVzEmwKD0V4Y2hhbmdlVHJhZGVJZBgBIAEoCzI5LlQ0",
            "UHJvdG8uVjEuT3JkZXJyb3V0aW5nLk9yZGVyVXBkYXRlVHJhZGVMZWcuVHlw",
            "ZXMuRXhjaGFuZ2VUcmFkZUlkGUQ4ARJwChFFeGNoYW5nZVRyYWRlRGV0YWls",
            "cxgCIAEoCzI1LlQ0UHJvdG8uVjEuT3JkZXJyb3V0aW5nLk9yZGVyVXBkYXRl",
            "VHJhZGVMZWcuVHlwZXMuVHJhZGVEZXRhaWxzGUL4AQoJVHJhZGVEZXRhaWwS",
            "NwoHVHJhZGVzTxgBIAEoCzImLlQ0UHJvdG8uVjEuT3JkZXJyb3V0aW5nLk9w",
            "YXF1ZVZhbHVlQ291bnQSQAoQVHJhZGVRdWFudGl0eURlYWwYAiABKAsyJi5U",
            "NFByb3RvLlYxLk9yZGVycm91dGluZy5PcGFxdWVWYWx1ZUNvdW50EiMKG1By",
            "b3ZpZGVyT3JwTnVtYmVyZGVwcmVjYXRlZBgpIAEoCRIhChlUcmFkZVByaWNl",
            "QXRNYXJrZXRJbkRlYWwYKiABKAQSMQoFU2xpY2VTGCogASgLMiIuVDRQcm90",
            "by5WMS5Db21tb24uU2xpY2VUaW1lc3RhbXBTGdsCChFCcm9rZXJUcmFkZURl",
            "dGFpbHMyOAoIQmFzZUFzc2V0EgkKAUwYASABKAUSDgoGUXVhbnR5GAIgASgE",
            "OgEwEjgKCFRyYWRlQXNzZXQSCQoBTBgDIAEoBRIOCgZRdWFudHkYBCABKAU6",
            "OBVENODgoGUHJpY2ViGAUgASgFEg4KBlByaWNlcxgGIAEoBRIuChpSZWxhdGVk",
            "VHJhZGVEZXRhaWxzRGVhbElkaGFzaBgHIAEoDRIuChpSZWxhdGVkVHJhZGVE",
            "ZXRhaWxzTGVnSWRoYXNoGAggASgNEjEKBVNsaWNlUxgqIAEoCzIiLlQ0UHJv",
            "dG8uVjEuQ29tbW9uLlNsaWNlVGltZXN0YW1wU0IILQoKX1F1YW50aXR5U2Ic",
            "Ch1Pcmlnb3RvLlY0LlByaXZhdGUub3JkZXJyb3V0aW5nqgIfVDRQcm90by5W",
            "MS5Pcmlnb3RvLlY0LlByaXZhdGVLAjgBKMwSUgbQDxDgDyCAcCLWCAoJT3Jk",
            "ZXJQdWxsEhAKCEVudmVsb3BlGAEgASgJEkAKE09wZXJhdGlvblRlY2huaXF1",
            "ZRgCIAEoDjIjLlQ0UHJvdG8uVjEuQ29tbW9uLk9wZXJhdGlvblRlY2huaXF1",
            "ZRIUCgxFbnZlbG9wZXNJZBgDIAEoDRIQCghQb3NpdGlvbhgEIAEoCRIZChFU",
            "cmFkZUFjY291bnROdW1iZXIYBSABKAkSDwoHUGFnaW5nSWQYBiABKAkSDwoH",
            "Q29udmVydBgHIAEoCBJBChZJbm5vZGVTdGF0dXNTeW5jaHJvbml6ZRgIIAEo",
            "CzIhLlQ0UHJvdG8uVjEuT3JkZXJyb3V0aW5nLkludW5pdBJECgtTeW5jUGFn",
            "aW5nEgkKAUkYCSABKAUSCQoBVBgKIAEoBUL4AQoRT3JkZXJVcGRhdGVNdWx0",
            "aUxlZxI9Cgtab29tTGV2ZWxzGAEgASgOMigudDRwcm90by5WMS5PcmRlcnJv",
            "dXRpbmcuWm9vbUxldmVsVmFsdWVzSIECiAEBEikKDlByb3ZpZGVyTHNFbnVt",
            "dBgJIAEoDjIMLlQ0UHJvdG8uVjEuTHNCDwoNX1pvb21MZXZlbHNfEhEKD19Q",
            "cm92aWRlckxzRW51bSK8AgoTT3JkZXJVcGRhdGVNdWx0aUxlZxI3CgtBc3pC",
            "Ym9va0JpZBgBIAEoCzIiLlQ0UHJvdG8uVjEuT3JkZXJyb3V0aW5nLlByaWNl",
            "EjcKC0F6Qm9va0Fzaxv8ASABKAsyIi5UNFByb3RvLlYxLk9yZGVycm91dGlu",
            "Zy5QcmljZRI0CgtMb3ZQcmljZUhpc3QYAyABKAsyHy5UNFByb3RvLlYxLk9y",
            "ZGVycm91dGluZy5MT1ZUEgwKCkFzekxwVHlwZXMSDAoILm9yZGVycGMaA3Bj",
            "ZxITCg9fUHJvdmlkZXJMc0VudW1CFgoUX1JhdGlvUXVhbnRpdHlEZW5vbSIz",
            "ChtPcmRlclVwZGF0ZUFjY291bnRLZXlWYWx1ZXMSFAoMLkNhbGNQb3NpdGlv",
            "bhgBIAEoBSLOAQoXT3JkZXJVcGRhdGVLZXlQZXJmb3JtYW5jZRIQCghOZXR3",
            "b3JrSWQYASABKA0SEwoLVHJhbnNhY3Rpb24YAiABKA0SFQoNU2lnbmFsUmVh",
            "ZExvb3AYAyABKA0SHAoUU2lnbmFsQ29ubmVjdENhbGxiYWNrGAQgASgNEicK",
            "IFNpZ25hbFRyYW5zYWN0aW9uQmVnaW5PcGVyYXRpb24YBSABKA0SCwoDSW5u",
            "GAYgASgNEgwKBE91dG4YByABKA0iRAoZT3JkZXJVcGRhdGVQb2xpY3lUcmln",
            "Z2VyEhQKDHRyaWdnZXIuSW5uZXIYAyABKAkSEwoLdHJpZ2dlci5Pb3JkZXIg",
            "FAoSQ3JlYXRlVURTUmVzcG9uc2USEAoIRW52ZWxvcGUYASABKAkSGwoTQ3Jl",
            "YXRlQXN5bmNocm9uT3JkZXIYAiABKAgSGAoQTprqAhNWNFByb3RvLlYxLk9y",
            "ZGVycm91dGluZ2IGcHJvdG8z"));
      // FromGeneratedCode takes three things: the descriptor bytes, the three dependency
      // descriptors (Timestamp, Enums and Price) and the type tree. The outer GeneratedClrTypeInfo
      // passes null, null, meaning no file-level enums or extensions. Its list is matched by
      // position to the file's messages, so entries must follow the descriptor's message order.
      // Each entry holds the class, its static Parser, property names in field order, oneof names,
      // nested enums, extensions and nested messages. For example, OrderPull's nested Pull lists
      // OrderId and ClientTag as properties and ClientTag as its one oneof. A null nested entry
      // leaves that nested message without its own class.
      descriptor = pbr::FileDescriptor.FromGeneratedCode(descriptorData,
          new pbr::FileDescriptor[] { global::Google.Protobuf.WellKnownTypes.TimestampReflection.Descriptor, global::T4Proto.V1.Common.EnumsReflection.Descriptor, global::T4Proto.V1.Common.PriceReflection.Descriptor, },
          new pbr::GeneratedClrTypeInfo(null, null, new pbr::GeneratedClrTypeInfo[] {
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderActivation), global::T4Proto.V1.Orderrouting.OrderActivation.Parser, new[]{ "Identifier", "AccountNumberHash", "IdentifierBin", "RequestType", "RequestId", "RequestSuccess", "ErrorMessage", "ClientOrderId", "SessionIdhash", "SessionSequenceNumber", "TimeStamp", "Version" }, new[]{ "Identifier", "AccountNumberHash", "IdentifierBin", "RequestType", "RequestId", "RequestSuccess", "ErrorMessage", "ClientOrderId", "SessionIdhash", "SessionSequenceNumber", "TimeStamp", "Version" }, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderSubmit), global::T4Proto.V1.Orderrouting.OrderSubmit.Parser, new[]{ "Envelope", "OperationTechnique", "AccountId", "CreateSynchronOrder", "TraderId", "CreateAsynchronOrder" }, new[]{ "Envelope" }, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderSubmit.Types.Order), global::T4Proto.V1.Orderrouting.OrderSubmit.Types.Order.Parser, new[]{ "Isin", "Side", "Quantity", "SessionIdhash", "LimitPrice", "StopPrice", "TrailingDistance", "ActivationTime", "ExpiryTime", "ClientTag", "PriceType", "TimeInForce" }, new[]{ "LimitPrice", "StopPrice", "TrailingDistance", "ActivationTime", "ExpiryTime", "ClientTag", "PriceType", "TimeInForce" }, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderRevise), global::T4Proto.V1.Orderrouting.OrderRevise.Parser, new[]{ "Envelope", "OperationTechnique", "AccountId", "TraderId", "Revises" }, null, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderRevise.Types.Revise), global::T4Proto.V1.Orderrouting.OrderRevise.Types.Revise.Parser, new[]{ "OrderId", "SessionIdhash", "LimitPrice", "StopPrice", "TrailingDistance", "ActivationTime", "AmountDeltas", "ClientTag", "TimeInForce" }, new[]{ "SessionIdhash", "LimitPrice", "StopPrice", "TrailingDistance", "ActivationTime", "AmountDeltas", "ClientTag", "TimeInForce" }, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderPull), global::T4Proto.V1.Orderrouting.OrderPull.Parser, new[]{ "Envelope", "OperationTechnique", "AccountId", "TraderId", "Pulls" }, null, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderPull.Types.Pull), global::T4Proto.V1.Orderrouting.OrderPull.Types.Pull.Parser, new[]{ "OrderId", "ClientTag" }, new[]{ "ClientTag" }, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.CreateUDS), global::T4Proto.V1.Orderrouting.CreateUDS.Parser, new[]{ "UdsCount", "Envelope", "OperationTechnique", "OrderType", "FrontMonth" }, null, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.CreateUDS.Types.Leg), global::T4Proto.V1.Orderrouting.CreateUDS.Types.Leg.Parser, new[]{ "LegId", "PutOrCall", "AccountId", "Isin", "SessionIdhash", "ClientOrderId", "RatioLeg" }, null, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderUpdateFailed), global::T4Proto.V1.Orderrouting.OrderUpdateFailed.Parser, new[]{ "OrderId", "OperationTechnique", "AccountId", "ExchangeErr", "BrokerErrs", "ExternalErr", "ErrCode", "ClientRequestId", "Errs", "ErrText", "DealIdhash" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderUpdateStatus), global::T4Proto.V1.Orderrouting.OrderUpdateStatus.Parser, new[]{ "OrderId", "OperationTechnique", "AccountId", "ExchangeErr", "BrokerErrs", "ExternalErr", "ErrCode", "ClientRequestId", "Errs", "LastStatus", "LastStatusMessage", "ChangeReason", "OrderNum", "Side", "Quantity", "QuantityRemain", "TrailingData", "PriceType", "AmountDeltas", "LovPrice", "Envelope", "LastBidPrice", "LastAskPrice", "BookBidPrice", "BookAskPrice", "BidPriceMkrg", "AskPriceMkrg", "LastTradeA", "LastTradeB", "CommonOpaque", "Active", "IsModified", "ClientTag", "ErrText", "StrategyName", "TrailingType", "OrderInitiator", "CreateStatus", "CreateExchangeSessionId", "StopPrice", "DealIdhash", "LimitChanged", "SLToNextLevelLO", "Close", "ActivatedBy" }, null, null, null, new pbr::GeneratedClrTypeInfo[] { null }),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderUpdateTrade), global::T4Proto.V1.Orderrouting.OrderUpdateTrade.Parser, new[]{ "OrderId", "OperationTechnique", "AccountId", "ExchangeErr", "BrokerErrs", "ExternalErr", "ErrCode", "ClientRequestId", "Errs", "ProviderOrpNumberdeprecated", "QuantityRemain", "SessionIdhash", "ClientOrderId", "TradeId", "TradeDealQd", "TradeTime", "MarketSideWhenTraded", "TradeSessionId", "DealIdhash" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderUpdateTradeLeg), global::T4Proto.V1.Orderrouting.OrderUpdateTradeLeg.Parser, new[]{ "OrderId", "OperationTechnique", "AccountId", "ExchangeErr", "BrokerErrs", "ExternalErr", "ErrCode", "ClientRequestId", "Errs", "ExchangeTradeId", "SessionIdhash", "ClientOrderId", "TradeDealQd", "TradeTime", "MarketSideWhenTraded", "TradeId", "TradeSessionId", "DealIdhash" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderUpdate), global::T4Proto.V1.Orderrouting.OrderUpdate.Parser, new[]{ "OrderId", "OperationTechnique", "AccountId", "ExchangeErr", "BrokerErrs", "ExternalErr", "ErrCode", "ClientRequestId", "Errs", "LastStatus", "Identifier", "TradeSessionId", "LegId", "OrderInitiator", "TrailingData", "CreateStatus", "Envelope", "LastBidPrice", "LastAskPrice", "BookBidPrice", "BookAskPrice", "BidPriceMkrg", "Isin", "Side", "Quantity", "LastStatusMessage", "ChangeReason", "OrderNum", "LastTradeB", "CommonOpaque", "Active", "Oqd", "Quantitilef", "Disclosedloqd", "Dislosedqd", "Iamdayonly", "Amendloqd", "Amendqd", "PrevloqdA", "PrevloqdB", "PrevqdA", "PrevqdB", "Loqd", "Qd", "Amd", "Ord", "ClientTag", "ProviderOrpNumberdeprecated", "QuantityRemain", "Amoqd", "AmountDeltas", "Amlo", "Amendtime", "CreateSynchronOrder", "TrailingValueBase", "PriceType", "UsingTrades", "LovPrice", "IsModified", "AskPriceMkrg", "LastTradeA", "IsSynthetic", "IgnoreRisk", "Close", "IgnoreMM", "ErrText", "StrategyName", "CreateUnderlying", "TrailingType", "DealIdhash", "CreateExchangeSessionId", "StopPrice", "LimitChanged", "SLToNextLevelLO", "OnBackGround", "ActivatedBy", "ParentOrder", "LayerScaleCount" }, null, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderUpdate.Types.Trade), global::T4Proto.V1.Orderrouting.OrderUpdate.Types.Trade.Parser, new[]{ "DealIdhash", "SessionIdhash", "ClientOrderId", "TradeId", "ExchangeErr", "TradeDealQd", "BrokerErrs", "TradeTime", "MarketSideWhenTraded", "TradeSessionId" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderUpdate.Types.TradeLeg), global::T4Proto.V1.Orderrouting.OrderUpdate.Types.TradeLeg.Parser, new[]{ "DealIdhash", "ExchangeTradeId", "SessionIdhash", "ClientOrderId", "ExchangeErr", "TradeDealQd", "BrokerErrs", "TradeTime", "MarketSideWhenTraded", "TradeId", "TradeSessionId" }, null, null, null, null), null}),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderUpdateMultiMessage), global::T4Proto.V1.Orderrouting.OrderUpdateMultiMessage.Parser, new[]{ "Status", "Trades", "Failed", "TradeLegs", "Multi" }, new[]{ "Message" }, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.OrderUpdateMulti), global::T4Proto.V1.Orderrouting.OrderUpdateMulti.Parser, new[]{ "AccountId", "OperationTechnique", "Leg", "MultiLeg" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Orderrouting.CreateUDSResponse), global::T4Proto.V1.Orderrouting.CreateUDSResponse.Parser, new[]{ "UdsCount", "ClientRequestId", "UdsId", "UdsCountLegs" }, null, null, null, null)
          }));
    }
    #endregion
  }
}

#endregion Designer generated code
