/*
 * A cluster chart renderer with two footprints, each holding two content slots. Every slot has an
 * on/off flag and a VolumeAnalysisField that chooses what it shows. Listeners subscribe to
 * OnContentsSettingsChanged; which changes raise it depends on the implementation.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IClusterChartRenderer
    {
        event Action OnContentsSettingsChanged;

        bool FirstFootprintFirstContentEnabled { get; set; }

        bool FirstFootprintSecondContentEnabled { get; set; }

        bool SecondFootprintFirstContentEnabled { get; set; }

        bool SecondFootprintSecondContentEnabled { get; set; }

        VolumeAnalysisField FirstFootprintFirstContentField { get; set; }


        VolumeAnalysisField FirstFootprintSecondContentField { get; set; }


        VolumeAnalysisField SecondFootprintFirstContentField { get; set; }

        VolumeAnalysisField SecondFootprintSecondContentField { get; set; }
    }
}
