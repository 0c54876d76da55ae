extern alias Host;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ControlCenter.ViewControllers
{
    /// <summary>
    /// The control center's search field (its class is not in the sources), written from ControlCenter's calls: a search
    /// opens the side bar in its search mode on the text (panels and symbols), with the control center's action that
    /// rebuilds the favourite panels; the opened side bar is kept as SearchPlugin. Key presses are passed on (KeyPress).
    /// </summary>
    internal class SearchPluginsViewController : SearchFieldViewController
    {
        private readonly Action updateFavorites;

        public SearchPluginsViewController(IHtmlBindable bindedObject, string elementId, Action updateFavorites)
            : base(bindedObject, elementId)
        {
            this.updateFavorites = updateFavorites;
        }

        public event JavaScriptHandler KeyPress;

        public IPlugin SearchPlugin { get; private set; }

        public void Localize() => this.BindedObject.UpdateHtml(this.MainElementId, HtmlAction.SetAttributePlaceHolder, loc._("Search"));

        protected override void OnKeyPress(string elementId, object args)
        {
            base.OnKeyPress(elementId, args);
            this.KeyPress?.Invoke(elementId, args);
        }

        protected override void Search(CancellationToken token)
        {
            if (string.IsNullOrEmpty(this.Text) || token.IsCancellationRequested)
                return;

            Rectangle bounds = this.Bounds;
            this.SearchPlugin = Host::TradingPlatform.PresentationLayer.Application.Instance.CreatePlugin("SideBarPlugin",
                new PluginParameters("PARAMETER", this.Text)
                    .Add("POSITION", new Point(bounds.X, bounds.Bottom))
                    .Add("PARAMETERS_LIST", new List<IPluginInfoBase>(Host::TradingPlatform.PresentationLayer.Application.Instance.PluginsAndTemplates))
                    .Add("UPDATE_ACTION", this.updateFavorites));
        }
    }
}
