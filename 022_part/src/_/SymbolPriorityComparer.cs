#region Using Directives

using BinanceAPI.Models.MarketData;

#endregion

namespace 낙;

/// <summary>
/// Отвечает за сортировку торговых инструментов по заданным приоритетам.
/// </summary>
internal class SymbolPriorityComparer : IComparer<BinanceSymbol>
{

	#region Static and constants

	private const int PriorityCount = 2;

	#endregion

	#region Fields

	/// <summary>
	/// Массив массивов параметров сортировки.
	/// </summary>
	private readonly string[][] _prioritySymbols;

	#endregion

	/// <summary>
	/// Отвечает за сортировку торговых инструментов по заданным приоритетам.
	/// </summary>
	public SymbolPriorityComparer()
	{
		// One slot per priority level. Slots stay null until SetPriority fills them, and
		// GetPriority reads every slot, so both levels must be set before the comparer sorts
		// anything.
		_prioritySymbols = new string[PriorityCount][];
	}

	/// <summary>
	/// Сохранение массива со списком инструментов для заданного приоритета.
	/// </summary>
	/// <param name="priority">Номер приоритета 0, 1.</param>
	/// <param name="symbols">Коллекция инструментов для заданного приоритета.</param>
	public void SetPriority(int priority, IEnumerable<string> symbols) => _prioritySymbols[priority] = symbols.ToArray();

	#region IComparer implementation

	/// <inheritdoc />
	public int Compare(BinanceSymbol x, BinanceSymbol y)
	{
		// A null symbol sorts before any non-null one.
		if (ReferenceEquals(x, y))
		{
			return 0;
		}
		if (y == null)
		{
			return 1;
		}
		if (x == null)
		{
			return -1;
		}

		var xValue = GetPriority(x.Name);
		var yValue = GetPriority(y.Name);

		return xValue.CompareTo(yValue);
	}

	private int GetPriority(string symbolName)
	{
		var rankOffset = 0;
		for (var priorityLoopIndex = 0; priorityLoopIndex < _prioritySymbols.Length; priorityLoopIndex++)
		{
			var symbolNames = _prioritySymbols[priorityLoopIndex];
			for (var sarchSymbolLoopIndex = 0; sarchSymbolLoopIndex < symbolNames.Length; sarchSymbolLoopIndex++)
			{
				if (symbolName == symbolNames[sarchSymbolLoopIndex])
				{
					// The rank is the position within the level, offset by the sizes of all earlier
					// levels, so every symbol of a level comes strictly before the next level.
					return rankOffset + sarchSymbolLoopIndex + 1;
				}
			}
			rankOffset += symbolNames.Length;
		}

		// A symbol missing from every list sorts after all listed ones, and unlisted symbols
		// compare equal to each other.
		return int.MaxValue;
	}

	#endregion

}
