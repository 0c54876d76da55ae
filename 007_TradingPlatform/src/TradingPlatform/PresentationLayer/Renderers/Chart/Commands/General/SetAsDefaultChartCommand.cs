/*
 * A menu item that is always visible and, while it still holds an entity, asks that entity to
 * store itself as the default; it keeps no undo state.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class SetAsDefaultChartCommand : IChartCommand, IDisposable
    {
        /// <summary>
        /// Any ISetAsDefault implementation; a null entity, including after Dispose, disables the
        /// command.
        /// </summary>
        private ISetAsDefault entity;
        public bool Visible
        {
            get
            {
                return true;
            }
        }
        public bool Enabled
        {
            get
            {
                return entity != null;
            }
        }
        public string VisualName
        {
            get
            {
                return g.qf.낤낕();
            }
        }
        public SetAsDefaultChartCommand(ISetAsDefault entity)
        {
            this.entity = entity;
        }
        public void Execute()
        {
            entity.SetAsDefault();
        }
        public void Dispose()
        {
            entity = null;
        }
    }
}
