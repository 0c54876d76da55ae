/*
 * Shows a connection group in the recent-connections element, with each new row inserted before
 * the existing ones. It behaves like a group row except for its context menu. The menu has one
 * item, which raises OnRemoveClick with the group name and this controller and leaves the removal
 * to whoever handles the event.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace ConnectionScreenPlugin.ViewControllers
{
    internal class RecentConnectionViewController : GroupConnectionViewController
    {
        public event Action<string, RecentConnectionViewController> OnRemoveClick;

        /// <summary>
        /// This is the same ":container" id as the base uses, recomputed because the base field is
        /// private.
        /// </summary>
        protected override string ContainerId => this.containerId;
        protected override HtmlInsertPosition HtmlInsertPosition => HtmlInsertPosition.Prepend;

        private readonly string containerId;

        public RecentConnectionViewController(
            IHtmlBindable bindedObject,
            List<ConnectionInfo> connectionInfo,
            Action<ConnectionInfo> setCurrentConnectionInfoDelegate,
            Action favoriteChangedCallback)
            : base(bindedObject, connectionInfo, setCurrentConnectionInfoDelegate, favoriteChangedCallback, "recent_connections_container")
        {
            this.containerId = base.ElementId + ":container";
        }

        protected override void OnContextMenu(string elementId, object args)
        {
            var contextMenu = new NativeContextMenu()
            {
                MenuType = ContextMenuType.Default,
                Items = new()
                {
                    new NativeMenuItem()
                    {
                        Text = loc._("Remove from Recent"),
                        Action = (e) => this.OnRemoveClick?.InvokeSafely(this.connectionGroup, this)
                    },
                }
            };

            var openPluginCommand = new ApplicationCommandOpenPlugin()
            {
                Name = "ContextMenuPlugin",
                Parameters = new PluginParameters("PARAMETER", contextMenu)
                    .Add("POSITION", contextMenu.Position),
            };

            Application.Instance.SendCommand(openPluginCommand);
        }
    }
}
