/*
 * Base class for renderer groups drawn in a native window. It keeps the window passed to the
 * constructor and offers empty virtual hooks for setup, localization, layout updates, theme
 * changes and disposal, which subclasses override. Settings returns a new empty list on every read
 * and ignores assignment, and Size stays at an empty Size unless overridden.
 */
using OptionAnalyticsPanel.Business;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace OptionAnalyticsPanel.InnerRenderers
{
    public class GroupRenderer : ICustomizable, IThemeChanged
    {
        public INativeWindow Window { get; }

        public virtual bool Visible { get; set; }

        public GroupRenderer(INativeWindow window)
        {
            Window = window;
        }

        public virtual void Initialize()
        { }

        public virtual void Localize()
        { }
        public virtual void OnLayoutUpdated(NativeThickness margin, OptionAnalyticsMode mode)
        { }

        public virtual IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>();
            }
            set
            {
            }
        }

        public virtual void Dispose()
        {
            
        }

        public virtual void OnThemeChanged()
        { }

        public virtual Size Size { get; }
    }
}
