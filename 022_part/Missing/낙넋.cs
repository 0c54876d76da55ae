namespace 낙;

/// <summary>The request of a history load under its hidden name: the load parameters of src/_/BinanceVendor.cs.</summary>
internal sealed class 낙넋 : BinanceHistoryLoadingParameters
{
}
