/*
 * Holds the particle swarm settings: the inertia, the two attraction coefficients, the swarm size
 * and the number of iterations. These are exposed as editable settings, and GetAlgorithmType ties
 * them to the algorithm class they configure.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace BacktestOptimizePanel
{
    public sealed class ParticleSwarmOptimizationAlgorithmMetadata : OptimizationAlgorithmMetadata
    {
        public override string Name => "Particle swarm";
        public double omega { get; private set; }//inertia - how sensitive is particle to its speed, higher values bigger inertia
        public double phi_G { get; private set; }//global best Attraction coefficient, how attracted is particle to the swarm's global best
        public double phi_P { get; private set; }//Personal best Attraction coefficient, how attracted is particle to it's personal best
        /// <summary>
        /// Both counts stay 0 until set through Settings, because the parameterless constructor
        /// sets only the coefficients.
        /// </summary>
        public int numParticles { get; private set; }
        public int numOfIterations { get; private set; }

        public override IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> _settings = new List<SettingItem>();
                // The coefficients are edited in steps of 0.00001 and shown with five decimal
                // places.
                _settings.Add(new SettingItemDouble("omega", omega)
                {
                    Increment = 0.00001,
                    DecimalPlaces = 5
                });
                _settings.Add(new SettingItemDouble("phi_G", phi_G)
                {
                    Increment = 0.00001,
                    DecimalPlaces = 5
                });
                _settings.Add(new SettingItemDouble("phi_P", phi_P)
                {
                    Increment = 0.00001,
                    DecimalPlaces = 5
                });
                _settings.Add(new SettingItemInteger("numParticles", numParticles));
                _settings.Add(new SettingItemInteger("numOfIterations", numOfIterations));
                return _settings;
            }
            set
            {
                // Names not listed are skipped. Values are cast directly, so a value of the wrong
                // type throws InvalidCastException.
                foreach (SettingItem item in value)
                {
                    switch (item.Name)
                    {
                        case "omega":
                            omega = (double)item.Value;
                            break;
                        case "phi_G":
                            phi_G = (double)item.Value;
                            break;
                        case "phi_P":
                            phi_P = (double)item.Value;
                            break;
                        case "numParticles":
                            numParticles = (int)item.Value;
                            break;
                        case "numOfIterations":
                            numOfIterations = (int)item.Value;
                            break;
                    }
                }
            }
        }

        public ParticleSwarmOptimizationAlgorithmMetadata()
        {
            // Defaults: inertia 0.729, with both attraction coefficients at 1.49445, so the
            // personal best and the swarm best pull equally.
            omega = 0.729;
            phi_G = 1.49445;
            phi_P = 1.49445;
        }

        /// <summary>
        /// Initialize calls this to get its own instance built from the metadata passed to it.
        /// </summary>
        public ParticleSwarmOptimizationAlgorithmMetadata(ParticleSwarmOptimizationAlgorithmMetadata algorithmMetadata)
            :base(algorithmMetadata)
        {
            
        }

        /// <summary>
        /// The algorithm class that this metadata configures.
        /// </summary>
        internal override Type GetAlgorithmType()
        {
            return typeof(ParticleSwarmOptimizationAlgorithm);
        }
    }
}
