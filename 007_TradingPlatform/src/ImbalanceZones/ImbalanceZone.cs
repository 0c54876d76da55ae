/*
 * Holds one imbalance zone: a buy or sell price band from BottomPrice to TopPrice, spanning bar
 * times from LeftTime to RightTime. The generator creates a zone and extends it level by level.
 * The calculator later moves RightTime and sets IsFinished and OnTail as following bars arrive.
 */
using System;

namespace ImbalanceZones
{
    internal class ImbalanceZone
    {
        private ImbalanceZoneType type;

        private bool isFinished;

        /// <summary>
        /// Times are bar TicksLeft values. The calculator treats a RightTime of long.MaxValue as a
        /// zone still running to the right that no later bar has touched yet.
        /// </summary>
        private long leftTime;
        private long rightTime;

        private double topPrice;
        private double bottomPrice;

        private bool onTail;

        /// <summary>
        /// Index into the sorted imbalance-level list; the generator keeps the largest index seen
        /// among the zone's levels.
        /// </summary>
        private int imbalanceColoringIndex;

        public ImbalanceZoneType Type
        {
            get { return type; }
            set { type = value; }
        }

        /// <summary>
        /// Indicates whether the zone is closed and no longer receiving updates.
        /// True: Zone is complete and matches the algorithm's conditions
        /// False: Zone is still being generated or receiving updates
        /// </summary>
        public bool IsFinished
        {
            get { return isFinished; }
            set { isFinished = value; }
        }

        public long LeftTime
        {
            get { return leftTime; }
            set { leftTime = value; }
        }

        public long RightTime
        {
            get { return rightTime; }
            set { rightTime = value; }
        }

        public double TopPrice
        {
            get { return topPrice; }
            set { topPrice = value; }
        }

        public double BottomPrice
        {
            get { return bottomPrice; }
            set { bottomPrice = value; }
        }

        public bool OnTail
        {
            get { return onTail; }
            set { onTail = value; }
        }

        public int ImbalanceColoringIndex
        {
            get { return imbalanceColoringIndex; }
            internal set { imbalanceColoringIndex = value; }
        }

        public ImbalanceZone()
        {
            LeftTime = long.MinValue;
            RightTime = long.MaxValue;
            IsFinished = false;
            OnTail = false;
        }
    }
}
