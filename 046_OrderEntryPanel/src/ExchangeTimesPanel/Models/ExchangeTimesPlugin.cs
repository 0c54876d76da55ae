/*
 * Wires the exchange-times feature together. The constructor builds the default exchange list, an
 * ExchangeManager bound to the terminal time-zone service, a ContextMenuService over the manager's
 * available exchanges, and an ExchangeViewer. Initialize must follow construction: it seeds the
 * manager with every default exchange and then subscribes the handlers. From then on, a menu click
 * becomes a manager call. The manager's select, unselect, update and move events become
 * ExchangeViewer Add, Remove, Update and UpdatePosition calls, which in turn raise the viewer's
 * own view-model events.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Plugins;

namespace ExchangeTimesPanel.Models
{
    sealed class ExchangeTimesPlugin : IDisposable
    {
        private const MovePosition MOVE_POSITION = MovePosition.ToTop;

        internal ExchangeRepository DefaultExchanges { get; private set; }
        internal ExchangeManager ExchangeManager { get; private set; }
        internal ContextMenuService ContextMenuService { get; private set; }
        internal ExchangeViewer ExchangeViewer { get; private set; }

        public ExchangeTimesPlugin(ServiceCollection services)
        {
            DefaultExchanges = new ExchangeRepository();
            ExchangeManager = new ExchangeManager(services.TerminalTimeZone);
            // The menu service receives the manager's AvailableExchanges before Initialize adds
            // the default exchanges to the manager.
            ContextMenuService = new ContextMenuService(ExchangeManager.AvailableExchanges);
            ExchangeViewer = new ExchangeViewer();
        }

        /// <summary>
        /// Exchanges are added before any manager handler is attached, so whatever the manager
        /// raises while these AddExchange calls run never reaches the viewer.
        /// </summary>
        internal void Initialize()
        {
            foreach (var exchange in DefaultExchanges.Repository)
            {
                ExchangeManager.AddExchange(exchange, CreationType.System);
            }

            ContextMenuService.OnAllExchangeItemClick += ContextMenuService_OnAllExchangeSelected;
            ContextMenuService.OnExchangeItemClick += ContextMenuService_OnExchangeSelected;
            ContextMenuService.OnHideExchangeClick += ContextMenuService_OnHideExchangeClick;
            ContextMenuService.OnMoveExchangeClick += ContextMenuService_OnMoveExchangeClick;

            ExchangeManager.OnExchangeSelected += ExchangeManager_OnExchangeSelected;
            ExchangeManager.OnExchangeUnselected += ExchangeManager_OnExchangeUnselected;
            ExchangeManager.OnExchangeUpdated += ExchangeManager_OnExchangeUpdated;
            ExchangeManager.OnExchangeMoved += ExchangeManager_OnExchangeMoved;
        }

        private void ExchangeManager_OnExchangeMoved(Exchange exchange, int index)
        {
            ExchangeViewer.UpdatePosition(exchange, index);
        }

        private void ContextMenuService_OnMoveExchangeClick(ItemContextParams obj)
        {
            // Every move request asks for position 0. The viewer gets whatever index the manager
            // then reports through OnExchangeMoved.
            var position = 0;
            ExchangeManager.MoveSelectedExchange(position, obj.Group, obj.Name);
        }

        private void ContextMenuService_OnHideExchangeClick(ItemContextParams obj)
        {
            ExchangeManager.UnSelectExchange(obj.Group, obj.Name);
        }

        private void ExchangeManager_OnExchangeUpdated(Exchange obj)
        {
            ExchangeViewer.Update(obj);
        }

        private void ExchangeManager_OnExchangeUnselected(Exchange obj)
        {
            ExchangeViewer.Remove(obj);
        }

        private void ExchangeManager_OnExchangeSelected(Exchange obj)
        {
            ExchangeViewer.Add(obj);
        }

        private void ContextMenuService_OnExchangeSelected(NativeMenuItem item)
        {
            // The clicked item's Tag holds its group menu item, and that item's Tag holds the
            // group name. Only the items are null-checked, so a group item whose Tag is null
            // throws here. A null item yields null names and falls through to UnSelectExchange.
            var group = item?.Tag as NativeMenuItem;
            string exchangeGroupName = group?.Tag.ToString();
            string exchangeName = item?.Text;

            if (item != null && item.Checked)            
                ExchangeManager.SelectExchange(exchangeGroupName, exchangeName);            
            else            
                ExchangeManager.UnSelectExchange(exchangeGroupName, exchangeName);           
        }

        private void ContextMenuService_OnAllExchangeSelected(NativeMenuItem groupItem)
        {
            string exchangeGroupName = groupItem.Tag.ToString();
            // Reads the checked state of the group's All item, matched by its Text. If the group
            // has no such item, the result is null and the whole group is unselected.
            bool? isSelected = groupItem.Items.Find(i => i.Text == ContextMenuService.AllMenuItemName)?.Checked;
            if (isSelected == true)
                ExchangeManager.SelectGroupExchange(exchangeGroupName);
            else
                ExchangeManager.UnSelectGroupExchange(exchangeGroupName);
        }

        public void Dispose()
        {
            DefaultExchanges.Dispose();
            ContextMenuService.OnAllExchangeItemClick -= ContextMenuService_OnAllExchangeSelected;
            ContextMenuService.OnExchangeItemClick -= ContextMenuService_OnExchangeSelected;
        }

        internal void Populate(List<ExchangeInfo> selectedExchanges, List<ExchangeInfo> storedExchanges)
        {
            ExchangeManager.Populate(selectedExchanges, storedExchanges);
        }

        internal void Clear()
        {
            ExchangeManager.Clear();
        }
    }
}
