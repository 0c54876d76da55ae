using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace 낙
{
    // The alert monitors' base and factory the AlertsManager creates monitors through (a hidden name, defined nowhere in
    // the sources). The monitor kinds it would create, and their conditions (AlertCondition), are absent from the
    // sources too, so the factory refuses: no alert monitor can be created or restored in this build.
    internal abstract class 낙냵 : BindableEntity, IAlertMonitor
    {
        internal const string RefusedText = "The alert monitor kinds are not in this build";

        /// <summary>Creates the monitor of that kind (refused: the kinds are absent).</summary>
        internal static 낙냵 낿(AlertMonitorType type) => throw new NotSupportedException(RefusedText + ": " + type);

        /// <summary>Restores a saved monitor (refused: the kinds are absent).</summary>
        internal static 낙냵 낿(IList<SettingItem> settings) => throw new NotSupportedException(RefusedText);

        /// <summary>Applies the parameters the monitor was created or edited with.</summary>
        internal abstract void 낿(AlertMonitorParameters parameters, EntityLifecycle lifecycle);

        public abstract AlertMonitorType Type { get; }
        public abstract AlertMonitorStatus Status { get; }
        public abstract DateTime CreatedAt { get; }
        public abstract DateTime LastFiredAt { get; }
        public abstract bool UseCustomDescription { get; }
        public abstract string Description { get; }
        public abstract AlertMonitorAfterExecutionAction AfterExecutionAction { get; }
        public abstract IExpressionContainer ExpressionContainer { get; }
        public abstract ICustomAction[] Actions { get; }
        public abstract event EventHandler<AlertMonitorEventArgs> Updated;
        public abstract void Start();
        public abstract void Pause();
        public abstract void Restart();
        public abstract object Tag { get; }
        public abstract string Name { get; }
        public abstract bool NeedConfirmTrading { get; }
        public abstract string UniqueId { get; }
        public abstract IList<SettingItem> Settings { get; set; }
        public abstract void Dispose();
    }
}
