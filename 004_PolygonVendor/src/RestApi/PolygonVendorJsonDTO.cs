/*
 * Public data contracts for symbol listings and news publishers, mapped to the vendor's snake_case
 * JSON keys through their DataMember names.
 */
using PolygonVendor.RestApi;
using System;

using System.Net.Http;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Web;

namespace PolygonVendor.RestApi;

/// <summary>
/// Members missing from a reply keep their defaults: null strings and false for Active. An inactive
/// listing and an absent key therefore look the same.
/// </summary>
[DataContract]
public class PolygonSymbol
{
    [DataMember(Name = "active")]
    public bool Active { get; set; }

    [DataMember(Name = "cik")]
    public string Cik { get; set; }

    [DataMember(Name = "composite_figi")]
    public string CompositeFigi { get; set; }

    [DataMember(Name = "currency_name")]
    public string CurrencyName { get; set; }

    /// <summary>
    /// The contract name is "delisted_utc"; a reply without it leaves
    /// this at DateTime.MinValue under a data contract serializer.
    /// </summary>
    [DataMember(Name = "delisted_utc")]
    public DateTime DelistedUtc { get; set; }

    /// <summary>
    /// Like DelistedUtc, this is a non-nullable DateTime, so an absent key cannot be told apart
    /// from a real minimum value.
    /// </summary>
    [DataMember(Name = "last_updated_utc")]
    public DateTime LastUpdatedUtc { get; set; }

    [DataMember(Name = "locale")]
    public string Locale { get; set; }

    [DataMember(Name = "market")]
    public string Market { get; set; }
    [DataMember(Name = "name")]
    public string Name { get; set; }

    [DataMember(Name = "primary_exchange")]
    public string PrimaryExchange { get; set; }

    [DataMember(Name = "share_class_figi")]
    public string ShareClassFigi { get; set; }

    [DataMember(Name = "ticker")]
    public string Ticker { get; set; }

    [DataMember(Name = "type")]
    public string Type { get; set; }

    [DataMember(Name = "currency_symbol")]
    public string CurrencySymbol { get; set; }

    [DataMember(Name = "base_currency_symbol")]
    public string BaseCurrencySymbol { get; set; }

    [DataMember(Name = "base_currency_name")]
    public string BaseCurrencyName { get; set; }
}

[DataContract]
public class Publisher
{
    /// <summary>
    /// Property names equal the lowercase contract names, so each C# member matches its JSON key
    /// exactly.
    /// </summary>
    [DataMember(Name = "favicon_url")]
    public string favicon_url { get; set; }

    [DataMember(Name = "homepage_url")]
    public string homepage_url { get; set; }

    [DataMember(Name = "logo_url")]
    public string logo_url { get; set; }

    [DataMember(Name = "name")]
    public string name { get; set; }
}
