/*
 * Event data for a column resize that carries the column and its new width, both set only by the
 * constructor.
 */
using System;

namespace 너
{
    internal class ResizeResult : EventArgs
    {
        private DOMColumns.DOMColumnBase column;

        private int newWidth;

        public DOMColumns.DOMColumnBase Column
        {
            get
            {
                return column;
            }

            private set
            {
                column = value;
            }
        }

        public int NewWidth
        {
            get
            {
                return newWidth;
            }

            private set
            {
                newWidth = value;
            }
        }

        /// <summary>
        /// The column argument, named ladderView, is exposed unchanged as Column, and newWidth as
        /// NewWidth.
        /// </summary>
        public ResizeResult(DOMColumns.DOMColumnBase ladderView, int newWidth)
        {
            Column = ladderView;
            NewWidth = newWidth;
        }
    }
}
