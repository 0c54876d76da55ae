/*
 * Holds one immutable set of drawing resources for a ladder cell: a style type plus a font brush,
 * a cell brush and a bracket pen, all fixed at construction.
 */
namespace 너
{
    internal class CellStyle
    {
        public CellStyleType Type { get; private set; }
        public System.Drawing.Brush FontBrush { get; private set; }
        public System.Drawing.Brush CellBrush { get; private set; }
        public System.Drawing.Pen BracketPen { get; private set; }

        public CellStyle(CellStyleType type, System.Drawing.Brush fontBrush, System.Drawing.Brush cellBrush, System.Drawing.Pen bracketPen)
        {
            Type = type;
            FontBrush = fontBrush;
            CellBrush = cellBrush;
            BracketPen = bracketPen;
        }
    }
}
