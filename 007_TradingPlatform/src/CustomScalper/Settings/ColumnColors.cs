/*
 * Four mutable colors that a column renderer splits into two text/background pairs.
 */
using System.Drawing;

namespace CustomScalper.Settings
{
    internal sealed class ColumnColors
    {
        internal Color Color2;
        internal Color Color1;
        internal Color Color3;
        internal Color Color4;
    }
}
