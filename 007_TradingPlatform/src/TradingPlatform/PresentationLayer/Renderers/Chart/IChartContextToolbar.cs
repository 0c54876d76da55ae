/*
 * A customizable drawing that backs a chart context toolbar. It has flags for clone and template
 * support, normal and active images as Hashtables, and a settable list of context settings.
 */
using System.Collections;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IChartContextToolbar : IDrawing, ICustomizable
    {
        bool IsCloneAllowed { get; }
        bool IsTemplateAllowed { get; }

        Hashtable Image { get; }

        Hashtable ActiveImage { get; }
       
        IList<SettingItem> ContextSettings { get; set; }        
    }
}
