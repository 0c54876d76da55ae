namespace 낙;

/// <summary>The leverage shown with its suffix (BinanceIntValueFormattingDescription of src/_/BinanceVendor.cs) under its hidden name.</summary>
internal class 낙냺(int value) : BinanceIntValueFormattingDescription(value);

/// <summary>An order's reduce-only mode as text (BinanceMarginTypeFormattingDescription of src/_/) under its hidden name.</summary>
internal class 낙낳(낙낖 value) : BinanceMarginTypeFormattingDescription(value);
