/*
 * Feed loading states. None is the first member, so it is the default value.
 */
namespace NewsPanel;

public enum FeedLoadingStaus
{
    None,
    Loading,
    Error
}
