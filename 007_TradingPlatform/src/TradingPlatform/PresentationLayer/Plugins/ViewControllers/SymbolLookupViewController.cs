/*
 * Lets the user pick one trading symbol: clicking the combo opens the SymbolLookup plugin through
 * an application command, and its callback hands the first picked symbol to SetSymbolAsync. That
 * method shows the symbol at once with a loading icon, fetches the full symbol from Core on a
 * background task and assigns it to SelectedSymbol, unless the lookup was reopened in the
 * meantime. The CancellationTokenSource is replaced on each combo click, which is how stale loads
 * are dropped. UpdateSelection writes the name and, for fully loaded symbols, the connection name
 * into the HTML, and it runs again whenever the selected symbol raises Updated.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Configuration;
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    /// <summary>
    /// Represents a class for selecting a trading symbol.
    /// </summary>
    public sealed partial class SymbolLookupViewController : LookupViewController
    {
        private readonly string connectionTextId;
        private readonly string buttonId;

        private Symbol symbol;
        private SymbolLookupViewControllerFiltration filtration;

        /// <summary>
        /// Selected Symbol. It can be null.
        /// </summary>
        [Bindable("symbol")]
        public Symbol SelectedSymbol
        {
            get
            {
                return this.symbol;
            }
            set
            {
                // The old value is captured before SetValue so its Updated handler can be
                // detached; assigning the same symbol again returns early, with no events and no
                // redraw.
                Symbol oldValue = this.SelectedSymbol;
                if (!this.SetValue(ref this.symbol, value))
                {
                    return;
                }

                if (oldValue != null)
                {
                    oldValue.Updated -= this.OnSelectedSymbolUpated;
                }

                if (this.SelectedSymbol != null)
                {
                    this.SelectedSymbol.Updated += this.OnSelectedSymbolUpated;
                }

                this.UpdateSelection(this.SelectedSymbol);

                this.OnValueChanged(null);
            }
        }

        /// <summary>
        /// Selected Symbol filtration.
        /// </summary>
        [Bindable("filtration")]
        public SymbolLookupViewControllerFiltration Filtration
        {
            get
            {
                return this.filtration;
            }
            set
            {
                this.SetValue(ref this.filtration, value);
            }
        }

        /// <summary>
        /// Allows historical symbols in the lookup.
        /// </summary>
        public bool AddHistoricaSymbols;

        private bool isLoading;

        /// <summary>
        /// Shows that the symbol is being loaded.
        /// </summary>
        [Bindable("isLoading")]
        private bool IsLoading
        {
            get
            {
                return this.isLoading;
            }
            set
            {
                this.SetValue(ref this.isLoading, value);

                // Swaps the button's icon class for the clock class while loading and back
                // afterwards; unlike the other setters, this runs even when the value didn't
                // change.
                if (this.isLoading)
                {
                    this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.RemoveClass, buttonIcon);
                    this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.AddClass, clockButton);
                }
                else
                {
                    this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.RemoveClass, clockButton);
                    this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.AddClass, buttonIcon);
                }
            }
        }

        /// <summary>
        /// A token to cancel a job.
        /// </summary>
        private CancellationTokenSource cancelToken;

        private Point? SymbolLookupPostionToShow
        {
            get
            {
                Rectangle bounds = this.Bounds;

                // Returns null when the control has no bounds; otherwise returns the top-left
                // corner moved 5 px up and left, so bounds at (100, 40) give (95, 35).
                if (bounds.IsEmpty)
                {
                    return null;
                }

                Point position = bounds.Location;
                position.Offset(-5, -5);

                return position;
            }
        }

        /// <summary>
        /// Creates new instance of <see cref="SymbolLookupViewController" />.
        /// </summary>
        /// <param name="bindedObject">The object to whom will be binded.</param>
        /// <param name="elementId">The current order box identifier on the architect form.</param>
        public SymbolLookupViewController(IHtmlBindable bindedObject, string elementId = "symbol_lookup")
            : base(bindedObject, elementId)
        {
            this.connectionTextId = this.ElementId + connectionPostfix;
            this.buttonId = this.ElementId + buttonPostfix;
            // Created here so SetSymbolAsync has a token even before the combo is first clicked.
            this.cancelToken = new CancellationTokenSource();
        }

        /// <summary>
        /// Prepares to set the symbol.
        /// </summary>
        /// <param name="symbol"></param>
        /// <returns></returns>
        public Task SetSymbolAsync(Symbol symbol)
        {
            // The token is captured when the call is made, so a later combo click that cancels and
            // replaces the source makes this load drop its result; a token already cancelled
            // before the task starts keeps it from running.
            CancellationToken token = this.cancelToken.Token;

            return Task.Factory.StartNew(() =>
            {
                // Shows the passed symbol's name at once; its connection name appears only if the
                // symbol is already fully loaded.
                this.UpdateSelection(symbol);
                this.IsLoading = true;

                Symbol fullSymbol = Core.Instance.GetSymbol(
                    new GetSymbolRequestParameters
                    {
                        SymbolId = symbol.Id
                    },
                    symbol.ConnectionId);

                if (token.IsCancellationRequested)
                {
                    return;
                }

                // When the fetched symbol equals the current selection, the setter would change
                // nothing, so the display is refreshed here to clear the loading state.
                if (Equals(this.SelectedSymbol, fullSymbol))
                {
                    this.UpdateSelection(this.SelectedSymbol);
                    return;
                }

                // The setter redraws the selection, which also clears IsLoading, and raises the
                // value-changed event.
                this.SelectedSymbol = fullSymbol;
            }, token);
        }

        /// <summary>
        /// Localize control.
        /// </summary>
        public void Localize()
        {
            string symbolText = loc._("Symbol");
            this.BindedObject.UpdateHtml(this.comboId, HtmlAction.SetTooltip, symbolText);
            this.BindedObject.UpdateHtml(this.ElementId + textboxPostfix, HtmlAction.SetAttributePlaceHolder, symbolText);
        }

        public override void Dispose()
        {
            // Cancels any pending load, so that load returns without assigning once it reaches its
            // cancellation check, then detaches from Updated; the field is cleared directly,
            // bypassing the setter and its notifications.
            if (this.cancelToken != null)
            {
                this.cancelToken.Cancel();
                this.cancelToken.Dispose();
            }

            if (this.SelectedSymbol != null)
            {
                this.SelectedSymbol.Updated -= this.OnSelectedSymbolUpated;
            }

            this.symbol = null;
            base.Dispose();
        }

        /// <summary>
        /// Shows lookup window. Call it only from plugin!
        /// </summary>
        public void ShowLookup()
        {
#pragma warning disable RS0030 // Do not used banned APIs
            // Opens the lookup through the same path as a user click, with an empty element id and
            // no args.
            this.OnComboClicked(string.Empty, null);
#pragma warning restore RS0030 // Do not used banned APIs
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // Starts with an empty name and connection and a cleared loading icon, then sets the
            // localized texts.
            this.UpdateSelection(null);
            this.Localize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.UpdateSelection(this.SelectedSymbol);
        }

        protected override void OnComboClicked(string elementId, object args)
        {
            if (!this.Enabled)
            {
                return;
            }

            // Cancels an in-flight SetSymbolAsync from an earlier pick and creates a fresh source
            // for the next one.
            if (this.cancelToken != null)
            {
                this.cancelToken.Cancel();
                this.cancelToken.Dispose();
            }

            this.cancelToken = new CancellationTokenSource();

            PluginParameters commandParameters = new PluginParameters()
                .Add("callback", new Action<IList<Symbol>>(this.OnCallback))
                .Add("position", this.SymbolLookupPostionToShow)
                .Add("selectionMode", SelectionMode.SingleSelect)
                .Add("selected", this.SelectedSymbol)
                .Add("addHistorical", this.AddHistoricaSymbols);

            // Filtration is passed only when it is set.
            if (this.Filtration != null)
            {
                commandParameters.Add("filtration", this.Filtration);
            }

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "SymbolLookup",
                Parameters = commandParameters
            });
        }

        private void UpdateSelection(Symbol symbol)
        {
            string text = string.Empty;
            string connection = string.Empty;

            // Null symbols and symbols that are not fully loaded leave the connection text empty;
            // the connection name is looked up only for a symbol in the Fully state whose
            // connection is found.
            if (symbol != null)
            {
                text = symbol.Name;

                if (symbol.State == BusinessObjectState.Fully)
                {
                    Connection con = Core.Instance.Connections[symbol.ConnectionId];
                    if (con != null)
                    {
                        connection = con.Name;
                    }
                }
            }

            this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.SetValueString, text);
            this.BindedObject.UpdateHtml(this.valueTextId, HtmlAction.SetInnerHtml, text);
            this.BindedObject.UpdateHtml(this.connectionTextId, HtmlAction.SetInnerHtml, connection);
            // Every display refresh ends the loading state, including refreshes from
            // SetSymbolAsync's equal-symbol path and from the Updated handler.
            this.IsLoading = false;
        }

        private void OnCallback(IList<Symbol> symbols)
        {
            // Only the first symbol is used, and an empty list clears the selection; the load
            // isn't awaited, so the callback returns before the full symbol arrives.
            Symbol firstSymbol = symbols.FirstOrDefault();

            if (firstSymbol == null)
            {
                this.SelectedSymbol = null;
                return;
            }

            this.SetSymbolAsync(firstSymbol);
        }

        public override ValidateResult IsValid()
        {
            // Valid only once a symbol is selected.
            return this.SelectedSymbol != null ? ValidateResult.Valid : ValidateResult.NotValid("Symbol is required");
        }

        #region Event Handlers

        private void OnSelectedSymbolUpated(Symbol symbol)
        {
            // Redraws from SelectedSymbol rather than from the event's argument.
            this.UpdateSelection(this.SelectedSymbol);
        }

        #endregion
    }
}
