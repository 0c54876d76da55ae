/*
 * A comparable drop-down item with a name and a typed value.
 */
using System;

namespace QuoteBoardPanel.Models;

internal interface IDropDownItem<TValue> : IComparable
{
    string Name { get; }
    TValue ValueType { get; }
}
