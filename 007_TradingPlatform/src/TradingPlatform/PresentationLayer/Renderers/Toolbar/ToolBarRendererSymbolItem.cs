namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using BusinessLayer;
    using BusinessLayer.Native;
    using Plugins;
    using Plugins.NAML;
    using Plugins.ViewControllers;
    using Plugins.ViewControllers.Lookup;

    /// <summary>
    /// Toolbar item that contains symbol
    /// </summary>
    public class ToolBarRendererSymbolItem : ToolBarRendererBaseLookupItem, ICurrentSymbol
    {
        private ToolBarRendererSymbolItemType itemType;
        private SymbolLookupViewControllerFiltration filtration;
        /// <summary>
        /// This value is passed to the lookup on every open, so a change takes effect the next time
        /// the lookup is shown.
        /// </summary>
        public bool AddHistoricaSymbols = false;

        /// <summary>
        /// Gets or sets the current symbol.
        /// </summary>
        /// <value>
        /// The current symbol.
        /// </value>
        public Symbol CurrentSymbol
        {
            // A SelectedObject that is not a Symbol reads back as null here.
            get => this.SelectedObject as Symbol;
            set => this.SelectedObject = value;
        }

        /// <summary>
        /// Gets or sets the type of the item.
        /// </summary>
        /// <value>
        /// The type of the item.
        /// </value>
        public ToolBarRendererSymbolItemType ItemType 
        { 
            get => this.itemType; 
            set => this.itemType = value; 
        }

        /// <summary>
        /// Gets the main text.
        /// </summary>
        /// <value>
        /// The main text.
        /// </value>
        protected override string MainText => this.CurrentSymbol?.Name;

        /// <summary>
        /// Gets or sets the filtration.
        /// </summary>
        /// <value>
        /// The filtration.
        /// </value>
        public SymbolLookupViewControllerFiltration Filtration 
        { 
            get => this.filtration; 
            set => this.filtration = value;
        }

        /// <summary>
        /// Occurs when [on do drag drop].
        /// </summary>
        public event Action<object[]> OnDoDragDrop;

        #region Overrides of LookupItem

        /// <summary>
        /// Mouses the click action.
        /// </summary>
        protected override void MouseClickAction()
        {
            base.MouseClickAction();

            // The lookup opens 8 pixels up and to the left of the item's corner, in screen
            // coordinates, and it receives the current selection so that selection can be
            // preselected.
            PluginParameters pluginParameters = new PluginParameters()
                .Add(g.qf.낒냑(), new Action<IList<Symbol>>(this.OnSymbolsSelected))
                .Add(g.qf.낡(), parentToolbar.PointToScreen(this.ClientRectangle.X - 8, this.ClientRectangle.Y - 8))
                .Add(g.qf.냞낺(), SelectionMode.SingleSelect)
                .Add(g.qf.냣날(), this.SelectedObject)
                .Add(g.qf.냞낚(), this.AddHistoricaSymbols);

            // The filtration parameter is only added when one is set, so the lookup falls back to
            // its own default when it is missing.
            if (this.Filtration != null)
            {
                pluginParameters.Add(g.qf.냀낾(), this.Filtration);
            }

            string name = g.qf.낤날();

            // Options and Futures items open a different lookup plugin; every other item type
            // opens the default one.
            if (this.ItemType == ToolBarRendererSymbolItemType.Options)
                name = g.qf.낟냃();
            else if (this.ItemType == ToolBarRendererSymbolItemType.Futures)
                name = g.qf.낟냒();

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = name,
                Parameters = pluginParameters,
                Owner = this.Owner,
            });
        }

        #endregion
        
        #region Overrides of ToolBarRendererBaseItem

        /// <summary>
        /// Processes the mouse move.
        /// </summary>
        /// <param name="e">The <see cref="NativeMouseEventArgs"/> instance containing the event data.</param>
        public override bool ProcessMouseMove(NativeMouseEventArgs e)
        {
            // While the left button is held over the main area, each mouse move raises the drag
            // event, so handlers may receive it more than once for a single drag.
            if (e.Button == NativeMouseButtons.Left && this.mainRectangle.Contains(e.Location))
                this.OnDoDragDrop?.Invoke(new object[] { this });

            return base.ProcessMouseMove(e);
        }

        /// <summary>
        /// Gets the context menu items strings.
        /// </summary>
        /// <returns></returns>
        protected override List<NativeMenuItem> GetContextMenuItems()
        {
            return new List<NativeMenuItem>
            {
                new NativeMenuItem
                {
                    Text = loc._(g.qf.낟넇(), null, g.qf.낟냾()),
                    Action = new NativeMenuItemHandler(this.CopySymbolNameToClipboard),
                },
            };
        }

        #endregion
        
        /// <summary>
        /// Shows the lookup.
        /// </summary>
        public void ShowLookup()
        {
            // This opens the same lookup that a click opens, with the same parameters.
            this.MouseClickAction();
        }
        
        #region Event handlers

        /// <summary>
        /// Applies the symbols selected in the lookup.
        /// </summary>
        /// <param name="symbols">The symbols.</param>
        private void OnSymbolsSelected(IList<Symbol> symbols)
        {
            // The lookup runs in single-select mode, so only the first symbol is used, and an
            // empty list clears the current symbol.
            Symbol symbol = symbols.FirstOrDefault();
            if (symbol != null)
            {
                TaskFactory factory = new TaskFactory();
                // Loading the symbol from Core runs off the calling thread, so CurrentSymbol is
                // set later, on a worker thread.
                factory.StartNew(() =>
                {
                    // The symbol is fetched again by id and connection rather than taking the
                    // lookup's own instance as it stands.
                    Symbol cachedSymbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = symbol.Id }, symbol.ConnectionId);
                    this.CurrentSymbol = cachedSymbol;
                });
            }
            else
            {
                this.CurrentSymbol = null;
            }
        }
        
        /// <summary>
        /// Copies the current symbol name to the clipboard.
        /// </summary>
        /// <param name="item">The item.</param>
        private void CopySymbolNameToClipboard(NativeMenuItem item)
        {
            // Any clipboard failure is swallowed, so the menu action never throws.
            try
            {
                if (this.CurrentSymbol != null)
                    this.Owner?.Window?.ClipboardManager?.SetTextToClipboard(this.CurrentSymbol.Name);
            }
            catch
            {
                // ignored
            }
        }

        #endregion
    }
}
