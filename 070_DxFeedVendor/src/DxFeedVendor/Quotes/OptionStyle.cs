namespace DxFeedVendor.Quotes {
    using System.Runtime.Serialization;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Converters;

    /// <summary>
    /// The EnumMember values are the text written and read for each member when serialized as
    /// strings, so renaming a member does not change that text.
    /// </summary>
    internal enum OptionStyle {
        [EnumMember(Value = "Unknown")]
        Unknown,
        [EnumMember(Value = "European")] // European type of option
        European,
        [EnumMember(Value = "American")] // American type of option
        American
    }
}
