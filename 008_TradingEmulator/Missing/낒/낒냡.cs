// A queued withdrawal (see 낒냯).
namespace 낒;

internal sealed class 낒냡 : 낒냯
{
}
