/*
 * Keeps a chart panel's drawing tools in one list behind a lock, gives each added tool the lowest
 * unused id number, and relays each tool's move and selection events as collection events.
 * SaveDrawings writes the tools into a hidden "Chart tools" settings group. LoadDrawings reads
 * that group back through ParseTools, which skips duplicate entries, and passes each tool to Add.
 * During a load, a temporary set of used ids spares Add from rebuilding that set for every tool.
 * Remove disposes a tool unless IsAvailabilityChanging is set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Cache of all <see cref="DataCacheTool"/> objects from the chart panel
    /// </summary>
    public class ToolsCache      :     IChartDrawingsCollection,
                                               ISettingsSavingable,
                                               IThemeChanged,
                                               IDisposable,
                                               ILifeless

    {
        /// <summary>
        /// Storage of all <see cref="DataCacheTool"/> objects from the chart panel
        /// </summary>
        private readonly List<DataCacheTool> _toolsList;
        /// <summary>
        /// Guards _toolsList for adding, removing, searching and copying, so callers on other
        /// threads see a consistent list.
        /// </summary>
        private readonly object _listLock;
        /// <summary>
        /// While true, Remove detaches and unlists a tool but leaves it undisposed.
        /// </summary>
        private bool _isAvailabilityChanging;
        /// <summary>
        /// Non-null only inside LoadDrawings; otherwise GetFreeIdNumber builds a fresh set on each
        /// call.
        /// </summary>
        private HashSet<int> _usedIdCache;

        /// <summary>
        /// Added and Removed are raised after the list has changed and outside the lock; Moved and
        /// SelectionChanged are relayed from tools subscribed in Add.
        /// </summary>
        public event Action<DrawingEventArgs> Added;

        public event Action<DrawingEventArgs> Removed;

        public event Action<DrawingEventArgs> Moved;

        public event Action<DrawingSelectionEventArgs> SelectionChanged;

        /// <summary>
        /// Signals that <see cref="ToolsCache"/> is currently changing
        /// </summary>
        internal bool IsAvailabilityChanging { get => _isAvailabilityChanging; set => _isAvailabilityChanging = value; }

        /// <summary>
        /// Creates new instance
        /// </summary>
        public ToolsCache()
        {
            _toolsList = new List<DataCacheTool>();
            _listLock = new object();
        }
        
        /// <summary>
        /// Adds new tool to cache
        /// </summary>
        public void Add(IDrawing drawing)
        {
            // Only DataCacheTool carries the id number and the move and selection events this
            // cache relies on.
            if (drawing is not DataCacheTool tool)
                throw new ArgumentException("Don't supported standard IDrawing objects, please use only DataCacheTool");

            // The lowest free number is taken, so gaps are reused: with tools numbered 0, 1 and 3,
            // the new tool gets 2.
            tool.IdNumber = GetFreeIdNumber();
            lock (_listLock)
            {
                _toolsList.Add(tool);
            }
            tool.OnMoveToolEvent += OnMoveToolEvent;
            tool.OnSelectionStateChangedEvent += OnSelectionStateChangedEvent;
            Added?.Invoke(new DrawingEventArgs(tool));
        }

        /// <summary>
        /// Removes tool from cache
        /// </summary>
        public void Remove(IDrawing drawing)
        {
            if (drawing is not DataCacheTool tool)
                throw new ArgumentException("Don't supported standard IDrawing objects, please use only DataCacheTool");

            // Handlers are detached before the list check; a tool that is not in the list leaves
            // without raising Removed, OnRemoved or Dispose.
            tool.OnMoveToolEvent -= OnMoveToolEvent;
            tool.OnSelectionStateChangedEvent -= OnSelectionStateChangedEvent;
            lock (_listLock)
            {
                if (!_toolsList.Remove(tool))
                    return;
            }
            Removed?.Invoke(new DrawingEventArgs(tool));
            // Subscribers to Removed see the tool before OnRemoved runs and before it is disposed.
            tool.OnRemoved();

            if (!IsAvailabilityChanging)
            {
                tool.Dispose();
            }
        }

        /// <summary>
        /// Searches tool by ID
        /// If drawing was not found, null is returned
        /// </summary>
        public IDrawing FindById(string drawingId)
        {
            // Null or empty ids return null without scanning.
            if (string.IsNullOrEmpty(drawingId))
                return null;

            lock (_listLock)
            {
                // Returns the earliest added tool whose Id matches.
                return _toolsList.FirstOrDefault(drawing => drawing.Id == drawingId);
            }
        }

        /// <summary>
        /// Returns list of drawing objects
        /// </summary>
        public List<IDrawing> GetAll(Symbol symbol = null)
        {
            lock (_listLock)
            {
                // A copy is returned, so callers can enumerate it without holding the lock; with a
                // symbol given, tools whose Symbol is null are left out.
                if (symbol is null)
                    return _toolsList.ToList<IDrawing>();

                return _toolsList.Where(drawing => drawing.Symbol is not null && drawing.Symbol.Equals(symbol)).ToList<IDrawing>();
            }
        }

        /// <summary>
        /// Performs an action on theme changed
        /// </summary>
        public void OnThemeChanged()
        {
            //update tools theme immediately, to redraw visible tools
            lock (_listLock)
            {
                // ThemeChanged(true) runs for every tool while the lock is held.
                _toolsList.ForEach(tool => tool.ThemeChanged(true));
            }
        }

        public bool Contains(Func<DataCacheTool, bool> predicate)
        {
            lock (_listLock)
            {
                // The predicate runs under the lock and stops at the first match.
                return _toolsList.Any(predicate);
            }
        }

        /// <summary>
        /// Returns lowest non-negative ID number
        /// that is not assigned to any tool in <see cref="_toolsList"/>.
        /// </summary>
        private int GetFreeIdNumber()
        {
            // An empty list always yields 0 without building a set.
            if (_toolsList.Count == 0)
                return 0;

            // Outside a load the set is rebuilt from the list, costing one pass over all tools per
            // Add.
            HashSet<int> usedIds = _usedIdCache ?? CreateUsedIdCache();

            // Counts up from 0 to the first number missing from the set; -1 is returned only if
            // every number below int.MaxValue is taken.
            for (int candidate = 0; candidate < int.MaxValue; candidate++)
            {
                if (!usedIds.Contains(candidate))
                    return candidate;
            }

            return -1;
        }

        /// <summary>
        /// Gets temporary cache of used tool ids to avoid O(n^2) scanning during large loads.
        /// </summary>
        private HashSet<int> CreateUsedIdCache()
        {
            // Tools that share an id number give one entry, since only membership matters.
            HashSet<int> usedIds = new HashSet<int>(_toolsList.Count);

            for (int i = 0; i < _toolsList.Count; i++)
            {
                if (!usedIds.Contains(_toolsList[i].IdNumber))
                    usedIds.Add(_toolsList[i].IdNumber);
            }

            return usedIds;
        }

        /// <summary>
        /// The long argument is dropped; only the tool and its new selection state are forwarded.
        /// </summary>
        private void OnSelectionStateChangedEvent(DataCacheTool tool, long arg2, DrawingSelectionState arg3) => SelectionChanged?.Invoke(new DrawingSelectionEventArgs(tool, arg3));
        private void OnMoveToolEvent(DataCacheTool tool, long arg2) => Moved?.Invoke(new DrawingEventArgs(tool));

        /// <summary>
        /// Settings saving
        /// </summary>
        /// <param name="tools">Tools collection</param>
        public SettingItem SaveDrawings(IEnumerable<IDrawing> tools)
        {
            // Save all chart tools for restoring in new session
            List<SettingItem> items = [];

            // A null collection produces an empty "Chart tools" group.
            if (tools != null)
            {
                foreach (var tool in tools.Cast<DataCacheTool>())
                {
                    try
                    {
                        // Each allowed tool is stored as a group named "tool {id}" holding its
                        // Settings; an exception from one tool is logged and that tool is skipped.
                        var id = tool.Id;

                        if (!tool.IsSavingAllowed)
                            continue;

                        items.Add(new SettingItemGroup($"tool {id}", tool.Settings));
                    }
                    catch (Exception e)
                    {
                        Core.Instance.Loggers.Log(e);
                    }
                }
            }

            // The group name must match the lookup in ParseTools.
            return new SettingItemGroup("Chart tools", items) { VisibilityMode = VisibilityMode.Hidden };
        }

        /// <summary>
        /// Settings loading
        /// </summary>
        /// <param name="settingHolder">Settings</param>
        public void LoadDrawings(SettingsHolder settingHolder)
        {
            try
            {
                // Seeded from tools already present, so loaded tools do not take their numbers.
                _usedIdCache = CreateUsedIdCache();

                foreach (var drawing in ParseTools(settingHolder))
                {
                    try
                    {
                        // AlertHorizontalLineDataCacheTool can't be added,
                        // because of errors in using it's collection sources
                        if (drawing is AlertHorizontalLineDataCacheTool alertTool
                            && alertTool.WinNum == 0
                            && !AlertMonitorsObserver.IsExistingOnChartByAlertTool(alertTool))
                        {
                            continue;
                        }

                        Add(drawing);

                        // Recording each new number keeps the cache current for the next Add: with
                        // existing ids 0 and 1, the first loaded tool gets 2 and the next gets 3.
                        if (drawing is DataCacheTool addedTool && !_usedIdCache.Contains(addedTool.IdNumber))
                            _usedIdCache.Add(addedTool.IdNumber);
                    }
                    catch (Exception e)
                    {
                        Core.Instance.Loggers.Log(e);
                    }
                }
            }
            finally
            {
                // Cleared even after an exception, so later Add calls rebuild the set from the
                // list.
                _usedIdCache = null;
            }
        }

        private static List<IDrawing> ParseTools(SettingsHolder settingsHolder)
        {
            var drawings = new List<IDrawing>();

            // A missing group, or a value that is not a SettingItemGroup, yields an empty list.
            if (!settingsHolder.TryGetValue("Chart tools", out var tools) || tools is not SettingItemGroup toolsGroup)
                return drawings;

            // The same drawings may be saved multiple times (source place: ToolsCache.SaveDrawings()),
            // so in order to skip duplicates we compare the settings of each tool
            // without its name and the "isSavingAllowed" item.
            var contents = new HashSet<string>(StringComparer.Ordinal);
            int duplicates = 0;
            foreach (var tool in ((List<SettingItem>)toolsGroup.Value))
            {
                try
                {
                    if (tool is not SettingItemGroup toolGroup || toolGroup.Value is not List<SettingItem> toolItems)
                        continue;

                    // If the DrawingType item is missing or not a DrawingType, the exception is
                    // caught below and only that entry is skipped.
                    var type = (DrawingType)toolItems.GetItemByName("DrawingType").Value;

                    // A ray is loaded only if one of its horizontal line settings is enabled.
                    if (type == DrawingType.TrendLineRay)
                    {
                        var isHorisontalLine = toolItems.GetItemByName("IsHorisontalLine");
                        var useHorizontalLine = toolItems.GetItemByName("UseHorizontalLine");

                        // The ray is skipped only when IsHorisontalLine is absent or 0 and
                        // UseHorizontalLine is absent or not 1; IsHorisontalLine 0 with
                        // UseHorizontalLine 1 still loads.
                        if (isHorisontalLine == null || (int)isHorisontalLine.Value == 0)
                            if (useHorizontalLine == null || (int)useHorizontalLine.Value != 1)
                                continue;
                    }
                    // The first entry with a given key is kept; later identical ones are only
                    // counted.
                    if (!contents.Add(CreateDrawingToolSettingsKey(toolGroup)))
                    {
                        duplicates++;
                        continue;
                    }

                    // The instance is created for the stored type before its saved settings are
                    // assigned.
                    var drawing = DataCacheTool.Create(type);
                    drawing.Settings = toolItems;
                    drawings.Add(drawing);
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }
            }

            // One summary line is logged instead of one line per duplicate.
            if (duplicates > 0)
                Core.Instance.Loggers.Log($"Duplicate chart tools skipped: {duplicates}. Loaded tools are: {drawings.Count}");

            return drawings;
        }

        private static string CreateDrawingToolSettingsKey(SettingItemGroup tool)
        {
            // The tool's top-level Name element is removed, then the first SettingItemBool named
            // isSavingAllowed, so one tool saved under two "tool {id}" names gives the same key.
            var filteredTool = tool.ToXElement();

            filteredTool.Element("Name")?.Remove();
            filteredTool.Elements("SettingItemBool").FirstOrDefault(item => item.Element("Name")?.Value == "isSavingAllowed")?.Remove();

            // Unformatted output keeps whitespace from making equal settings look different.
            return filteredTool.ToString(System.Xml.Linq.SaveOptions.DisableFormatting);
        }

        #region Disposing
        public void Dispose()
        {
            // IsAlive turns false before the tools are disposed; a failing tool is logged so the
            // others are still disposed, and the list itself is not emptied.
            IsAlive = false;
            foreach (var tool in _toolsList)
            {
                try
                {
                    tool.Dispose();
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }
            }
        }

        /// <summary>
        /// Starts true; only Dispose sets it to false.
        /// </summary>
        private bool _alive = true;
        public bool IsAlive { get => _alive; private set => _alive = value; }
        #endregion
    }
}
