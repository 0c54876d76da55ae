/*
 * Watches a set of alert conditions and runs the configured custom actions when the conditions
 * become true. The conditions form an OR of AND groups. When that result turns from false to true,
 * action execution is queued on a buffered processor. The monitor then detaches, unless its
 * after-execution action is Restart. Start, Pause, Restart and Apply add or remove the condition
 * subscriptions and report changes through Updated. The Settings property saves the whole monitor
 * as setting items and restores it, and the static Create methods build the subclass that matches
 * a stored or requested type.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using System.Threading.Tasks;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions;
using EventArgs = System.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;

namespace AlertMonitors;

internal abstract class AlertMonitorBase : BindableEntity, IAlertMonitor
{
    /// <summary>
    /// The outer list is ORed and each inner list is ANDed, so [[A,B],[C]] is true when A and B are
    /// both true, or when C is true.
    /// </summary>
    private readonly List<List<AlertCondition>> conditionGroups;

    /// <summary>
    /// Started in the constructor and stopped in Dispose, so action execution runs through this
    /// processor's queue rather than on the thread that raised the condition change.
    /// </summary>
    private readonly ActionBufferedProcessor actionProcessor; 

    /// <summary>
    /// Holds the result of the last evaluation, so actions run only on a false-to-true edge and not
    /// on every change while the conditions stay true.
    /// </summary>
    private bool wasTriggered;

    /// <summary>
    /// Static, so every monitor shares one limit of one concurrent action per processor core.
    /// </summary>
    private static readonly System.Threading.Tasks.ParallelOptions parallelOptions = new()
    {
        MaxDegreeOfParallelism = System.Environment.ProcessorCount
    };
    
    protected AlertMonitorBase()
    {
        conditionGroups = new List<List<AlertCondition>>();
        actionProcessor = new ActionBufferedProcessor();
        actionProcessor.Start();
        
        UniqueId = System.Guid.NewGuid().ToShortString();
        CreatedAt = Core.Instance.TimeUtils.DateTimeUtcNow;
        LastFiredAt = default;
    }

    public void Dispose()
    {
        actionProcessor.Stop();
        UnsubscribeConditions();
    }
    
    /// <summary>
    /// Evaluates all groups again on every change. Example: with [[A,B],[C]], where A is true and B
    /// and C are false, C turning true yields true, and because wasTriggered was false the actions
    /// are queued. A later change that keeps the result true queues nothing.
    /// </summary>
    private void OnConditionStateChanged(object sender, EventArgs args)
    {
        var triggered = false;

        try
        {
            // All would count a group with no conditions as satisfied, so SubscribeConditions
            // adds no empty group.
            triggered = conditionGroups.Any(group => group.All(condition => condition.State));
            
            // Stops here when the result is false, or when it was already true before this change.
            if (!triggered || wasTriggered)
                return;

            actionProcessor.Push(ExecuteActions);

            // For every after-execution action except Restart, the monitor detaches and drops its
            // conditions. With Restart it stays subscribed and can fire again on the next rising
            // edge.
            if (AfterExecutionAction != AlertMonitorAfterExecutionAction.Restart)
                 SetStatus(AlertMonitorStatus.Detached);
        }
        catch (System.Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
        finally
        {
             // Runs after SetStatus, so wasTriggered ends up true even though
             // UnsubscribeConditions just cleared it. If the evaluation itself throws, triggered
             // is still false and the edge state resets.
             wasTriggered = triggered;
        }
    }
    
    #region IAlertMonitor

    public string UniqueId { get; private set; }

    private AlertMonitorStatus status;
    [Bindable("status")] 
    public AlertMonitorStatus Status
    {
        get => status;
        private set
        {
            // Stops when SetValue reports no change, so LastFiredAt is stamped only on an actual
            // move into Detached.
            if (!SetValue(ref status, value, default, string.Empty))
                return;

            if (Status is AlertMonitorStatus.Detached)
            {
               LastFiredAt = Core.Instance.TimeUtils.DateTimeUtcNow;
            }
        }
    }
    
    private System.DateTime createdAt;
    public System.DateTime CreatedAt
    {
        get => createdAt;
        private set => createdAt = value;
    }
    
    private System.DateTime lastFiredAt;
    public System.DateTime LastFiredAt
    {
        get => lastFiredAt;
        private set => lastFiredAt = value;
    }

    public string Name => Type.GetDescription();

    public abstract AlertMonitorType Type { get; }
   

    private bool needConfirmTrading;
    public bool NeedConfirmTrading
    {
        get => needConfirmTrading;
        private set => needConfirmTrading = value;
    }
    
    private bool useCustomDescription;
    public bool UseCustomDescription
    {
        get => useCustomDescription;
        private set => useCustomDescription = value;
    }

    private string description;
    public string Description
    {
        get => description;
        protected set => description = value;
    }
    
    private AlertMonitorAfterExecutionAction afterExecutionAction;
    public AlertMonitorAfterExecutionAction AfterExecutionAction
    {
        get => afterExecutionAction;
        private set => afterExecutionAction = value;
    }

    private IExpressionContainer expressionContainer;
    public IExpressionContainer ExpressionContainer
    {
        get => expressionContainer;
        private set => expressionContainer = value;
    }

    private ICustomAction[] actions;
    public ICustomAction[] Actions
    {
        get => actions;
        private set => actions = value;
    }

    #endregion
    
    #region Events

    private event System.EventHandler<AlertMonitorEventArgs> updated;
    /// <summary>
    /// Adds and removes handlers without a lock: each loop swaps in the combined delegate only if
    /// updated still holds the value that was read, and retries if another thread changed it in
    /// between.
    /// </summary>
    public event System.EventHandler<AlertMonitorEventArgs> Updated 
    {
        add
        {
            System.EventHandler<AlertMonitorEventArgs> current = updated,
                original;
            
            do
            {
                original = current;
                var combined = (System.EventHandler<AlertMonitorEventArgs>)System.Delegate.Combine(original, value);
                current = System.Threading.Interlocked.CompareExchange(ref updated, combined, original);
            } while (current != original);
        }
        
        remove
        {
            System.EventHandler<AlertMonitorEventArgs> current = updated,
                original;
            
            do
            {
                original = current;
                var combined = (System.EventHandler<AlertMonitorEventArgs>)System.Delegate.Remove(original, value);
                current = System.Threading.Interlocked.CompareExchange(ref updated, combined, original);
            } while (current != original);
        }
    }

    #endregion


    #region IAlertMonitor

    /// <summary>
    /// Subscribing here is what first arms the monitor, because a monitor built through Settings or
    /// Apply subscribes only while its status is Undefined.
    /// </summary>
    public void Start()
    {
        Status = AlertMonitorStatus.Undefined;
        SubscribeConditions();
        RaiseUpdated();
    }
    
     /// <summary>
     /// Pausing removes every condition subscription, so nothing is evaluated until Start or
     /// Restart builds the conditions again.
     /// </summary>
     public void Pause()
     {
         SetStatus(AlertMonitorStatus.Paused);
     }

    public void Restart()
    {
        // The status must be Undefined before ResetConditions runs, because ResetConditions
        // resubscribes only in that state.
        Status = AlertMonitorStatus.Undefined;
        ResetConditions();
        RaiseUpdated();
    }
    
    #endregion
    
    private object tag;
    
    public object Tag
    {
        get => tag;
        private set => tag = value;
    }

    /// <summary>
    /// Builds a new list on each read. ExpressionContainer and each action must be non-null and
    /// implement ICustomizable, since their own settings are nested as groups.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get => new List<SettingItem>
        {
            new SettingItemString(nameof(UniqueId), UniqueId),

            new SettingItemInteger(nameof(Type), (int)Type),
            
            new SettingItemInteger(nameof(Status), (int)Status),

            new SettingItemDateTime(nameof(CreatedAt), CreatedAt),

            new SettingItemDateTime(nameof(LastFiredAt), LastFiredAt),

            new SettingItemGroup(nameof(ExpressionContainer), ((ICustomizable)ExpressionContainer).Settings),

            new SettingItemGroup(nameof(Actions), Actions.Select(action =>
                (SettingItem)new SettingItemGroup(nameof(ICustomAction), ((ICustomizable)action).Settings)).ToList()),

            new SettingItemBoolean(nameof(NeedConfirmTrading), NeedConfirmTrading),

            new SettingItemBoolean(nameof(UseCustomDescription), UseCustomDescription),

            new SettingItemString(nameof(Description), Description),

            new SettingItemInteger(nameof(AfterExecutionAction), (int)AfterExecutionAction)
        };

        set
        {
            // Each key that is missing keeps the property's current value, passed as the default.
            UniqueId = value.GetValueOrDefault(UniqueId, nameof(UniqueId));
            // Assigns the field directly, so the Status setter is bypassed: no change notification
            // and no LastFiredAt stamp happen on load.
            status = (AlertMonitorStatus)value.GetValueOrDefault((int)Status, nameof(Status));

            CreatedAt = value.GetValueOrDefault(CreatedAt, nameof(CreatedAt));
            LastFiredAt = value.GetValueOrDefault(LastFiredAt, nameof(LastFiredAt));
            
            if (value.TryGetValue(nameof(ExpressionContainer), out IList<SettingItem> expressionSettings))
            {
                var container = new AlertMonitorExpressionContainer { Settings = expressionSettings };
                ExpressionContainer = container;
            }

            if (value.TryGetValue(nameof(Actions), out IList<SettingItem> actionSettings))
            {
                var loadedActions = new List<ICustomAction>();

                foreach (var item in actionSettings)
                {
                    // Items whose value is not a nested settings list are skipped, so Actions
                    // holds only the actions that could be rebuilt.
                    if (item.Value is IList<SettingItem> itemSettings)
                    {
                        var action = CustomAction.Create(new ActionWrapper(itemSettings), this);
                        loadedActions.Add(action);
                    }
                }

                Actions = loadedActions.ToArray();
            }
            
            NeedConfirmTrading = value.GetValueOrDefault(NeedConfirmTrading, nameof(NeedConfirmTrading));
            UseCustomDescription = value.GetValueOrDefault(UseCustomDescription, nameof(UseCustomDescription));
            Description = value.GetValueOrDefault(Description, nameof(Description));
            AfterExecutionAction = (AlertMonitorAfterExecutionAction)value.GetValueOrDefault((int)AfterExecutionAction, nameof(AfterExecutionAction));

            // Resubscribes only when the restored status is Undefined, so a monitor saved as
            // Paused or Detached comes back without active conditions.
            ResetConditions();
        }
    }

    internal static AlertMonitorBase Create(IList<SettingItem> settings)
    {
        // Returns null when the settings carry no integer Type, because the subclass to build
        // cannot be chosen.
        if (!settings.TryGetValue(nameof(Type), out int type))
            return null;

        var monitor = Create((AlertMonitorType)type);

        monitor.Settings = settings;

        return monitor;
    }

    internal static AlertMonitorBase Create(AlertMonitorType type)
    {
        // Unknown type values fall back to the advanced monitor rather than failing. The kinds are those of
        // ExpressionAlert.Monitor (the Touch/Panorama/Permanent/Default kinds named here are absent); a saved monitor
        // carries its own Type (PRICE, SYMBOL, ACCOUNT), a new one the template's (Price, Symbol, Account).
        AlertMonitorBase monitor = type switch
        {
            AlertMonitorType.Price or AlertMonitorType.PRICE => new TradingPlatform.PresentationLayer.ExpressionAlert.Monitor.PriceAlertMonitor_Simple(),
            AlertMonitorType.Symbol or AlertMonitorType.SYMBOL => new TradingPlatform.PresentationLayer.ExpressionAlert.Monitor.SymbolAlertMonitor_Simple(),
            AlertMonitorType.Account or AlertMonitorType.ACCOUNT => new TradingPlatform.PresentationLayer.ExpressionAlert.Monitor.AccountAlertMonitor_Simple(),
            _ => new TradingPlatform.PresentationLayer.ExpressionAlert.Monitor.AdvancedAlertMonitor()
        };

        return monitor;
    }

    /// <summary>
    /// Leaves Status unchanged. Conditions are rebuilt here only for a Removable lifecycle; in any
    /// other case the new expressions take effect on the next Start or Restart.
    /// </summary>
    internal virtual void Apply(AlertMonitorParameters parameters, EntityLifecycle lifecycle)
    {
        ExpressionContainer = parameters.ExpressionContainer;
        Actions = parameters.Actions.Select(CreateAction).ToArray();
        UseCustomDescription = parameters.UseCustomDescription;
        // Without a custom description, the text comes from the expression container's ToString,
        // so it follows the expressions.
        Description = parameters.UseCustomDescription
            ? parameters.CustomDescription
            : parameters.ExpressionContainer.ToString();
        AfterExecutionAction = parameters.AfterExecutionAction;
        Tag = parameters.Tag;

        if (lifecycle is EntityLifecycle.Removable)
            ResetConditions();
    }

    /// <summary>
    /// Takes a snapshot of the enabled actions and runs them in parallel, up to one per core. The
    /// call blocks until all of them finish.
    /// </summary>
    private void ExecuteActions()
    {
        Parallel.ForEachAsync(Actions
            .Where(action => action.Enabled)
            .ToArray(), parallelOptions, ExecuteActionAsync)
            .GetResultWithoutContextCapturing();
    }

    /// <summary>
    /// The order matters: setting the status first stamps LastFiredAt on Detached, then the
    /// conditions are dropped, and only then are listeners notified, so they see the final state.
    /// </summary>
    private void SetStatus(AlertMonitorStatus newStatus)
    {
        Status = newStatus;
        UnsubscribeConditions();
        RaiseUpdated();
    }

    /// <summary>
    /// With no expression container, no groups are built and the monitor can never trigger.
    /// </summary>
    private void SubscribeConditions()
    {
        if (ExpressionContainer is null)
            return;
        
        foreach (var expressionList in ExpressionContainer.ExpressionLists)
        {
            var group = new List<AlertCondition>();

            foreach (var expression in expressionList.Expressions)
            {
                // Only binary expressions can become conditions; any other expression is logged
                // and left out of its group.
                if (expression is not IBinaryExpression binaryExpression)
                {
                    Core.Instance.Loggers.Log("");

                    continue;
                }

                AlertCondition condition = null;

                // A failure while building or hooking up a condition is logged, and the loop
                // carries on with the next expression in the list.
                try
                {
                    condition = new AlertCondition(binaryExpression);
                    condition.Initialize();
                    condition.AddStateChangedHandler(OnConditionStateChanged);
                }
                catch (System.Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                if (condition is not null)
                    group.Add(condition);
            }

            // A group is added only when at least one condition was built, since an empty
            // group would always count as true.
            if (group.Count > 0)
                conditionGroups.Add(group);
        }
    }
    
    /// <summary>
    /// Each handler is removed before its condition is disposed. Clearing wasTriggered makes the
    /// next subscription treat its first true evaluation as a new edge.
    /// </summary>
    private void UnsubscribeConditions()
    {
        foreach (var group in conditionGroups)
        {
            foreach (var condition in group)
            {
                condition.RemoveStateChangedHandler(OnConditionStateChanged);
                condition.Dispose();
            }
        }

        conditionGroups.Clear();

        wasTriggered = false;
    }
    /// <summary>
    /// Always tears down the current conditions, whatever the status.
    /// </summary>
    private void ResetConditions()
    {
        UnsubscribeConditions();
        
        if (Status is not AlertMonitorStatus.Undefined)
            return;
        
        SubscribeConditions();
    }

    private void RaiseUpdated()
    {
        updated?.InvokeSafely(this, new AlertMonitorEventArgs());
    }
    
    private ICustomAction CreateAction(ActionWrapper wrapper)
    {
        return CustomAction.Create(wrapper,this);
    }

    /// <summary>
    /// Runs the action synchronously and logs its exception. Because nothing is thrown back to
    /// Parallel.ForEachAsync, one failing action does not cancel the others.
    /// </summary>
    private System.Threading.Tasks.ValueTask ExecuteActionAsync(ICustomAction action, System.Threading.CancellationToken cancellationToken)
    {
        try
        {
            action.Execute(this);
        }
        catch (System.Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }

        return System.Threading.Tasks.ValueTask.CompletedTask;
    }
}
