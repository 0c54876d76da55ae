using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.Linq;
using TradingPlatform.PresentationLayer.Renderers.Table;

// Small pieces the table area uses and nothing defines, written from their callers.
namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    internal static partial class Utils
    {
        /// <summary>A rounded button: filled, bordered, its text centred in the font colour.</summary>
        public static void DrawStringCenterCenter(Graphics g, Rectangle rect, string text, Font font, Brush back, Pen border, Color fontColor, StringFormat format, int radius)
        {
            using (GraphicsPath path = PaintersServices.CommonRenderers.RenderingImplementation.RoundedPath(rect, radius))
            {
                g.FillPath(back, path);
                g.DrawPath(border, path);
            }
            if (!string.IsNullOrEmpty(text))
                using (var brush = new SolidBrush(fontColor))
                    g.DrawString(text, font, brush, rect, format ?? Table.StringFormatCenterCenter);
        }
    }

    public abstract partial class AlertBase
    {
        /// <summary>The alert's id (its UniqueId), as the alerts data names it.</summary>
        public string ID
        {
            get => this.UniqueId;
            set => this.UniqueId = value;
        }

        /// <summary>The table's own filter alert is the one a filter from the alerts data is written into.</summary>
        public bool isTrigger => this.FilterAlert;

        /// <summary>Names of the alert's settings (the same hidden keys its Settings writes).</summary>
        public static class SettingItemNames
        {
            public static string Conditions => g.qf.냣냓();
        }
    }

    /// <summary>Parses a condition's text as a number: current culture first, then invariant; 0 when neither reads it.</summary>
    internal static class DecimalConverter
    {
        public static double Convert(string text)
        {
            if (double.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, out double value))
                return value;
            return double.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, out value) ? value : 0.0;
        }
    }

    internal static class TableExtensions
    {
        /// <summary>The time without its seconds (and below): time conditions compare to the minute.</summary>
        public static DateTime TrimSeconds(this DateTime time) =>
            new DateTime(time.Year, time.Month, time.Day, time.Hour, time.Minute, 0, time.Kind);

        /// <summary>The buffered image is redrawn in the new theme's colours.</summary>
        public static void OnThemeChanged(this BufferedGraphic graphic)
        {
            if (graphic != null)
                graphic.IsDirty = true;
        }
    }
}

namespace TradingPlatform.PresentationLayer.Renderers
{
    /// <summary>The shared painting helpers the scroll bar and the table buttons draw with.</summary>
    public static class PaintersServices
    {
        public static class CommonRenderers
        {
            public static class RenderingImplementation
            {
                public static GraphicsPath RoundedPath(Rectangle rect, int radius)
                {
                    GraphicsPath path = new GraphicsPath();
                    int d = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height));
                    if (d <= 0)
                    {
                        path.AddRectangle(rect);
                        return path;
                    }
                    path.AddArc(rect.X, rect.Y, d, d, 180, 90);
                    path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90);
                    path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90);
                    path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90);
                    path.CloseFigure();
                    return path;
                }

                /// <summary>
                /// Fills a rounded rectangle; a border is drawn with the pen, or with the border colour and width when
                /// no pen is given (a width of 0 or less, or an empty colour, draws none).
                /// </summary>
                public static void DrawRoundRectangle(Graphics gr, Rectangle rect, int radius, float borderWidth, Brush fill, Color borderColor, Pen pen, bool antiAlias)
                {
                    if (rect.Width <= 0 || rect.Height <= 0)
                        return;
                    SmoothingMode mode = gr.SmoothingMode;
                    gr.SmoothingMode = antiAlias ? SmoothingMode.AntiAlias : SmoothingMode.Default;
                    using (GraphicsPath path = RoundedPath(rect, radius))
                    {
                        if (fill != null)
                            gr.FillPath(fill, path);
                        if (pen != null)
                            gr.DrawPath(pen, path);
                        else if (borderWidth > 0 && !borderColor.IsEmpty)
                            using (Pen border = new Pen(borderColor, borderWidth))
                                gr.DrawPath(border, path);
                    }
                    gr.SmoothingMode = mode;
                }
            }
        }
    }

    internal static class ScalingExtensions
    {
        /// <summary>A pixel count as the float the painters take.</summary>
        public static float Q(this int value) => value;
    }
}

namespace TradingPlatform.BusinessLayer.Utils
{
    /// <summary>Colours of a drawn check box: border, fill and check mark.</summary>
    public class CheckBoxRenderResources
    {
        public Color Border { get; }
        public Color Fill { get; }
        public Color Check { get; }

        public CheckBoxRenderResources(Color border, Color fill, Color check)
        {
            Border = border;
            Fill = fill;
            Check = check;
        }
    }

    /// <summary>
    /// Check boxes and shadowed texts of the table (kept in 007: it draws 007's CheckState and TextShadowDirection,
    /// which the core cannot see).
    /// </summary>
    public static class DrawBrushPrimitives
    {
        public static void DrawCheckBox(Graphics gr, Rectangle rect, CheckState state, bool selected, bool hovered, CheckBoxRenderResources resources)
        {
            Color border = hovered ? resources.Check : resources.Border;
            using (var fill = new SolidBrush(resources.Fill))
                gr.FillRectangle(fill, rect);
            using (var pen = new Pen(border))
                gr.DrawRectangle(pen, rect);
            if (state == CheckState.Checked)
            {
                using var pen = new Pen(resources.Check, 2);
                gr.DrawLines(pen, new[]
                {
                    new Point(rect.X + 3, rect.Y + rect.Height / 2),
                    new Point(rect.X + rect.Width / 2 - 1, rect.Bottom - 3),
                    new Point(rect.Right - 3, rect.Y + 3),
                });
            }
            else if (state == CheckState.Indeterminate)
            {
                using var brush = new SolidBrush(resources.Check);
                gr.FillRectangle(brush, rect.X + 3, rect.Y + 3, rect.Width - 5, rect.Height - 5);
            }
        }

        /// <summary>Draws a text, with a one-pixel shadow (in the shadow brush) when one is given.</summary>
        public static void DrawString(Graphics gr, string text, Font font, Brush brush, Brush shadowBrush, Rectangle rect, StringFormat format, TradingPlatform.PresentationLayer.Renderers.TextShadowDirection direction)
        {
            if (shadowBrush != null)
            {
                Rectangle shadow = rect;
                shadow.Offset(1, 1);
                gr.DrawString(text, font, shadowBrush, shadow, format);
            }
            gr.DrawString(text, font, brush, rect, format);
        }
    }
}

namespace TradingPlatform.PresentationLayer.Plugins
{
    public static class EnumerableSingleExtensions
    {
        /// <summary>The only element when there is exactly one; otherwise the default.</summary>
        public static T SingleOrDefaultOnly<T>(this IEnumerable<T> source)
        {
            if (source == null)
                return default;
            using IEnumerator<T> e = source.GetEnumerator();
            if (!e.MoveNext())
                return default;
            T first = e.Current;
            return e.MoveNext() ? default : first;
        }
    }

    public partial class PluginParameters
    {
        /// <summary>The row (or other object) a plugin is opened on.</summary>
        public const string Model = "Model";
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions
{
    /// <summary>The kind of action that runs an algorithm (a table with one enabled keeps its connections).</summary>
    public abstract class AlgoCustomAction : CustomAction
    {
        protected AlgoCustomAction(TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.ICustomActionContext context)
            : base(context)
        { }
    }
}
