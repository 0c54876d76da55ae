using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions;

/// <summary>
/// Binary expression.
/// </summary>
public class AlertMonitorBinaryExpression : IBinaryExpression
{
    #region Properties

    /// <summary>
    /// Left operand.
    /// </summary>
    public IExpressionOperand LeftOperand { get; set; }

    /// <summary>
    /// Right operand.
    /// </summary>
    public IExpressionOperand RightOperand { get; set; }

    /// <summary>
    /// Condition.
    /// </summary>
    public ExpressionOperandCondition Condition { get; set; }

    #endregion Properties

    #region Methods

    /// <summary>
    /// Returns a string that represents the current object.
    /// </summary>
    public override string ToString()
    {
        // Both operands and the condition are read without null checks, so this throws if either
        // operand was never assigned.
        return $"{LeftOperand}{' '}{Condition.GetDescription()}{' '}{RightOperand}";
    }

    /// <summary>
    /// Disposes this object.
    /// </summary>
    public void Dispose()
    {
        Dispose(LeftOperand);
        Dispose(RightOperand);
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
            // The getter writes the operand names and groups under one set of keys, while the
            // setter reads keys built from Strings.LeftOperand or Strings.RightOperand plus
            // Strings.Name or Strings.Settings, so the two sides must build the same keys.
            return
            [
                new SettingItemString(Strings.LeftOperandType, LeftOperand.Name),
                new SettingItemGroup(Strings.LeftOperandSettings, LeftOperand.Settings),

                new SettingItemString(Strings.RightOperandType, RightOperand.Name),
                new SettingItemGroup(Strings.RightOperandSettings, RightOperand.Settings),

                new SettingItemInteger(Strings.Condition, (int)Condition)
            ];
        }

        set
        {
            // An operand is replaced only when both its name and its settings group are present.
            // Otherwise the current operand is kept.
            if (TryGetValue(Strings.LeftOperand, out IExpressionOperand leftOperand, value))
            {
                LeftOperand = leftOperand;
            }

            if (TryGetValue(Strings.RightOperand, out IExpressionOperand rightOperand, value))
            {
                RightOperand = rightOperand;
            }

            // A missing condition keeps the current value. A stored integer is cast without
            // checking that it names a defined member.
            Condition = (ExpressionOperandCondition)value.GetValueOrDefault((int)Condition, Strings.Condition);
        }
    }

    /// <summary>
    /// Creates a new operand by its name.
    /// </summary>
    /// <param name="operandName">The operand name or full type name.</param>
    /// <returns>The operand.</returns>
    /// <exception cref="System.NotSupportedException">Operand name is not supported.</exception>
    private static IExpressionOperand CreateOperand(string operandName)
    {
        // The names matched here must equal the Name each operand reports, because that Name is
        // what the getter stores as the operand type.
        IExpressionOperand operand = operandName switch
        {
            Strings.Int => new CustomIntegerOperand(default),
            Strings.Double => new CustomDoubleOperand(default),
            Strings.String => new CustomStringOperand(""),
            Strings.DateTime => new CustomDateTimeOperand(default),
            Strings.Symbol => new SymbolOperand(),
            Strings.Account => new AccountOperand(),
            _ => null
        };

        if (operand == null)
        {
            // For unknown names this is expected to throw. If it returned instead, null would
            // reach the caller and fail there.
            Assert.ThrowNotSupported(operandName);
        }

        return operand;
    }

    /// <summary>
    /// Tries to deserialize group setting and create operand from it.
    /// </summary>
    /// <returns>Returns true and sets value if setting is successfully acquired, otherwise returns false.</returns>
    /// <param name="name">The operand name.</param>
    /// <param name="operand">The operand.</param>
    /// <param name="settingItems">The setting items.</param>
    private static bool TryGetValue(string name, out IExpressionOperand operand, IList<SettingItem> settingItems)
    {
        operand = null;
        if (settingItems.TryGetValue(name + Strings.Name, out string operationName) &&
            settingItems.TryGetValue(name + Strings.Settings, out IList<SettingItem> optionSettings))
        {
            // The operand is created with default values first, and only then are its saved
            // settings applied.
            operand = CreateOperand(operationName);
            operand.Settings = optionSettings;
            return true;
        }

        return false;
    }

    /// <summary>
    /// Disposes specified operand if possible.
    /// </summary>
    /// <param name="operand">The operand.</param>
    internal static void Dispose(IExpressionOperand operand)
    {
        // Operands that do not implement IDisposable are skipped without error.
        if (operand is not IDisposable disposable)
        {
            return;
        }

        disposable.Dispose();
    }

    #endregion Settings
}
