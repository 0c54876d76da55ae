/*
 * Backs an editor for copy-trading symbol maps. Each leading row pairs a leading symbol with a
 * symbol on the child connection, and each dependency gets its own rows that point at a leading
 * row and hold that dependency's symbol. Populate must run first: it copies the bot view model's
 * saved maps into editable models, resolves both connections, and subscribes to the dependency
 * list so row sets follow it. Symbol lookups run on background tasks that hold IsLoading while
 * they run, and property-change handlers chain lookups from a leading row into its dependency
 * rows. Each change ends in validation, and OnSave writes both map sets back keyed by leading
 * ComplexId.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using LocalCopyTradingPanel.Models;

namespace LocalCopyTradingPanel.ViewModels
{
    internal class LocalCopySymbolsMappingViewModel : BindableEntity, IDisposable
    {
        #region Props

        #region Outers

        /// <summary>
        /// Each property is private, and the view reaches it through its Bindable name rather than
        /// the C# name.
        /// </summary>
        [Bindable("maps")]
        private ObservableCollection<SymbolMapModel> Maps
        {
            get => this.maps;
            set => this.SetValue(ref this.maps, value);
        }

        [Bindable("dependencyMaps")]
        private ObservableCollection<DependencySymbolsMapsModel> DependencyMaps
        {
            get => this.dependencyMaps;
            set => this.SetValue(ref this.dependencyMaps, value);
        }

        [Bindable("warning")]
        private string WarningText
        {
            get => this.warningText;
            set => this.SetValue(ref this.warningText, value);
        }

        /// <summary>
        /// Shows the empty-list state; Populate sets it from the row count and OnAddSymbol clears
        /// it.
        /// </summary>
        [Bindable("isNotFoundVisible")]
        private bool IsNotFoundVisible
        {
            get => this.isNotFoundVisible;
            set => this.SetValue(ref this.isNotFoundVisible, value);
        }

        [Bindable("addCommand")]
        private ICommand AddSymbolCommand { get; }

        [Bindable("deleteCommand")]
        private ICommand DeleteSymbolCommand { get; }

        [Bindable("clearAllCommand")]
        private ICommand ClearAllCommand { get; }

        [Bindable("saveCommand")]
        private ICommand SaveCommand { get; }

        [Bindable("cancelCommand")]
        private ICommand CancelCommand { get; }
        
        #endregion
        
        #endregion

        #region Fields
        
        private ObservableCollection<SymbolMapModel> maps;
        private ObservableCollection<DependencySymbolsMapsModel> dependencyMaps;
        private string warningText;
        private bool isNotFoundVisible;
        
        private readonly Action<object> closePluginAction;
        /// <summary>
        /// Set by Populate and read by OnSave; Maps and DependencyMaps stay null until Populate
        /// runs, so the commands depend on it having been called.
        /// </summary>
        private LocalCopyTradingBotViewModel botViewModel;
        /// <summary>
        /// Connection of the bot's selected account; GetParentSymbol draws new leading symbols from
        /// it.
        /// </summary>
        private Connection parentConnection;
        /// <summary>
        /// First dependency connection that is not null; OnAddSymbol searches it for a new row's
        /// child symbol.
        /// </summary>
        private Connection childConnection;

        #endregion

        #region Init

        /// <summary>
        /// The commands call this instance's handlers; Cancel invokes the close action directly
        /// with whatever parameter the command passes.
        /// </summary>
        public LocalCopySymbolsMappingViewModel(Action<object> closePluginAction)
        {
            this.closePluginAction = closePluginAction;
            this.AddSymbolCommand = new BindingCommand(this.OnAddSymbol);
            this.DeleteSymbolCommand = new BindingCommand(this.OnDeleteSymbol);
            this.ClearAllCommand = new BindingCommand(this.OnClearAll);
            this.SaveCommand = new BindingCommand(this.OnSave);
            this.CancelCommand = new BindingCommand(closePluginAction);
        }

        /// <summary>
        /// Builds the editable rows from the bot's saved maps and subscribes to its dependency
        /// list, which Dispose later unsubscribes.
        /// </summary>
        public void Populate(LocalCopyTradingBotViewModel viewModel)
        {
            this.botViewModel = viewModel;
            this.botViewModel.Dependencies.CollectionChanged += this.DependenciesOnCollectionChanged;
            if (this.botViewModel.SelectedConnection is not null)
                this.parentConnection = Core.Instance.Connections[this.botViewModel.SelectedConnection.ConnectionId];
            // Taken from the first dependency that has a connection; with none, new leading rows
            // get no child symbol.
            this.childConnection = this.botViewModel.Dependencies.FirstOrDefault(d => d.Connection is not null)?.Connection;

            // No searching function is passed, so loaded rows keep their saved symbols and start
            // no background lookup.
            this.Maps = new ObservableCollection<SymbolMapModel>(
                this.botViewModel.SymbolsMap.Maps.Select(m =>
                    this.CreateSymbolMapModel(
                        m.Enabled,
                        m.ParentSymbol,
                        m.ChildSymbol,
                        null)));
            this.DependencyMaps = new ObservableCollection<DependencySymbolsMapsModel>(
                this.botViewModel.Dependencies.Select(
                    d => new DependencySymbolsMapsModel(d)
                {
                    Maps = new ObservableCollection<DependencySymbolMapModel>(d.SymbolsMapper.Maps.Select(dm =>
                    {
                        // A saved dependency row links to the leading row whose symbol IsSameAs
                        // its own; with no match ParentSymbolMap stays null, which validation
                        // reports as a blank symbol.
                        SymbolMapModel parentMapModel = this.Maps.FirstOrDefault(m => m.ParentSymbol.IsSameAs(dm.ParentSymbol));
                        return this.CreateDependencySymbolMapModel(
                            dm.Enabled,
                            parentMapModel,
                            dm.ChildSymbol,
                            null);
                    }))
                }));
            this.IsNotFoundVisible = this.Maps.Count == 0;
            this.MakeValidation();
        }

        /// <summary>
        /// Only the dependency-list subscription is removed; calling this before Populate does
        /// nothing.
        /// </summary>
        public void Dispose()
        {
            if (this.botViewModel is null)
                return;
            
            this.botViewModel.Dependencies.CollectionChanged -= this.DependenciesOnCollectionChanged;
        }
        
        #endregion
        
        private void MakeValidation()
        {
            this.WarningText = this.Validate();
        }

        /// <summary>
        /// Returns the first problem found, or null when there is none, so earlier checks hide
        /// later ones: a row still loading reports Loading... even when another row is blank.
        /// Leading rows are checked before dependency rows.
        /// </summary>
        private string Validate()
        {
            if (this.Maps.Any())
            {
                if (this.Maps.Any(m => m.IsLoading))
                    return loc._("Loading") + "...";

                // Disabled maps may have a blank ChildSymbol, but every map needs a ParentSymbol.
                if (this.Maps.Any(m => m.ParentSymbol is null || (m.Enabled && m.ChildSymbol is null)))
                    return loc._("One or more maps have blank symbol");

                // Duplicates are grouped by ComplexId, the key used on save, and all maps count.
                Symbol duplicationSymbol =
                    this.Maps
                        .GroupBy(m => m.ParentSymbol.ComplexId)
                        .FirstOrDefault(g => g.Count() > 1)?
                        .First().ParentSymbol;
                // Only the first duplicated group is named, with its first row's leading symbol
                // appended in brackets.
                if (duplicationSymbol is not null)
                    return loc._("Symbol duplication founded") + " (" + duplicationSymbol + ")";
            }

            if (this.DependencyMaps.Any())
            {
                if (this.DependencyMaps.Any(d => d.Maps.Any(m => m.IsLoading)))
                    return loc._("Loading") + "...";

                // A dependency row needs a Symbol only when the leading row it points to is
                // enabled; its own Enabled flag does not matter here.
                DependencySymbolsMapsModel invalid = this.DependencyMaps.FirstOrDefault(d =>
                    d.Maps.Any(m => m.ParentSymbolMap is null || (m.ParentSymbolMap.Enabled && m.Symbol is null)));
                if (invalid is not null)
                    return invalid.DependencyModel + " " + loc._("has some maps with blank symbol");
            }

            return null;
        }
        
        /// <summary>
        /// The new leading row starts enabled with the first unused leading symbol and searches the
        /// child connection in the background. Each dependency gets a disabled row that searches
        /// its own connection by that same leading symbol. If no unused symbol exists, parentSymbol
        /// is null, the rows stay blank, and validation reports them.
        /// </summary>
        private void OnAddSymbol(object obj)
        {
            Symbol parentSymbol = this.GetParentSymbol();
            SymbolMapModel symbolMapModel = this.CreateSymbolMapModel(
                enabled: true,
                parentSymbol: parentSymbol,
                childSymbol: null,
                childSymbolSearchingFunc: () => LocalCopySymbolsMappingViewModel.GetDependencySymbol(this.childConnection, parentSymbol));
            foreach (DependencySymbolsMapsModel dependencyMap in this.DependencyMaps)
            {
                DependencySymbolMapModel dependencyMapModel = this.CreateDependencySymbolMapModel(
                    enabled: false,
                    parentSymbolMap: symbolMapModel,
                    symbol: null,
                    symbolSearchingFunc: () => LocalCopySymbolsMappingViewModel.GetDependencySymbol(dependencyMap.DependencyModel.Connection, parentSymbol));
                dependencyMap.Maps.Add(dependencyMapModel);
            }
            
            this.Maps.Add(symbolMapModel);
            this.IsNotFoundVisible = false;
            this.MakeValidation();
        }
        
        private void OnDeleteSymbol(object obj)
        {
            // The command parameter is the row's view, and its BindingContext identifies which
            // leading row to remove.
            if (obj is not IBindableView {BindingContext: SymbolMapModel symbolMapModel})
                return;

            this.DeleteSymbolMap(symbolMapModel);
            this.MakeValidation();
        }

        private void OnClearAll(object obj)
        {
            // ToArray takes a snapshot, because DeleteSymbolMap removes from Maps while this loop
            // runs.
            foreach (SymbolMapModel symbolMapModel in this.Maps.ToArray())
                this.DeleteSymbolMap(symbolMapModel);
            
            this.MakeValidation();
        }
        
        private void OnSave(object obj)
        {
            if (this.botViewModel is null)
                return;
            
            // Keys are the leading symbols' ComplexId. A null ParentSymbol or two maps with the
            // same ComplexId make ToDictionary throw; Validate reports both, which disables save.
            this.botViewModel.SymbolsMap.SetSymbolsMap(this.Maps.ToDictionary(m => m.ParentSymbol.ComplexId, m => new LocalCopySymbolMap
            {
                Enabled = m.Enabled,
                ParentSymbol = m.ParentSymbol, 
                ChildSymbol = m.ChildSymbol
            }));

            foreach (DependencySymbolsMapsModel dependencyMap in this.DependencyMaps)
            {
                // Dependency rows are written to the matching dependency in the bot's current
                // list; if that dependency is gone, the null-conditional call skips it.
                LocalCopyTradingDependencyModel dependencyModel = this.botViewModel.Dependencies.FirstOrDefault(d => Equals(d, dependencyMap.DependencyModel));
                // A row with a null ParentSymbolMap would throw here, and validation flags such
                // rows as blank.
                dependencyModel?.SymbolsMapper.SetSymbolsMap(dependencyMap.Maps.ToDictionary(m => m.ParentSymbolMap.ParentSymbol.ComplexId, m => new LocalCopySymbolMap
                {
                    Enabled = m.Enabled,
                    ParentSymbol = m.ParentSymbolMap.ParentSymbol,
                    ChildSymbol = m.Symbol
                }));
            }

            // Notifies the bot only after both map sets are stored, then closes the editor with a
            // null parameter.
            this.botViewModel.OnSymbolsMappingUpdated();
            this.closePluginAction?.Invoke(null);
        }

        /// <summary>
        /// A new dependency gets one disabled row per current leading row, each searching the new
        /// connection by that row's leading symbol. A removed dependency loses its row set, matched
        /// by Equals. Other actions, such as Reset, only revalidate.
        /// </summary>
        private void DependenciesOnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                {
                    if (e.NewItems != null)
                    {
                        foreach (LocalCopyTradingDependencyModel dependencyModel in e.NewItems.OfType<LocalCopyTradingDependencyModel>())
                        {
                            this.DependencyMaps.Add(new DependencySymbolsMapsModel(dependencyModel)
                            {
                                Maps = new ObservableCollection<DependencySymbolMapModel>(
                                    this.Maps.Select(m => this.CreateDependencySymbolMapModel(
                                        enabled: false,
                                        parentSymbolMap: m,
                                        symbol: null,
                                        symbolSearchingFunc: () => LocalCopySymbolsMappingViewModel.GetDependencySymbol(dependencyModel.Connection, m.ParentSymbol))))
                            });
                        }
                    }

                    break;
                }
                case NotifyCollectionChangedAction.Remove:
                {
                    if (e.OldItems != null)
                    {
                        foreach (LocalCopyTradingDependencyModel dependencyModel in e.OldItems.OfType<LocalCopyTradingDependencyModel>())
                        {
                            DependencySymbolsMapsModel dependencySymbolsMapsModel = this.DependencyMaps.FirstOrDefault(m => Equals(m.DependencyModel, dependencyModel));
                            if (dependencySymbolsMapsModel is not null)
                                this.DependencyMaps.Remove(dependencySymbolsMapsModel);
                        }
                    }

                    break;
                }
            }

            this.MakeValidation();
        }
        
        /// <summary>
        /// When a leading row's ChildSymbol changes outside a load, each linked dependency row that
        /// is disabled is re-resolved from the new child symbol on its dependency's connection.
        /// Enabled dependency rows are left alone. The finally block revalidates after every
        /// notification, including the early returns.
        /// </summary>
        private void SymbolMapOnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            try
            {
                // While IsLoading is set, the initial background search assigns ChildSymbol
                // without starting this chain.
                if (sender is not SymbolMapModel parentSymbolMap || parentSymbolMap.IsLoading || e.PropertyName != nameof(SymbolMapModel.ChildSymbol))
                    return;

                foreach (DependencySymbolsMapsModel dependencyMap in this.DependencyMaps)
                {
                    DependencySymbolMapModel dependencySymbolMap = dependencyMap.Maps.FirstOrDefault(m => Equals(m.ParentSymbolMap, parentSymbolMap));
                    if (dependencySymbolMap is {Enabled : false})
                    {
                        LocalCopySymbolsMappingViewModel.TrySetDependencySymbol(dependencySymbolMap,
                            () => LocalCopySymbolsMappingViewModel.GetDependencySymbol(dependencyMap.DependencyModel.Connection, parentSymbolMap.ChildSymbol));
                    }
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception, loggingLevel: LoggingLevel.Error);
            }
            finally
            {
                this.MakeValidation();
            }
        }

        /// <summary>
        /// Acts only when a dependency row is switched off. With no symbol and no child symbol on
        /// its leading row, the row is switched back on. With no symbol but a child symbol, the
        /// owning dependency's connection is searched. With a symbol, that symbol's own connection
        /// is searched.
        /// </summary>
        private void DependencySymbolMapOnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            try
            {
                if (sender is not DependencySymbolMapModel dependencySymbolMap || dependencySymbolMap.IsLoading)
                    return;
                
                if (e.PropertyName == nameof(DependencySymbolMapModel.Enabled) && !dependencySymbolMap.Enabled)
                {
                    if (dependencySymbolMap.Symbol is null)
                    {
                        if (dependencySymbolMap.ParentSymbolMap.ChildSymbol is null)
                        {
                            // If this raises the handler again, Enabled is now true, so that pass
                            // only revalidates.
                            dependencySymbolMap.Enabled = true;
                        }
                        else
                        {
                            // The owning dependency is the one whose row set contains this row.
                            Connection dependencyConnection = this.DependencyMaps
                                .FirstOrDefault(m => m.Maps.Contains(dependencySymbolMap))?
                                .DependencyModel?.Connection;
                            if (dependencyConnection is not null)
                            {
                                LocalCopySymbolsMappingViewModel.TrySetDependencySymbol(dependencySymbolMap,
                                    () => LocalCopySymbolsMappingViewModel.GetDependencySymbol(dependencyConnection, dependencySymbolMap.ParentSymbolMap.ChildSymbol));
                            }
                        }
                    }
                    else
                    {
                        LocalCopySymbolsMappingViewModel.TrySetDependencySymbol(dependencySymbolMap,
                            () => LocalCopySymbolsMappingViewModel.GetDependencySymbol(dependencySymbolMap.Symbol.Connection, dependencySymbolMap.ParentSymbolMap.ChildSymbol));
                    }
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception, loggingLevel: LoggingLevel.Error);
            }
            finally
            {
                this.MakeValidation();
            }
        }

        /// <summary>
        /// Every row shares this view model's delete command and change handler. With a searching
        /// function, IsLoading is set before the task starts and is cleared in a continuation that
        /// runs whether the search returns or throws, so validation reports Loading until then.
        /// ChildSymbol and IsLoading are assigned on a thread-pool thread.
        /// </summary>
        private SymbolMapModel CreateSymbolMapModel(bool enabled, Symbol parentSymbol, Symbol childSymbol, Func<Symbol> childSymbolSearchingFunc)
        {
            var model = new SymbolMapModel
            {
                Enabled = enabled,
                ParentSymbol = parentSymbol,
                ChildSymbol = childSymbol,
                DeleteCommand = this.DeleteSymbolCommand
            };
            
            model.PropertyChanged += this.SymbolMapOnPropertyChanged;
            if (childSymbolSearchingFunc is not null)
            {
                model.IsLoading = true;
                Task.Run(() =>
                    {
                        try
                        {
                            model.ChildSymbol = childSymbolSearchingFunc.Invoke();
                        }
                        catch (Exception exception)
                        {
                            Core.Instance.Loggers.Log(exception, loggingLevel: LoggingLevel.Error);
                        }
                    })
                    .ContinueWith(_ => model.IsLoading = false);
            }

            return model;
        }
        
        /// <summary>
        /// Follows the same pattern as CreateSymbolMapModel, but hands the background search to
        /// TrySetDependencySymbol.
        /// </summary>
        private DependencySymbolMapModel CreateDependencySymbolMapModel(bool enabled, SymbolMapModel parentSymbolMap, 
            Symbol symbol, Func<Symbol> symbolSearchingFunc)
        {
            DependencySymbolMapModel model = new DependencySymbolMapModel
            {
                Enabled = enabled,
                Symbol = symbol,
                ParentSymbolMap = parentSymbolMap,
            };

            model.PropertyChanged += this.DependencySymbolMapOnPropertyChanged;
            if (symbolSearchingFunc is not null)
                LocalCopySymbolsMappingViewModel.TrySetDependencySymbol(model, symbolSearchingFunc);
            
            return model;
        }
        
        /// <summary>
        /// The task is not returned to the caller. A failed search is logged and leaves Symbol
        /// unchanged, and the continuation still clears IsLoading.
        /// </summary>
        private static void TrySetDependencySymbol(DependencySymbolMapModel model, Func<Symbol> symbolSearchingFunc)
        {
            model.IsLoading = true;
            Task.Run(() =>
            {
                try
                {
                    model.Symbol = symbolSearchingFunc.Invoke();
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception, loggingLevel: LoggingLevel.Error);
                }
            }).ContinueWith(_ => model.IsLoading = false);
        }

        /// <summary>
        /// Returns the first symbol of the leading connection that no row uses yet. It returns null
        /// when there is no leading connection or every symbol is taken. Except compares the
        /// symbols with their default equality.
        /// </summary>
        private Symbol GetParentSymbol()
        {
            return this.parentConnection?.BusinessObjects.Symbols.Except(this.Maps.Select(m => m.ParentSymbol)).FirstOrDefault();
        }

        /// <summary>
        /// Returns null with no connection, and returns the leading symbol itself when it already
        /// belongs to the target connection. Otherwise it searches by name and type across all of
        /// that connection's exchanges and prefers an exact name match: for leading symbol X,
        /// results [XY, X] give X, results [XY] give XY, and no results give null. A null
        /// parentSymbol throws past the first check, and each caller runs this inside a task that
        /// logs the exception.
        /// </summary>
        private static Symbol GetDependencySymbol(Connection dependencyConnection, Symbol parentSymbol)
        {
            if (dependencyConnection is null)
                return null;

            if (parentSymbol.ConnectionId == dependencyConnection.Id)
                return parentSymbol;

            Core core = Core.Instance;
            SearchSymbolsRequestParameters parameters = new SearchSymbolsRequestParameters
            {
                ConnectionId = dependencyConnection.Id,
                FilterName = parentSymbol.Name,
                SymbolTypes = new List<SymbolType>{ parentSymbol.SymbolType },
                ExchangeIds = dependencyConnection.BusinessObjects.Exchanges.Select(e => e.Id).ToList()
            };
            IList<Symbol> dependencySymbols = core.SearchSymbols(parameters);
            if (dependencySymbols is not {Count: > 0})
                return null;

            return dependencySymbols.FirstOrDefault(s => s.Name == parentSymbol.Name) ?? dependencySymbols.FirstOrDefault();
        }

        /// <summary>
        /// Removes the leading row and, in each dependency, the first row that points at it.
        /// </summary>
        private void DeleteSymbolMap(SymbolMapModel symbolMapModel)
        {
            this.Maps.Remove(symbolMapModel);

            foreach (DependencySymbolsMapsModel dependencyMap in this.DependencyMaps)
            {
                DependencySymbolMapModel dependencySymbolMap = dependencyMap.Maps.FirstOrDefault(m => Equals(m.ParentSymbolMap, symbolMapModel));
                if (dependencySymbolMap is not null)
                    dependencyMap.Maps.Remove(dependencySymbolMap);
            }
        }
    }
}
