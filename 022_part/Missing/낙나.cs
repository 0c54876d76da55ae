namespace 낙;

using BinanceVendor.Business;

/// <summary>The margin balance calculator (MarginBalanceCalculator) under the hidden name the margin builder gives it.</summary>
internal sealed class 낙나(VendorCache context, BinanceMaxBorrowableProvider maxBorrowableProvider) : MarginBalanceCalculator(context, maxBorrowableProvider);
