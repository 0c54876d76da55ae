/*
 * Drives a futures rollover screen: the user picks connections, a selection method, a direction
 * and a drawings price adjustment, and OnRollover then replaces old contracts with other contracts
 * inside open plugins. OnRollover gathers symbols from plugins in every workspace that implement
 * IAbleToRollover, keeps those IsSymbolAllowedToRollover accepts, and hands the combined set to
 * one of two nested map creators, which look up each symbol's contract chain and return an
 * old-to-new symbol map. Each plugin then receives only the map entries for its own symbols. The
 * current CancellationTokenSource is shared by OnRollover and OnCancel, the creators write
 * Progress as they work, and each property change reruns validation; SelectedConnections is null
 * until Populate or the select-all item assigns it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Collections.ObjectModel;
using System.Windows.Input;
using FuturesRolloverScreen.Models;
using TradingPlatform.BusinessLayer;
using static TradingPlatform.BusinessLayer.loc;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;

namespace FuturesRolloverScreen 
{
	/// <summary>
	/// Each private property below is exposed to binding under the key in its Bindable attribute
	/// and is written through SetValue.
	/// </summary>
	internal class FuturesRolloverViewModel : BindableEntity 
    {
        /// <summary>
        /// Default look-ahead window in days that Populate restores; only the ExpiringSoon method
        /// reads DaysTillExpiration.
        /// </summary>
        private const int DEFAULT_DAYS_TILL_EXPIRATION = 3;

        private Connection[] connections;
        private ObservableCollection<Connection> selectedConnections;
        private RolloverMethod rolloverMethod;
        private int daysTillExpiration;
        private RolloverDirection direction;
        private RolloverPriceAdjustment drawingsPriceAdjustment;
        private int drawingsPriceAdjustmentOffset;
        private string errorText;
        private bool isAllConnectionsSelected;
        private string progress;
        private ICommand selectConnectionCommand;
        private ICommand rolloverCommand;
        private ICommand cancelCommand;
        private readonly Action<object> onCancel;
        /// <summary>
        /// Exists only while OnRollover runs: it is created at the start and set back to null in
        /// the finally block, so between runs OnCancel has nothing to cancel.
        /// </summary>
        private CancellationTokenSource tokenSource;

        #region Bindable Properties
        [Bindable("connections")]
        private Connection[] Connections
        {
            get => connections;
            set => SetValue(ref connections, value);
        }
        
        [Bindable("selectedConnections")]
        private ObservableCollection<Connection> SelectedConnections
        {
            get => selectedConnections;
            set => SetValue(ref selectedConnections, value);
        }
        
        [Bindable("rolloverMethod")]
        private RolloverMethod RolloverMethod
        {
            get => rolloverMethod;
            set => SetValue(ref rolloverMethod, value);
        }

        [Bindable("daysTillExpiration")]
        private int DaysTillExpiration
        {
            get => daysTillExpiration;
            set => SetValue(ref daysTillExpiration, value);
        }
        
        [Bindable("direction")]
        private RolloverDirection Direction
        {
            get => direction;
            set => SetValue(ref direction, value);
        }
        
        [Bindable("drawingsPriceAdjustment")]
        private RolloverPriceAdjustment DrawingsPriceAdjustment
        {
            get => drawingsPriceAdjustment;
            set => SetValue(ref drawingsPriceAdjustment, value);
        }
        
        [Bindable("drawingsPriceAdjustmentOffset")]
        private int DrawingsPriceAdjustmentOffset
        {
            get => drawingsPriceAdjustmentOffset;
            set => SetValue(ref drawingsPriceAdjustmentOffset, value);
        }
        
        /// <summary>
        /// Bound under the key "error" rather than its property name; holds the text from
        /// GetValidationError, or null when the inputs pass.
        /// </summary>
        [Bindable("error")]
        private string ErrorText
        {
            get => errorText;
            set => SetValue(ref errorText, value);
        }
        
        /// <summary>
        /// Percentage text with one decimal place in the current culture, for example 0.25 becomes
        /// 25.0 with the culture's percent sign; null when no rollover is running.
        /// </summary>
        [Bindable("progress")]
        private string Progress
        {
            get => progress;
            set => SetValue(ref progress, value);
        }
        
        /// <summary>
        /// Set once the select-all item is checked; it makes CoreOnConnectionStateChanged rebuild
        /// the selection from every connected connection instead of only dropping disconnected
        /// ones.
        /// </summary>
        [Bindable("isAllConnectionsSelected")]
        private bool IsAllConnectionsSelected
        {
            get => isAllConnectionsSelected;
            set => SetValue(ref isAllConnectionsSelected, value);
        }
        
        
        [Bindable("selectConnectionCommand")]
        private ICommand SelectConnectionCommand
        {
            get => selectConnectionCommand;
            set => SetValue(ref selectConnectionCommand, value);
        }
        
        /// <summary>
        /// Bound under the generic key "command"; this is the command that runs OnRollover.
        /// </summary>
        [Bindable("command")]
        private ICommand RolloverCommand
        {
            get => rolloverCommand;
            set => SetValue(ref rolloverCommand, value);
        }
        
        [Bindable("cancelCommand")]
        private ICommand CancelCommand
        {
            get => cancelCommand;
            set => SetValue(ref cancelCommand, value);
        }

        #endregion
        
        
		/// <summary>
		/// The connection list starts as an empty array rather than null. Subscribing to the view
		/// model's own PropertyChanged makes each bindable assignment that raises it rerun
		/// Validate.
		/// </summary>
		public FuturesRolloverViewModel(Action<object> onCancel)
		{
			this.onCancel = onCancel;

			SelectConnectionCommand = new BindingCommand(OnSelectConnection);
			RolloverCommand = new BindingCommand(OnRollover);
			CancelCommand = new BindingCommand(OnCancel);
			
			Connections = [];
			PropertyChanged += OnPropertyChanged;
			
			// Platform connection state changes keep Connections and the selection current while
			// this view model exists.
			Core.Instance.Connections.ConnectionStateChanged += CoreOnConnectionStateChanged;
		}
		
		
		/// <summary>
		/// Resets the form: takes the connected connections, clears the selection, and restores
		/// ByVolume, Forward, the default days and a Difference adjustment with zero offset.
		/// Because the selection is empty here, the closing Validate leaves "There are no selected
		/// connections" whenever any connection is connected, and "There are no connections"
		/// otherwise.
		/// </summary>
		public void Populate()
		{
			Connections = Core.Instance.Connections.Connected;
			SelectedConnections = [];

			RolloverMethod		= RolloverMethod.ByVolume;
			DaysTillExpiration	= DEFAULT_DAYS_TILL_EXPIRATION;
			Direction			= RolloverDirection.Forward;
			
			DrawingsPriceAdjustment = RolloverPriceAdjustment.Difference;
			DrawingsPriceAdjustmentOffset = 0;
			
			Validate();
		}


		
            /// <summary>
            /// Handles connection menu items: a null Tag stands for all connections, a Connection
            /// Tag toggles that one connection, and any other argument is ignored.
            /// </summary>
            private void OnSelectConnection(object obj)
            {
	            if (obj is not NativeMenuItem item)
	            {
	            	return;
	            }
	            
                // Select-all replaces the whole collection rather than editing it, so the new
                // instance goes through the property setter; this branch returns before the
                // explicit Validate below.
                if (item.Tag is null)
                {
                    if (item.Checked)
                    {
	                    SelectedConnections = [ ..Connections ];
	                    IsAllConnectionsSelected = true;
                    }
                    else
                    {
	                    SelectedConnections = [ ];
	                    IsAllConnectionsSelected = false;
                    }
	                
                	return;
                }
                 
                if (item.Tag is not Connection connection)
                {
	                return;
                }

                // Unchecking one connection clears IsAllConnectionsSelected, so the next
                // connection change keeps the current selection.
                if (item.Checked)
                {
                    SelectedConnections.Add(connection);
                }
                else
                {
                    SelectedConnections.Remove(connection);
                    IsAllConnectionsSelected = false;
                }

                // Add and Remove change the collection in place without assigning the property, so
                // validation is triggered here by hand.
                Validate();
            }

            
            /// <summary>
            /// Works in three stages: collect allowed symbols per plugin, build one rollover map
            /// for their union, then apply each plugin's share of that map. Every exit path,
            /// including cancellation and exceptions, passes through the finally block, which
            /// clears Progress and the token source and shows the accumulated message.
            /// </summary>
            private void OnRollover(object obj)
            {
                var message = _("Rollover finished");
                
                try
                {
                    // Progress starts at 0.0 percent before any lookup, and a fresh token source
                    // is made per run so an earlier cancellation does not carry over.
                    Progress = 0.ToString("P1", CultureInfo.CurrentCulture);
                    tokenSource = new CancellationTokenSource();
                    
                    // Plugins from all workspaces are flattened into one array; with none, the run
                    // stops and the finally block reports zero rolled futures.
                    var plugins = Application.Instance.Workspaces.SelectMany(w => w.Plugins).ToArray();
                    if (!plugins.Any()) 
                    {
	                    message += ": 0 " + _("futures were rolled because there were no opened plugins");
	                    return;
                    }

                    // symbols is the union across plugins, so a symbol used by two plugins is
                    // looked up once, while the dictionary records each plugin that uses it.
                    var symbols = new HashSet<Symbol>();
                    var allowedForRolloverSymbolsByPlugin = new Dictionary<IPlugin, HashSet<Symbol>>();
                    foreach (var plugin in plugins) 
                    {
	                    if (tokenSource.IsCancellationRequested)
	                    {
		                    return;
	                    }
	                    
                        // A plugin that does not implement IAbleToRollover yields no symbols and
                        // is skipped.
                        var pluginSymbols = (plugin as IAbleToRollover)?.GetUsedSymbols()?
                            .Where(IsSymbolAllowedToRollover)
                            .ToArray();

                        if (pluginSymbols == null || !pluginSymbols.Any()) 
                        {
                        	continue;
                        }

                        foreach (var symbol in pluginSymbols)
                        {
	                        if (tokenSource.IsCancellationRequested)
	                        {
		                        return;
	                        }
	                        
                            symbols.Add(symbol);

                            // Only plugins that contribute at least one allowed symbol get an
                            // entry, which is why the later cast to IAbleToRollover holds for
                            // every key.
                            if (!allowedForRolloverSymbolsByPlugin.TryGetValue(plugin, out var pluginSymbols0))
                            {
	                            allowedForRolloverSymbolsByPlugin.Add(plugin, pluginSymbols0 = []);
                            }

                            pluginSymbols0.Add(symbol);
                        }
                    }

                    // ByVolume uses the volume comparison; every other method, including Expired,
                    // ExpiringSoon and All, uses the expiration-based creator, which follows
                    // Direction.
                    IDictionary<Symbol, Symbol> rolloverMap = RolloverMethod switch
                    {
                        RolloverMethod.ByVolume => new VolumeRolloverMapCreator(this).CreateRolloverMap(symbols, tokenSource.Token),
                        _ => new GeneralRolloverMapCreator(this).CreateRolloverMap(symbols, tokenSource.Token)
                    };

                    // A null map means the creator saw cancellation; the run ends and the message
                    // stays the bare "Rollover finished" text.
                    if (rolloverMap is null)
                    {
                        return;
                    }

                    // Each plugin gets a map limited to its own symbols that have a replacement;
                    // if a plugin uses A and B but only A was mapped, it receives just A and A's
                    // new contract.
                    foreach (var (plugin, pluginSymbols) in allowedForRolloverSymbolsByPlugin)
                    {
	                    if (tokenSource.IsCancellationRequested)
	                    {
		                    return;
	                    }
	                    
                        var symbolMap = new Dictionary<Symbol, Symbol>();
                        foreach (var symbol in pluginSymbols) 
                        {
                            if (rolloverMap.TryGetValue(symbol, out var newSymbol)) 
                            {
                                symbolMap.Add(symbol, newSymbol);
                            }
                        }

                        // Plugins with nothing to replace are not called. The custom offset is
                        // sent only with the Custom adjustment; any other adjustment sends 0.
                        if (symbolMap.Any()) 
                        {
	                        ((IAbleToRollover)plugin).Rollover(new RolloverParameters
	                        {
		                        SymbolsMap = symbolMap, 
		                        PriceAdjustment = DrawingsPriceAdjustment, 
		                        CustomPriceAdjustmentValue = DrawingsPriceAdjustment == RolloverPriceAdjustment.Custom
			                        ? DrawingsPriceAdjustmentOffset
			                        : 0
	                        }, tokenSource.Token);
                        }
                    }
                    
                    // The count is the number of distinct mapped symbols, not the number of
                    // plugins changed.
                    message += $": {rolloverMap.Count} {_("futures were rolled")}";
                }
                catch (Exception ex)
                {
                    // A failure in either stage is logged and its recursive message appended to
                    // the result text instead of leaving the command.
                    Core.Instance.Loggers.Log(ex, "Futures rollover");
                    message += ": " + ex.GetMessageRecursive();
                }
                finally
                {
	                // Runs on every exit path, so a cancelled run still ends with the message box
	                // carrying only the base text.
	                Progress = null;
	                tokenSource = null;
                    if (!string.IsNullOrEmpty(message))
                    {
                        Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                        {
                            Message		= message,
                            Buttons		= MessageBoxButton.OK,
                            AllowShowNextTime	= false,
                            WindowDefaultPositionType	= NativeWindowDefaultPositionType.CenterWindow
                        });
                        Core.Instance.Loggers.Log(message);
                    }
                }
            }

            /// <summary>
            /// Cancels a running rollover if there is one, then invokes the constructor's callback
            /// when one was supplied.
            /// </summary>
            private void OnCancel(object obj)
            {
	            tokenSource?.Cancel();
	            onCancel?.Invoke(obj);
            }

            private void Validate()
            {
                ErrorText = GetValidationError();
            }

            /// <summary>
            /// Checks run in order, so an empty connection list hides the selection message; a null
            /// SelectedConnections counts as an empty selection.
            /// </summary>
            private string GetValidationError()
            {
                if (Connections == null || !Connections.Any())
                {
                    return "There are no connections";
                }

                if (SelectedConnections == null || !SelectedConnections.Any())
                {
                    return "There are no selected connections";
                }

                return null;
            }
            
            /// <summary>
            /// Revalidates on any property change, so Progress updates during a rollover rerun it
            /// as well.
            /// </summary>
            private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
            {
                Validate();
            }


            /// <summary>
            /// Refreshes Connections on every state change. With select-all active the selection is
            /// rebuilt from the connected list, so new connections join it; otherwise only a
            /// connection that has just disconnected is removed, and newly connected ones stay
            /// unselected.
            /// </summary>
            private void CoreOnConnectionStateChanged(object sender, ConnectionStateChangedEventArgs e)
            {
	            Connections = Core.Instance.Connections.Connected;

	            if (IsAllConnectionsSelected)
	            {
		            SelectedConnections = [ ..Connections ];
		            return;
	            }

	            if (e.NewState is ConnectionState.Disconnected && sender is Connection connection)
	            {
		            SelectedConnections.Remove(connection);
	            }
            }

            /// <summary>
            /// Filter for each plugin symbol: it must pass the platform's own rollover check,
            /// belong to a selected connection, and match the chosen method.
            /// </summary>
            private bool IsSymbolAllowedToRollover(Symbol symbol)
            {
                if (!symbol.IsAllowedForRollover())
                {
                    return false;
                }

                // A null selection skips the connection check, while an empty selection makes All
                // true for every symbol and so rejects all of them.
                if (SelectedConnections is not null && SelectedConnections.All(c => c.Id != symbol.ConnectionId)) 
                {
                    return false;
                }

                // ExpiringSoon also accepts contracts that already expired, since their day
                // difference is negative; with 3 days, a contract expiring in 2.5 days or one
                // expired a day ago (-1) passes, one expiring in 4 days does not. ByVolume and All
                // accept whatever got this far.
                return RolloverMethod switch
                {
                    RolloverMethod.Expired		=> symbol.ExpirationDate < Core.Instance.TimeUtils.DateTimeUtcNow,
                    RolloverMethod.ExpiringSoon	=> (symbol.ExpirationDate - Core.Instance.TimeUtils.DateTimeUtcNow).TotalDays <= DaysTillExpiration,
                    RolloverMethod.All			=> true,
                    RolloverMethod.ByVolume		=> true,
                    _ => false
                };
            }
            
            /// <summary>
            /// Base for the two map builders; each keeps the view model to read Direction and write
            /// Progress, and returns null when it detects cancellation.
            /// </summary>
            private abstract class RolloverMapCreator
            {
				private protected readonly FuturesRolloverViewModel ViewModel;
				
				protected RolloverMapCreator(FuturesRolloverViewModel viewModel)
                {
                    ViewModel = viewModel;
                }
            
                public abstract IDictionary<Symbol, Symbol> CreateRolloverMap(ICollection<Symbol> symbols, CancellationToken cancellationToken);
            }


            private class GeneralRolloverMapCreator : RolloverMapCreator
            {
	            public GeneralRolloverMapCreator(FuturesRolloverViewModel viewModel) : base(viewModel)
	            {
	            }
	            
	            
                /// <summary>
                /// Fetches each symbol's contract chain, restricted to its contract type and sorted
                /// by expiration, and maps the symbol to its neighbour in the chosen direction.
                /// Symbols with no contracts or no neighbour are left out. Keys cannot repeat
                /// because the caller passes a HashSet.
                /// </summary>
                public override IDictionary<Symbol, Symbol> CreateRolloverMap(ICollection<Symbol> symbols, CancellationToken cancellationToken)
                {
                    var map = new Dictionary<Symbol, Symbol>();
                    var symbolCounter = 0.0;
                    
                    foreach (var symbol in symbols)
                    {
                        try
                        {
                            var contracts = Core.Instance.GetFutureContracts(new GetFutureContractsRequestParameters
                                {
                                    ConnectionId	= symbol.ConnectionId,
                                    ExchangeId		= symbol.ExchangeId,
                                    UnderlierId		= symbol.UnderlierId,
                                    Root			= symbol.Root,
                                    CancellationToken = cancellationToken
                                })?
                                .Where(c => c.FutureContractType == symbol.FutureContractType)
                                .OrderBy(c => c.ExpirationDate)
                                .ToArray();


                            // Checked after the request, so cancellation returns null and discards
                            // entries already mapped.
                            if (cancellationToken.IsCancellationRequested)
                            {
	                            return null;
                            }

                            if (contracts == null || !contracts.Any())
                            {
                                continue;
                            }

                            var newSymbol = FindSymbolToRollover(symbol, contracts);
                            if (newSymbol == null)
                            {
                                continue;
                            }
                            
                            // The chosen contract is requested again by its id on its own
                            // connection, and that returned symbol is what the map stores.
                            newSymbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters()
                            {
	                            SymbolId = newSymbol.Id, 
	                            CancellationToken = cancellationToken
                            }, newSymbol.ConnectionId);

                            map.Add(symbol, newSymbol);
                        }
                        finally
                        {
	                        // Progress counts every processed symbol, skipped or not; with 4
	                        // symbols it steps through 25, 50, 75 and 100 percent.
	                        ViewModel.Progress = ((symbolCounter += 1d) / symbols.Count).ToString("P1", CultureInfo.CurrentCulture);
                        }
                    }

                    return map;
                }

                /// <summary>
                /// contracts is sorted by ascending expiration, so Forward takes the nearest later
                /// contract and any other direction the nearest earlier one; with March, June and
                /// September contracts and a June symbol, Forward gives September and Backward
                /// gives March.
                /// </summary>
                private Symbol FindSymbolToRollover(Symbol symbol, Symbol[] contracts)
                {
                    return ViewModel.Direction switch
                    {
                        RolloverDirection.Forward => contracts.FirstOrDefault(c => c.ExpirationDate > symbol.ExpirationDate),
                        _ => contracts.LastOrDefault(c => c.ExpirationDate < symbol.ExpirationDate)
                    };
                }
            }


            private class VolumeRolloverMapCreator : RolloverMapCreator
            {
	            /// <summary>
	            /// Total wait for volume data, which WaitForVolume splits into ten slices.
	            /// </summary>
	            private const int WAITING_TIME_MS = 10 * 1000;
	            
	            public VolumeRolloverMapCreator(FuturesRolloverViewModel viewModel) : base(viewModel)
	            {
	            }
                
                
                /// <summary>
                /// Works in two halves: it first fetches each symbol's contract chain, then
                /// subscribes to all those contracts, waits, and maps each symbol to its
                /// highest-volume contract when that volume is strictly greater than the symbol's
                /// own. Direction plays no part here.
                /// </summary>
                public override IDictionary<Symbol, Symbol> CreateRolloverMap(ICollection<Symbol> symbols, CancellationToken cancellationToken)
                {
	                var allContracts = new HashSet<Symbol>();
	                var contractsBySymbol = new Dictionary<Symbol, List<Symbol>>();
	                var counter = 0;

	                foreach (var symbol in symbols)
	                {
		                try
		                {
			                var contracts = Core.Instance.GetFutureContracts(new GetFutureContractsRequestParameters
			                {
				                ConnectionId = symbol.ConnectionId,
				                ExchangeId = symbol.ExchangeId,
				                UnderlierId = symbol.UnderlierId,
				                Root = symbol.Root,
				                CancellationToken = cancellationToken
			                })?.Where(c => c.FutureContractType == symbol.FutureContractType).ToList();
                        
			                // A symbol without a contract list gets no entry in contractsBySymbol
			                // and is never mapped.
			                if (contracts == null) 
			                {
				                continue;
			                }

			                foreach (var contract in contracts)
			                {
				                allContracts.Add(contract);
			                }

			                contractsBySymbol[symbol] = contracts;

			                if (cancellationToken.IsCancellationRequested)
			                {
				                return null;
			                }
		                }
		                finally
		                {
			                // This phase fills the first half of the bar: with 4 symbols each one
			                // adds 12.5 percent, ending at 50.
			                ViewModel.Progress = ((counter += 1) / 2.0 / symbols.Count).ToString("P1", CultureInfo.CurrentCulture);
		                }
	                }


	                var result = new Dictionary<Symbol, Symbol>();
	                
	                try 
	                {
		                // The handler below is empty, so subscribing is the step that matters; the
		                // finally block removes the subscription from every contract even when the
		                // wait or a lookup throws.
		                foreach (var symbol in allContracts)
		                {
			                symbol.NewLast += OnNewLast;
		                }

		                // Blocks the calling thread for up to the full waiting time.
		                WaitForVolume(WAITING_TIME_MS, cancellationToken);

		                if (cancellationToken.IsCancellationRequested)
		                {
			                return null;
		                }
		                
		                foreach (var (symbol, contracts) in contractsBySymbol)
		                {
			                // The symbol's own volume must be known for a comparison, otherwise
			                // the symbol stays unmapped.
			                if (double.IsNaN(symbol.Volume))
			                {
				                continue;
			                }
			                
			                var contractsWithVolume = contracts.Where(c => !double.IsNaN(c.Volume)).ToList();
			                if (!contractsWithVolume.Any()) 
			                {
				                continue;
			                }

			                // On equal volumes the later contract in the list wins, because c1 is
			                // kept only when strictly larger; for volumes 100, 300, 300 the third
			                // contract is chosen.
			                var bestSymbol = contractsWithVolume.Aggregate((c1, c2) => c1.Volume > c2.Volume ? c1 : c2);

			                // No entry when the symbol itself has the most volume or the best
			                // contract only ties it; own volume 500 against a best of 500 keeps
			                // the current contract.
			                if (bestSymbol.Equals(symbol) || bestSymbol.Volume <= symbol.Volume)
			                {
				                continue;
			                }
			                        
			                // As in the general creator, the winner is requested again by id and
			                // that result is stored.
			                bestSymbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters
			                {
				                SymbolId = bestSymbol.Id, 
				                CancellationToken = cancellationToken
			                }, bestSymbol.ConnectionId);
			                result.Add(symbol, bestSymbol);
		                }
	                }
	                finally
	                {
		                foreach (var symbol in allContracts)
		                {
			                symbol.NewLast -= OnNewLast;
		                }
	                }
	                
	                return result;

                    void OnNewLast(Symbol symbol, Last last)
                    {
                        // nothing
                    }
                }
                
                
				/// <summary>
				/// Sleeps in ten equal slices of duration, moving progress from 50 to 100 percent
				/// in 5-point steps; with 10 000 ms each slice is 1 000 ms.
				/// </summary>
				private void WaitForVolume(int duration, CancellationToken cancellationToken)
				{
					var time = 0;
					while (time < 10)
					{
						// Wait with the token throws OperationCanceledException once cancellation
						// is requested, which leaves this method and reaches the handler in
						// OnRollover; the check below covers a request that arrives right after a
						// slice completes.
						Task.Delay(duration / 10, cancellationToken).Wait(cancellationToken);
						if (cancellationToken.IsCancellationRequested)
						{
							break;
						}
						
						// time is incremented before use, so the first slice shows 55.0 percent
						// and the tenth 100.0.
						ViewModel.Progress = (0.5 + ++time * 0.05).ToString("P1", CultureInfo.CurrentCulture);
					}
				}
            }
    }
}
