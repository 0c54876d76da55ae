// Chart leftovers: the hidden holder of the settings screen's CSS class names that the drawing level
// editor (src/_/FibonacciViewController.cs) hides its custom style rows with (a marker).
namespace 넎
{
    internal static class HtmlHelper
    {
        public const string HiddenClassName = "{HtmlHelper.HiddenClassName}";
    }
}
