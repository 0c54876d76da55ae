/*
 * Base for a bracket component that can be turned on or off through one boolean setting and talks
 * to its owner only through events: log messages and a request to finish. Subclasses supply the
 * names, parameter text, validation, initialization against the order request and disposal.
 */
using System;
using System.Collections.Generic;

using AdvancedBracketsPlacingStrategy.Models;

using TradingPlatform.BusinessLayer;

namespace AdvancedBracketsPlacingStrategy.Abstractions
{
    abstract class BracketsWorker : ICustomizable, IDisposable
    {
        #region Fields
        internal const string IS_ACTIVE_SETTING = "isActive";
        #endregion Fields

        #region Constructors
        protected BracketsWorker(bool isActive)
        {
            IsActive = isActive;
        }
        #endregion Constructors

        #region Properties
        public abstract string Name { get; }
        public abstract string VisualName { get; }
        public bool IsActive { get; private set; }
        #endregion Properties

        #region Methods
        /// <summary>
        /// Both raisers do nothing when no handler is subscribed.
        /// </summary>
        protected void Log(string message, StrategyLoggingLevel loggingLevel = default) =>
            NewLog?.Invoke(this, new StrategyLogEventArgs(message, loggingLevel));

        protected void OnFinishRequested() =>
            FinishRequested?.Invoke(this, EventArgs.Empty);

        public abstract string FormatParameters();

        public abstract void Validate(PlaceOrderRequestParameters requestParameters);
        public abstract void Initialize(PlaceOrderRequestParameters requestParameters);
        #endregion Methods

        #region ICustomizable
        public event EventHandler<StrategyLogEventArgs>? NewLog;
        public event EventHandler? FinishRequested;

        public abstract void Dispose();

        public virtual IList<SettingItem> Settings
        {
            // The key joins the constant with Name, so each subclass needs its own Name. The label
            // lowercases VisualName's first character, e.g. "Stop loss" gives "Activate stop
            // loss", so VisualName must not be empty.
            get => [new SettingItemBooleanSwitcher
                    (IS_ACTIVE_SETTING + Name, IsActive)
                    { Text = $"{loc._("Activate")} {VisualName[0].ToString().ToLowerInvariant()}{VisualName[1..]}" }
                ];
            // Reads the value under the key the getter builds. If that key is absent, IsActive
            // keeps its current value.
            set => IsActive = value.GetValueOrDefault(IsActive, IS_ACTIVE_SETTING + Name);
        }
        #endregion ICustomizable
    }
}
