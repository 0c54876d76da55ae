/*
 * Splits chart drawings between a cache owned by each instance and one static cache shared by all
 * instances. The split follows each drawing's Availability: Symbol drawings go to the inner cache
 * and every other value goes to the shared one. Each instance relays the four drawing events from
 * both caches through its own events, so subscribers see one combined stream. Lookups and GetAll
 * check the inner cache first. Saving, loading and theme updates touch only the inner cache.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Cache with logic based on field Availability.
    /// Defined logic with inner tools cache (ToolsCache) and global tools cache (ToolsCache.GlobalCache).
    /// </summary>
    public class CompositeToolsCache : IChartDrawingsCollection, ISettingsHolder, IDisposable, IThemeChanged, ILifeless
    {
        #region Static

        /// <summary>
        /// Inner tools cache holder.
        /// </summary>
        private readonly ToolsCache innerCache;

        /// <summary>
        /// Global tools cache holder.
        /// </summary>
        private static ToolsCache globalCache;

        /// <summary>
        /// Return current global cache of tools.
        /// </summary>
        public static ToolsCache GlobalCache => globalCache ??= new ToolsCache();

        #endregion

        #region Events

        public event Action<DrawingEventArgs> Added;

        public event Action<DrawingEventArgs> Moved;

        public event Action<DrawingEventArgs> Removed;

        public event Action<DrawingSelectionEventArgs> SelectionChanged;

        #endregion

        #region Constructor

        /// <summary>
        /// Default constructor.
        /// Add composite event logic when one of caches send event to subscribers.
        /// </summary>
        public CompositeToolsCache()
        {
            this.innerCache = new ToolsCache();
            this.innerCache.Added += this.OnAdded;
            this.innerCache.Moved += this.OnMoved;
            this.innerCache.Removed += this.OnRemoved;
            this.innerCache.SelectionChanged += this.OnSelectionChanged;

            // Because the shared cache is static, this instance also raises events when a global
            // drawing is changed through any other instance. Until Dispose runs, the shared cache
            // keeps a reference to this instance through these handlers.
            GlobalCache.Added += this.OnAdded;
            GlobalCache.Moved += this.OnMoved;
            GlobalCache.Removed += this.OnRemoved;
            GlobalCache.SelectionChanged += this.OnSelectionChanged;
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Add drawing to one of caches depended on Availability field.
        /// </summary>
        public void Add(IDrawing drawing)
        {
            // Only Symbol counts as local; Global and every other Availability value are stored in
            // the shared cache.
            bool isLocalDrawing = drawing.Availability == DrawingAvailability.Symbol;

            if (isLocalDrawing)
            {
                this.innerCache.Add(drawing);
                return;
            }

            GlobalCache.Add(drawing);
        }

        /// <summary>
        /// Remove drawing.
        /// </summary>
        public void Remove(IDrawing drawing)
        {
            // Unlike Add, this method ignores a null drawing instead of reading its Availability.
            if (drawing == null)
                return;

            // The cache is chosen from the drawing's current Availability, so it has to match the
            // cache the drawing was added to. SetDrawingAvailability keeps that true by moving the
            // tool whenever it changes the value.
            bool isLocalDrawing = drawing.Availability == DrawingAvailability.Symbol;

            if (isLocalDrawing)
                this.innerCache.Remove(drawing);
            else
                GlobalCache.Remove(drawing);
        }

        /// <summary>
        /// Return all drawings.
        /// </summary>
        public List<IDrawing> GetAll(Symbol symbol = null)
        {
            List<IDrawing> drawings = new List<IDrawing>();

            // Local drawings come before global ones in the result, and the same symbol filter is
            // passed to both caches.
            drawings.AddRange(this.innerCache.GetAll(symbol));
            drawings.AddRange(GlobalCache.GetAll(symbol));

            return drawings;
        }

        /// <summary>
        /// Changed drawing availability.
        /// </summary>
        /// <param name="drawing">Drawing which need to be changed</param>
        /// <param name="availability">New availability</param>
        public void SetDrawingAvailability(IDrawing drawing, DrawingAvailability availability)
        {
            // A null drawing, an unchanged value, a drawing that is not a DataCacheTool, or a tool
            // that refuses the change all return without any effect.
            if (drawing == null)
                return;

            if (drawing.Availability == availability)
                return;

            if (drawing is not DataCacheTool dataCacheTool)
                return;

            if (!dataCacheTool.CanChangeAvailability)
                return;

            try
            {
                // Both caches are flagged for the whole move, and the finally block clears the
                // flags even when the Global branch throws.
                GlobalCache.IsAvailabilityChanging = true;
                this.innerCache.IsAvailabilityChanging = true;

                switch (availability)
                {
                    // Any target other than Global, not only Symbol, moves the tool into the inner
                    // cache with Availability set to Symbol. In each branch the tool is removed
                    // before its Availability changes and added after.
                    default:
                        GlobalCache.Remove(dataCacheTool);
                        dataCacheTool.Availability = DrawingAvailability.Symbol;
                        this.innerCache.Add(dataCacheTool);
                        break;

                    case DrawingAvailability.Global:
                        // A tool without global support throws before anything moves, so it stays
                        // in the inner cache with its old Availability.
                        if (!dataCacheTool.SupportGlobalAvailability)
                            throw new InvalidOperationException("");

                        this.innerCache.Remove(dataCacheTool);
                        dataCacheTool.Availability = DrawingAvailability.Global;
                        GlobalCache.Add(dataCacheTool);
                        break;
                }
            }
            finally
            {
                GlobalCache.IsAvailabilityChanging = false;
                this.innerCache.IsAvailabilityChanging = false;
            }
        }

        /// <summary>
        /// Search drawing on all caches.
        /// </summary>
        public IDrawing FindById(string drawingId)
        {
            // If both caches hold the same id, the inner cache's drawing is returned.
            return this.innerCache.FindById(drawingId) ?? GlobalCache.FindById(drawingId);
        }

        /// <summary>
        /// Unsubscribe from both caches and dispose of the inner cache.
        /// </summary>
        public void Dispose()
        {
            this.innerCache.Added -= this.OnAdded;
            this.innerCache.Moved -= this.OnMoved;
            this.innerCache.Removed -= this.OnRemoved;
            this.innerCache.SelectionChanged -= this.OnSelectionChanged;
            // Only the inner cache is disposed, because the shared cache outlives this instance
            // and still serves other instances.
            this.innerCache.Dispose();

            GlobalCache.Added -= this.OnAdded;
            GlobalCache.Moved -= this.OnMoved;
            GlobalCache.Removed -= this.OnRemoved;
            GlobalCache.SelectionChanged -= this.OnSelectionChanged;
        }

        /// <summary>
        /// Save drawings to the settings.
        /// </summary>
        public SettingItem SaveDrawings(IEnumerable<IDrawing> tools)
        {
            return this.innerCache.SaveDrawings(tools);
        }

        /// <summary>
        /// Load drawings tools from the settings.
        /// </summary>
        public void LoadDrawings(SettingsHolder settingHolder)
        {
            this.innerCache.LoadDrawings(settingHolder);
        }

        public void OnThemeChanged()
        {
            // Theme changes reach only the inner cache; global drawings are not notified here.
            this.innerCache?.OnThemeChanged();
        }

        #endregion

        #region Private methods

        private void OnAdded(DrawingEventArgs args)
        {
            this.Added?.Invoke(args);
        }

        private void OnRemoved(DrawingEventArgs args)
        {
            this.Removed?.Invoke(args);
        }

        private void OnMoved(DrawingEventArgs args)
        {
            this.Moved?.Invoke(args);
        }

        private void OnSelectionChanged(DrawingSelectionEventArgs args)
        {
            this.SelectionChanged?.Invoke(args);
        }

        #endregion

        /// <summary>
        /// Liveness follows the inner cache alone.
        /// </summary>
        public bool IsAlive => this.innerCache?.IsAlive ?? false;
    }
}
