/*
 * Holds the chart state for one event-trading item: a price, the Put and Call symbols, an optional
 * position for each, a collapsed flag, a bounding rectangle and a set of public rectangle zones.
 * The zone rectangles are public fields that are filled in from outside. HitTest then reads them
 * to map a point to a clickable zone. Only the Yes, No and close zones are checked, and each only
 * while its matching symbol or position exists.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using TradingPlatform.BusinessLayer;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Buffers;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ChartEventTradingRendererItem
    {
        /// <summary>
        /// Not initialised here, so it stays null until assigned; no shown method sets it.
        /// </summary>
        public ChartEventTradingRendererRectangleZone CurrentHoveredZone;
        public ChartEventTradingRendererRectangleZone generalZone = new ChartEventTradingRendererRectangleZone();

        public ChartEventTradingRendererRectangleZone YesZone = new ChartEventTradingRendererRectangleZone();

        public ChartEventTradingRendererRectangleZone YesQntZone = new ChartEventTradingRendererRectangleZone();

        public ChartEventTradingRendererRectangleZone YesCloseZone = new ChartEventTradingRendererRectangleZone();

        public ChartEventTradingRendererRectangleZone YesPnLZone = new ChartEventTradingRendererRectangleZone();

        public ChartEventTradingRendererRectangleZone YesQuoteZone = new ChartEventTradingRendererRectangleZone();

        public ChartEventTradingRendererRectangleZone NoZone = new ChartEventTradingRendererRectangleZone();

        public ChartEventTradingRendererRectangleZone NoQntZone = new ChartEventTradingRendererRectangleZone();

        public ChartEventTradingRendererRectangleZone NoCloseZone = new ChartEventTradingRendererRectangleZone();

        public ChartEventTradingRendererRectangleZone NoPnLZone = new ChartEventTradingRendererRectangleZone();

        public ChartEventTradingRendererRectangleZone NoQuoteZone = new ChartEventTradingRendererRectangleZone();

        public ChartEventTradingRendererRectangleZone HeaderZone = new ChartEventTradingRendererRectangleZone();
        public ChartEventTradingRendererRectangleZone RisksZone = new ChartEventTradingRendererRectangleZone();
        public ChartEventTradingRendererItem()
        {
            // Starting collapsed means HitTest returns null until the item is expanded.
            Collapsed = true;
        }
        private double _price;
        public double Price
        {
            get { return _price; }
            set
            {
                _price = value;
            }
        }

        private Symbol _put;
        public Symbol Put
        {
            get { return _put; }
            set
            {
                _put = value;
            }
        }

        private Symbol _call;
        public Symbol Call
        {
            get { return _call; }
            set
            {
                _call = value;
            }
        }

        private Position _putPosition;
        public Position PutPosition
        {
            get { return _putPosition; }
            set
            {
                _putPosition = value;
            }
        }

        private Position _callPosition;
        public Position CallPosition
        {
            get { return _callPosition; }
            set
            {
                _callPosition = value;
            }
        }

        /// <summary>
        /// True when either side holds a position, whether or not the symbols are set.
        /// </summary>
        public bool HasBids => PutPosition != null || CallPosition != null;

        private bool _collapsed;
        public bool Collapsed
        {
            get => _collapsed;
            set
            {
                _collapsed = value;
            }
        }
        public Rectangle Rectangle;

        /// <summary>
        /// Checks zones in a fixed order and returns the first that contains p, so where rectangles
        /// overlap the earlier check wins; for example, a point inside both YesZone and
        /// YesCloseZone gives YesZone while Call is set.
        /// </summary>
        public ChartEventTradingRendererRectangleZone HitTest(Point p)
        {
            if (Collapsed)
            {
                return null;
            }

            // Yes zones belong to the Call side and No zones to the Put side.
            if (Call != null)
            {
                // Rectangle.Contains counts the left and top edges but not the right and bottom
                // ones, so a point at X + Width misses.
                if (YesZone.Rectangle.Contains(p))
                {
                    return YesZone;
                }
            }

            if (Put != null)
            {
                if (NoZone.Rectangle.Contains(p))
                {
                    return NoZone;
                }
            }

            // Close zones depend on the position, not the symbol, so they can be hit even when
            // Call is null.
            if (CallPosition != null && YesCloseZone.Rectangle.Contains(p))
            {
                return YesCloseZone;
            }

            if (PutPosition != null && NoCloseZone.Rectangle.Contains(p))
            {
                return NoCloseZone;
            }

            // Also reached for points in the header, risks, quantity, PnL or quote zones, which
            // this method never returns.
            return null;
        }
    }
}
