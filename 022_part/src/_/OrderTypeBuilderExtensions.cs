namespace 낙;

internal static class OrderTypeBuilderExtensions
{
	public static BinanceVendorServices BuildAll(this VendorBuilder builder)
	{
		// The order of these calls is the order in which the builder registers its parts.
		return builder.낿().낒().낭().넌()
			.냶()
			.냎()
			.낰()
			.낣()
			.냯()
			.냬()
			.납()
			.낷()
			.냂()
			.낤()
			.냭()
			.너();
	}
}
