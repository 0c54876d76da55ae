/*
 * Converts a System.Drawing color to a WPF media color, copying the alpha, red, green and blue
 * channels unchanged.
 */
namespace WPFCreator;
internal static class SystemDrawingColorExtensions
{
    public static System.Windows.Media.Color ToWpfColor(this System.Drawing.Color c)
    {
        return System.Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B);
    }
}
