/*
 * A cloneable source item that exposes time, price and size, plus a close value that can be set.
 */
using System;

namespace HistoryProcessorVwap.Models;

public interface IVWAPSourceItem : ICloneable
{
    DateTime Time { get; }

    double Price { get; }

    double Size { get; }

    double Close { get; set; }
}
