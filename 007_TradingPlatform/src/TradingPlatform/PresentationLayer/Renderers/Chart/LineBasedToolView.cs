/*
 * Abstract base for line tools with labels. It keeps the cache tool typed as a
 * LabelBasedLineDataCacheTool and builds label text from the chosen LineLabelDataFormat, getting
 * the value part by calling itself with the Value format.
 */
using System;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer.Utils;
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract class LineBasedToolView : ToolView
    {
        private const string linePercentCalculationMinMaxLinePriceZeroLabel = "N/A";

        /// <summary>
        /// Set once by the constructor through an as cast, so it is null when the cache tool is not
        /// a LabelBasedLineDataCacheTool. Every custom-text branch below dereferences it.
        /// </summary>
        protected readonly LabelBasedLineDataCacheTool lineBasedDataCache;

        protected LineBasedToolView(DataCacheTool dataCacheTool)
            : base(dataCacheTool)
        {
            this.lineBasedDataCache = dataCacheTool as LabelBasedLineDataCacheTool;
        }

        /// <summary>
        /// Get formatted string
        /// </summary>
        /// <param name="param">renderer drawing advanced params</param>
        /// <param name="format">line label data format</param>
        /// <returns>formatted label</returns>
        protected virtual string GetFormattedLabel(ChartWindow ww, ChartRendererDrawingAdvancedParams param,
            LabelBasedLineDataCacheTool.LineLabelDataFormat format)
        {
            // The Value format itself is not handled here and falls to the default text, so the
            // combined formats contain a real value line only through an override that handles
            // Value.
            switch (format)
            {
                case LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomText:
                    return this.lineBasedDataCache.CustomText;
                case LabelBasedLineDataCacheTool.LineLabelDataFormat.ValueAndCustomText:
                    // The value comes first and the custom text second, joined by
                    // Environment.NewLine even when the custom text is empty.
                    return this.GetFormattedLabel(ww, param, LabelBasedLineDataCacheTool.LineLabelDataFormat.Value)
                           + Environment.NewLine + this.lineBasedDataCache.CustomText;
                case LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomTextAndValue:
                    // With no custom text the label is just the value line, without a leading
                    // empty line.
                    if (string.IsNullOrEmpty(this.lineBasedDataCache.CustomText))
                    {
                        return this.GetFormattedLabel(ww, param, LabelBasedLineDataCacheTool.LineLabelDataFormat.Value);
                    }

                    return this.lineBasedDataCache.CustomText + Environment.NewLine
                           + this.GetFormattedLabel(ww, param, LabelBasedLineDataCacheTool.LineLabelDataFormat.Value);
                default:
                    return "Unknown format";
            }
        }
    }
}
