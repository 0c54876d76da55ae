/*
 * Holds the what-if settings for a chart: whether they are on, which kind of change they apply, a
 * fixed value and a list of line values. It starts with five lines valued 10 through 50, of which
 * only the first is enabled. The setters that compare before storing raise no notification.
 */
using System.Collections.Generic;

namespace OptionAnalyticsPanel.Business
{
    public class WhatIfParameters
    {
        private bool enabled;
        private WhatIfType whatIfType;
        private List<WhatIfParametersLine> lines;

        public WhatIfParameters()
        {
            lines = new List<WhatIfParametersLine>
            {
                new WhatIfParametersLine { Value = 10, Enabled = true },
                new WhatIfParametersLine { Value = 20 },
                new WhatIfParametersLine { Value = 30 },
                new WhatIfParametersLine { Value = 40 },
                new WhatIfParametersLine { Value = 50 },
            };
        }

        public bool Enabled
        {
            get { return enabled; }
            set
            {
                if (enabled != value)
                {
                    enabled = value;
                }
            }
        }

        public double FixedValue { get; set; }

        public WhatIfType WhatIfType
        {
            get { return whatIfType; }
            set
            {
                if (whatIfType != value)
                {
                    whatIfType = value;
                }
            }
        }

        /// <summary>
        /// Returns the live list, so lines added, removed or edited through it change these
        /// parameters directly.
        /// </summary>
        public List<WhatIfParametersLine> Lines => lines;
    }

    public class WhatIfParametersLine
    {
        public bool Enabled { get; set; }
        public double Value { get; set; }
    }
}
