using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions;

/// <summary>
/// The expression container.
/// </summary>
public class AlertMonitorExpressionContainer : IExpressionContainer, ICustomizable
{
    #region Properties

    /// <summary>
    /// The expression container name.
    /// </summary>
    public string Name { get; set; }

    /// <summary>
    /// Specifies whether the item is "enabled" or not.
    /// </summary>
    public bool Enabled { get; set; }

    /// <summary>
    /// Specifies whether the item is "collapsed" or not.
    /// </summary>
    public bool Collapsed { get; set; }

    /// <summary>
    /// The lists of expressions.
    /// </summary>
    public IList<IExpressionList> ExpressionLists { get; }
    #endregion Properties

    #region Constructors

    /// <summary>
    /// Creates a new instance with default setting.
    /// </summary>
    public AlertMonitorExpressionContainer()
    {
        this.ExpressionLists = new List<IExpressionList>();
    }

    /// <summary>
    /// Creates a new instance with one initial expression.
    /// </summary>
    /// <param name="expression">Initial expression.</param>
    public AlertMonitorExpressionContainer(IExpression expression) : this()
    {
        this.ExpressionLists.Add(new AlertMonitorExpressionList(expression));
    }

    #endregion Constructors

    #region Methods

    /// <summary>
    /// Returns a string that represents the current object.
    /// </summary>
    public override string ToString()
    {
        // A single list is shown without any joining text. An empty container gives an empty
        // string.
        if (this.ExpressionLists.Count == 1)
        {
            return this.ExpressionLists[0].ToString()!;
        }

        StringBuilder builder = new StringBuilder();

        for (int i = 0; i < this.ExpressionLists.Count; i++)
        {
            builder.Append($"{this.ExpressionLists[i]}");

            // Strings.And is placed only between lists, never after the last one. For example,
            // three lists produce two separators.
            if (i < this.ExpressionLists.Count - 1)
            {
                builder.Append(Strings.And);
            }
        }

        return builder.ToString();
    }

    /// <inheritdoc />
    public void Dispose()
    {
        // Only lists that implement IDisposable are disposed. The collection itself is not
        // cleared.
        foreach (IDisposable disposable in this.ExpressionLists.OfType<IDisposable>())
        {
            disposable.Dispose();
        }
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
            // Only AlertMonitorExpressionList instances are saved. Lists of any other type are
            // dropped from the settings.
            return
            [
                new SettingItemGroup(Strings.ExpressionLists, this.ExpressionLists
                    .OfType<AlertMonitorExpressionList>()
                    .Select(list => (SettingItem)new SettingItemGroup(Strings.ExpressionList, list.Settings))
                    .ToList())
            ];
        }

        set
        {
            // If the key is missing, the current lists stay as they are. If it is present, they
            // are replaced in full, even when the group is empty.
            if (value.TryGetValue(Strings.ExpressionLists, out IList<SettingItem> lists))
            {
                // The old lists are cleared without being disposed first.
                this.ExpressionLists.Clear();

                foreach (SettingItem list in lists)
                {
                    // Entries that are not groups are skipped, so malformed items vanish instead
                    // of failing.
                    if (list.Value is not IList<SettingItem> listSetting)
                    {
                        continue;
                    }

                    var expressionList = new AlertMonitorExpressionList
                    {
                        Settings = listSetting
                    };

                    this.ExpressionLists.Add(expressionList);
                }
            }
        }
    }

    #endregion Settings
}
