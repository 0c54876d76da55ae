namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет обвязку форматирования итогового значения
    /// В качестве параметров принимает целочисленное и строку группы.
    /// В качестве возвращаемого значения строку, которая представляет форматированное значение обвязкой.
    /// </summary>
    public delegate string TableFormatTotalHandler(double value, int column, TableGroupRow groupRow);
}
