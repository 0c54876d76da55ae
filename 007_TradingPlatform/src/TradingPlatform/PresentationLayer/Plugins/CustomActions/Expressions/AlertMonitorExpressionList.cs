using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions;

/// <summary>
/// The expression list.
/// </summary>
public class AlertMonitorExpressionList : IExpressionList
{
    #region Properties

    /// <summary>
    /// The collection of expressions.
    /// </summary>
    public IList<IExpression> Expressions { get; }

    #endregion Properties

    #region Constructors

    /// <summary>
    /// Creates a new instance with default setting.
    /// </summary>
    public AlertMonitorExpressionList()
    {
        this.Expressions = new List<IExpression>();
    }

    /// <summary>
    /// Creates a new instance with one initial expression.
    /// </summary>
    /// <param name="expression">Initial expression.</param>
    public AlertMonitorExpressionList(IExpression expression) : this()
    {
        this.Expressions.Add(expression);
    }

    #endregion Constructors

    #region Methods

    /// <inheritdoc />
    public void Dispose()
    {
        foreach (IDisposable disposable in this.Expressions.OfType<IDisposable>())
        {
            disposable.Dispose();
        }
    }

    /// <summary>
    /// Returns a string that represents the current object.
    /// </summary>
    public override string ToString()
    {
        // An empty list gives an empty string.
        return string.Join(Strings.Or, this.Expressions);
    }

    #endregion Methods

    #region Settings

    /// <summary>
    /// Settings for whole instance.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get
        {
            return
            [
                new SettingItemGroup(Strings.Expressions, this.Expressions
                    .Select(expression => (SettingItem)new SettingItemGroup(Strings.Item, expression.Settings)).ToList())
            ];
        }

        set
        {
            // New expressions are appended to the existing ones instead of replacing them.
            // Applying the same settings twice therefore duplicates every expression.
            if (value.TryGetValue(Strings.Expressions, out IList<SettingItem> expressions))
            {
                foreach (SettingItem expression in expressions)
                {
                    if (expression.Value is not IList<SettingItem> expressionSetting)
                    {
                        continue;
                    }

                    // Every restored expression becomes an AlertMonitorBinaryExpression, whatever
                    // type was saved.
                    var binaryExpression = new AlertMonitorBinaryExpression() { Settings = expressionSetting };
                    this.Expressions.Add(binaryExpression);
                }
            }
        }
    }

    #endregion Settings
}
