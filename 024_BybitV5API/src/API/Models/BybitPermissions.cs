/*
 * Permissions of an API key grouped by product area, each group a list of permission names. The
 * JSON names are matched in PascalCase exactly as written. A group absent from the response stays
 * null rather than becoming an empty array.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models;

public class BybitPermissions {
  [JsonPropertyName("ContractTrade")]
  public string[]? ContractTrade {get;set;}
  
  [JsonPropertyName("Spot")]
  public string[]? Spot {get;set;}
  
  [JsonPropertyName("Wallet")]
  public string[]? Wallet {get;set;}
  
  [JsonPropertyName("Options")]
  public string[]? Options {get;set;}
  
  [JsonPropertyName("Derivatives")]
  public string[]? Derivatives {get;set;}
  
  [JsonPropertyName("CopyTrading")]
  public string[]? CopyTrading {get;set;}
  
  [JsonPropertyName("BlockTrade")]
  public string[]? BlockTrade {get;set;}
  
  [JsonPropertyName("Exchange")]
  public string[]? Exchange {get;set;}
  
  [JsonPropertyName("NFT")]
  public string[]? NFT {get;set;}
}
