// A queued deposit (see 낒냯).
namespace 낒;

internal sealed class 낒냤 : 낒냯
{
}
