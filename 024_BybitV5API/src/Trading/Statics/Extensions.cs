namespace BybitV5API.Trading.Statics;
public static partial class Extensions
{
}
