/*
 * A user trade whose IsMarginTrade reports false, as the base does.
 */
namespace 냶
{
	internal class SpotUserTrade : UserTrade
	{
		internal override bool IsMarginTrade => false;
	}
}
