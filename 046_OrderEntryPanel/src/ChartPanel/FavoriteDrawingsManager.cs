/*
 * Keeps one process-wide catalog of chart drawing tools and the user's favorites among them.
 * DrawingsByGroup sorts tool types into named groups and also decides which types may be restored
 * as favorites. FavoriteTools starts with six defaults and changes through AddFavoriteTool,
 * RemoveFavoriteTool or the Settings setter. Settings turns the favorites into integer setting
 * items and back, so they can be saved and reloaded. A private table maps tool types to an icon
 * glyph and an HTML class name, which button views read through GetGlyph and GetClass.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace ChartPanel
{
    /// <summary>
    /// Static, so the favorites list and both events exist once for the whole process, not once per
    /// panel.
    /// </summary>
    internal static class FavoriteDrawingsManager
    {
        /// <summary>
        /// These names are the keys of DrawingsByGroup, so renaming one changes the key any caller
        /// must look up.
        /// </summary>
        private const string GROUP_TREND = "Trend";
        private const string GROUP_GEOMETRY = "Geometry";
        private const string GROUP_FIBONACCI = "Fibonacci";
        private const string GROUP_GANN = "Gann";
        private const string GROUP_PATTERNS = "Patterns";
        private const string GROUP_OTHER = "Other";

        private const string GROUP_VOLUME_ANALYSIS = "Volume Analysis";

        /// <summary>
        /// The Settings setter keeps a restored type only if it is in one of these lists. A type
        /// missing from every list can still be added at runtime through AddFavoriteTool, but it is
        /// dropped on the next reload. The field and its lists are public and mutable, so editing
        /// them also changes what the setter accepts.
        /// </summary>
        public static Dictionary<string, List<DrawingType>> DrawingsByGroup = new Dictionary<string, List<DrawingType>>()
        {
            {
                GROUP_TREND,
                new List<DrawingType>()
                {
                    DrawingType.HorizontalLine,
                    DrawingType.VerticalLine,
                    DrawingType.CrossLine,
                    DrawingType.TrendLine,
                    DrawingType.Angle,
                    DrawingType.PriceChannel,
                    DrawingType.RegressionChannel,
                    DrawingType.AndrewsPitchfork,
                    DrawingType.Arrow,
                    DrawingType.ElliotImpulseWave
                }
            },
            {
                GROUP_GEOMETRY,
                new List<DrawingType>()
                {
                    DrawingType.Triangle,
                    DrawingType.Rectangle,
                    DrawingType.Circle,
                    DrawingType.Ellipse,
                    DrawingType.Polygon,
                    DrawingType.Arc1
                }
            },
            {
                GROUP_FIBONACCI,
                new List<DrawingType>()
                {
                    DrawingType.FibRetracement,
                    DrawingType.FibRetracement2,
                    DrawingType.FibRetracement3,
                    DrawingType.FibExpansion,
                    DrawingType.FibExpansion2,
                    DrawingType.FibSpiral,
                    DrawingType.FibChannel,
                    DrawingType.FibSpiral2,
                    DrawingType.FibArc,
                    DrawingType.FibTimeZone,
                    DrawingType.FibTimeTrends,
                    DrawingType.FibExtension2,
                    DrawingType.TimeCycles
                }
            },
            {
                GROUP_GANN,
                new List<DrawingType>()
                {
                    DrawingType.GannLine,
                    DrawingType.GannFan,
                    DrawingType.GannGird,
                    DrawingType.GannBox
                }
            },
            {
                GROUP_PATTERNS,
                new List<DrawingType>()
                {
                    DrawingType.HarmonicPatternHNS,
                    DrawingType.HarmonicPatternXABCD,
                    DrawingType.HarmonicPatternButterfly
                }
            },
            {
                GROUP_VOLUME_ANALYSIS,
                new List<DrawingType>()
                {
                    DrawingType.POC,
                    DrawingType.WPOC,
                    DrawingType.CustomProfile
                }
            },
            {
                GROUP_OTHER,
                new List<DrawingType>()
                {
                    DrawingType.Ruler,
                    DrawingType.ThreeDrivesPattern,
                    DrawingType.TrianglePattern,
                    DrawingType.Flag,
                    DrawingType.PriceLevel,
                    DrawingType.LabelUp,
                    DrawingType.LabelDown,
                    DrawingType.Point,
                    DrawingType.Text,
                    DrawingType.TooltipText,
                    DrawingType.DoublePoint,
                    DrawingType.Comment,
                    DrawingType.Brush,
                    DrawingType.Marker
                }
            }
        };
        /// <summary>
        /// These six defaults stay until the Settings setter or Add/Remove changes them. The setter
        /// swaps in a new list object, so code holding the old reference keeps seeing the old
        /// contents.
        /// </summary>
        public static List<DrawingType> FavoriteTools { get; private set; } = new List<DrawingType>()
        {
            DrawingType.FibRetracement,
            DrawingType.PriceChannel,
            DrawingType.Rectangle,
            DrawingType.TrendLine,
            DrawingType.VerticalLine,
            DrawingType.HorizontalLine
        };
        /// <summary>
        /// Round-trips the favorites as integer setting items in the same order both ways. Each
        /// item's name is the enum name and its value is the enum's integer: TrendLine becomes an
        /// item named "TrendLine" holding (int)DrawingType.TrendLine.
        /// </summary>
        public static IList<SettingItem> Settings
        {
            get
            {
                // A fresh list is built on every read, so editing the returned items never touches
                // FavoriteTools.
                List<SettingItem> value = new List<SettingItem>();
                foreach (DrawingType type in FavoriteTools)
                    value.Add(new SettingItemInteger(type.ToString(), (int)type));

                return value;
            }
            set
            {
                // Replacing the list discards all previous favorites, and an empty input leaves
                // none. No OnFavoriteAdded or OnFavoriteRemoved events are raised here, so
                // listeners get no notice of the change.
                FavoriteTools = new List<DrawingType>();

                foreach (SettingItem item in value)
                {
                    // Unboxing Value to DrawingType throws InvalidCastException if the item holds
                    // a boxed value of another type.
                    DrawingType toolType = (DrawingType)item.Value;
                    // Worked case: restoring FibRetracement and WEEKLY_POC keeps FibRetracement
                    // and quietly drops WEEKLY_POC, which is in the glyph table but in no group.
                    // Duplicate items in the input are all kept.
                    if (DrawingsByGroup.Any(g => g.Value.Contains(toolType)))
                    {
                        FavoriteTools.Add(toolType);
                    }
                }
            }
        }

        /// <summary>
        /// Both events start with no-op handlers, so Invoke below needs no null check even when
        /// nothing is subscribed. They are raised only by AddFavoriteTool and RemoveFavoriteTool.
        /// </summary>
        public static event Action<DrawingType> OnFavoriteAdded = (arg) => { };
        public static event Action<DrawingType> OnFavoriteRemoved = (arg) => { };

        public static void AddFavoriteTool(DrawingType drawingType)
        {
            // There is no duplicate or group check: adding a type twice stores it twice and raises
            // the event twice.
            FavoriteTools.Add(drawingType);
            OnFavoriteAdded.Invoke(drawingType);
        }

        public static void RemoveFavoriteTool(DrawingType drawingType)
        {
            // List.Remove drops only the first match and returns false when the type is absent.
            // That result is ignored, so OnFavoriteRemoved fires even for a type that was not a
            // favorite.
            FavoriteTools.Remove(drawingType);
            OnFavoriteRemoved.Invoke(drawingType);
        }

        /// <summary>
        /// Several types have equal glyph and class values, such as the three retracements and both
        /// spirals. The table also covers types such as WEEKLY_POC, TironeLevels and Flat that
        /// appear in no group.
        /// </summary>
        private static readonly Dictionary<DrawingType, GlyphClass> glyphClassForTool =
            new Dictionary<DrawingType, GlyphClass>()
            {
                { DrawingType.HorizontalLine, new("\ue902", "horizontal_line") },
                { DrawingType.CrossLine, new("\ue95b", "cross_line") },

                { DrawingType.POC, new("\ue951", "POC_line") },
                { DrawingType.WPOC, new("\ue952", "W_POC_line") },
                { DrawingType.WEEKLY_POC, new("\ue952", "W_POC_line") },
                { DrawingType.CustomProfile, new("\ue956", "custom_profile") },

                { DrawingType.VerticalLine, new("\ue916", "vertical_line") },
                { DrawingType.TrendLine, new("\ue923", "line") },
                { DrawingType.PriceChannel, new("\ue90b", "price_chanel") },
                { DrawingType.RegressionChannel, new("\ue91e", "regression-channel") },
                { DrawingType.AndrewsPitchfork, new("\ue930", "Andrew-channel") },
                { DrawingType.Arrow, new("\ue92e", "arrow") },
                { DrawingType.FibRetracement, new("\ue91d", "retracement") },
                { DrawingType.FibExpansion2, new("\ue929", "expansion") },
                { DrawingType.FibExpansion, new("\ue950", "fibo_price_extension") },
                { DrawingType.FibRetracement2, new("\ue91d", "retracement") },
                { DrawingType.FibRetracement3, new("\ue91d", "retracement") },
                { DrawingType.FibSpiral, new("\ue919", "spiral") },
                { DrawingType.FibChannel, new("\ue926", "fib_Ellipses") },
                { DrawingType.FibSpiral2, new("\ue919", "spiral") },
                { DrawingType.FibArc, new("\ue928", "fans") },
                { DrawingType.FibTimeZone, new("\ue922", "phi-channel") },
                { DrawingType.FibExtension2, new("\ue94f", "fib_time-expansion") },
                { DrawingType.FibTimeTrends, new("\ue91b", "time-goal-analysis") },
                { DrawingType.TimeCycles, new("\ue91a", "time-zone") },
                { DrawingType.GannLine, new("\ue924", "gann-line") },
                { DrawingType.GannFan, new("\ue927", "gann-fan") },
                { DrawingType.GannGird, new("\ue925", "gann-grid") },

                { DrawingType.Triangle, new("\ue917", "triangle") },
                { DrawingType.Rectangle, new("\ue91f", "rectangle") },
                { DrawingType.Circle, new("\ue92c", "circle") },
                { DrawingType.Ellipse, new("\ue92a", "elipse") },
                { DrawingType.Polygon, new("\ue921", "polygon") },

                { DrawingType.HarmonicPatternHNS, new("\ue93d", "headnshoulders") },
                { DrawingType.GannBox, new("\ue93e", "gannbox") },
                { DrawingType.Ruler, new("\ue91c", "rulers") },
                { DrawingType.HarmonicPatternXABCD, new("\ue931", "abc") },
                { DrawingType.Flag, new("\ue93f", "flag") },
                { DrawingType.LabelUp, new("\ue943", "up") },
                { DrawingType.LabelDown, new("\ue944", "down") },
                { DrawingType.HarmonicPatternButterfly, new("\ue92d", "butterfly") },
                { DrawingType.PriceLevel, new("\ue942", "price-targets") },
                { DrawingType.TironeLevels, new("\ue942", "price-targets") },
                { DrawingType.Flat, new("\ue91f", "rectangle") },
                { DrawingType.Point, new("\ue945", "price_picker") },
                { DrawingType.Text, new("\ue92b", "comments") },
                { DrawingType.TooltipText, new("\ue95e", "comments_locked") },
                { DrawingType.DoublePoint, new("\ue946", "pick") },
                { DrawingType.Comment, new("\ue948", "comment") },
                { DrawingType.Angle, new("\ue949", "angle_tool") },
                { DrawingType.ElliotImpulseWave, new("\ue94e", "elliotImpulseWave") },
                { DrawingType.ThreeDrivesPattern, new("\ue94d", "threeDrivesPattern") },
                { DrawingType.TrianglePattern, new("\ue94c", "trianglePattern") },
                { DrawingType.Brush, new("\ue959", "brush") },
                { DrawingType.Marker, new("\ue95a", "marker") },
                { DrawingType.Arc1, new("\ue95f", "arc1") },
            };
        /// <summary>
        /// The type must be a key of glyphClassForTool. For a missing key, TryGetValue sets
        /// glyphClass to null, and reading Glyph then throws NullReferenceException.
        /// </summary>
        public static string GetGlyph(DrawingType drawingType)
        {
            glyphClassForTool.TryGetValue(drawingType, out GlyphClass glyphClass);
            return glyphClass.Glyph;
        }
        /// <summary>
        /// Does the same lookup as GetGlyph, with the same need for the key to exist. The returned
        /// name is what ToolButtonTemplateViewController adds to a button's icon element.
        /// </summary>
        public static string GetClass(DrawingType drawingType)
        {
            glyphClassForTool.TryGetValue(drawingType, out GlyphClass glyphClass);
            return glyphClass.Class;
        }
        /// <summary>
        /// Holds an icon glyph and a class name as a pair that cannot change, filled once by the
        /// table initializer.
        /// </summary>
        private class GlyphClass
        {
            public string Glyph { get; }
            public string Class { get; }
            public GlyphClass(string glyph, string @class)
            {
                Glyph = glyph;
                Class = @class;
            }
        }
    }
}
