/*
 * Holds two tools in one cell, one slot per kind. Each is painted in its own half with a 2 px gap
 * between them. Adding or removing a tool merges it into, or strips it from, the matching slot.
 * Removal returns the object that should now occupy the cell: this instance while both slots are
 * filled, otherwise the remaining slot. Hover state is copied to both slots, and hit tests split
 * the width to choose a side.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using 냣;

namespace 냣
{
    /// <summary>
    /// Splits a cell into halves: tools of type 냤.ScalperPositionTool go to the right half and all others to the
    /// left, so the two kinds show side by side.
    /// </summary>
    internal class 냣넆 : 난.VisibleObject
    {
        private 난.VisibleObject leftTool;
        private 난.VisibleObject rightTool;

        public override bool IsHover
        {
            get => base.IsHover;
            set
            {
                // Hover is pushed to both slots, so both halves highlight together.
                base.IsHover = value;
                if (leftTool != null)
                    leftTool.IsHover = value;
                if (rightTool != null)
                    rightTool.IsHover = value;
            }
        }



        /// <summary>A cell of both kinds has no one side: it takes the neutral colours.</summary>
        internal override Side? ToolSide => null;

        public 냣넆(TradingObjectsRendererBase context) : base(context)
        {
        }

        public override void 낿(Graphics gr, Rectangle bounds, 너.VisibleObjectPaintingVariables options)
        {
            base.낿(gr, bounds, options);

            // With a width of 100, the left half covers x 0 to 49, and the right half starts at
            // 52; both are 50 px wide.
            int halfWidth = bounds.Width / 2;
            var leftBounds = new Rectangle(bounds.X, bounds.Y, halfWidth, bounds.Height);
            var rightBounds = new Rectangle(bounds.X + halfWidth + 2, bounds.Y, halfWidth, bounds.Height);

            // Both slots are painted in the fixed mode 낒냶넏, whatever options were passed in.
            var childOptions = new 너.VisibleObjectPaintingVariables() { 낒냶냧 = 너.VisibleObjectPaintingMode.낒냶넏 };

            leftTool.낿(gr, leftBounds, childOptions);
            rightTool.낿(gr, rightBounds, childOptions);
            
        }

        public override 난.VisibleObject 낿(난.VisibleObject tool)
        {
            // The tool's type picks the slot. An empty slot takes the tool as it is; a filled slot
            // is replaced by the result of its own 낿(tool).
            if (tool is 냤.ScalperPositionTool)
            {
                if (rightTool == null)
                    rightTool = tool;
                else
                    rightTool = rightTool.낿(tool);
            }
            else
            {
                if (leftTool == null)
                    leftTool = tool;
                else
                    leftTool = leftTool.낿(tool);

                // If merging leaves the left slot null, a new ScalperOrderGroupTool takes its
                // place.
                if (leftTool == null)
                    leftTool = new 너.ScalperOrderGroupTool(ownerRenderer);

                leftTool.낿(tool);
            }

            // Adding always keeps this instance as the cell's object.
            return this;
        }

        public override 난.VisibleObject 낒(난.VisibleObject tool)
        {
            if (tool is 냤.ScalperPositionTool)
            {
                // A slot's removal result replaces it and may be null.
                rightTool = rightTool.낒(tool);
            }
            else
            {
                leftTool = leftTool.낒(tool);
            }

            // When one slot is empty, the cell gives way to the other slot. When both are empty,
            // the result is null.
            if (rightTool == null)
                return leftTool;
            if (leftTool == null)
                return rightTool;

            return this;
        }

        public override 난.VisibleObject 낿(System.Drawing.Point location, int width)
        {
            // Each half gets width/2 - 2. The left slot is searched first, and the right slot only
            // when the left finds nothing.
            int halfWidth = width/2 - 2;
            난.VisibleObject result = leftTool.낿(location, halfWidth);

            if( result != null)
                return result;

            result = rightTool.낿(location, halfWidth);

            return result;
        }

        /// <summary>
        /// The point is forwarded to both slots, their results are ignored, and the call always
        /// returns true.
        /// </summary>
        public override bool 낿(System.Drawing.Point location)
        {
            if(leftTool!= null)
                leftTool.낿(location);

            if( rightTool != null)
                rightTool.낿(location);

            return true;
        }

        public override 난.VisibleObject 낿(System.Drawing.Point location, Rectangle bounds)
        {
            int halfWidth = bounds.Width/2 - 2;
            // With X 0 and a width of 100, points with x below 48 select the left slot and all
            // others the right.
            if (location.X < bounds.X + halfWidth)
            {
                return leftTool;
            }
            else
            {
                return rightTool;
            }
        }
    }
}
