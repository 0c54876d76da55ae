using TradingPlatform.BusinessLayer;
using StatMatrixPanel.Core.Algorithm;
using System.ComponentModel.Design.Serialization;
using System;

namespace CorrelationMatrixPanel
{
    /// <summary>
    /// Settings for computing the matrix: bar period, span covered and algorithm.
    /// </summary>
    public class CorrelationParams
    {
        /// <summary>
        /// Time frame paramenter
        /// </summary>
        public Period TimeFrame { get; internal set; }

        /// <summary>
        /// Number of period to cover
        /// </summary>
        public Period Range { get; internal set; }

        /// <summary>
        /// Correlation algortihm
        /// </summary>
        public AlgorithmType Algorithm { get; internal set; }
    }
}
