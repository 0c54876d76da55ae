/*
 * Runs a particle swarm search over a set of optimization values, handing out one particle's
 * position at a time and taking back the target function result for it. Initialize builds the
 * swarm inside each value's Min..Max range. GetParamtersForTargetCalucation hands particles out in
 * order under a fresh key, and SetTargetValue records the result for that key and moves the
 * particle toward its own best point and the swarm's best point. A ManualResetEventSlim makes
 * IsFinished block once a full round has been handed out, until the next result starts a new
 * iteration. Settings expose and restore the counters, the best fitness and the pending particles.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace BacktestOptimizePanel
{
    public sealed class ParticleSwarmOptimizationAlgorithm : OptimizationAlgorithmBase
    {
        /// <summary>
        /// Returns metadata built by the parameterless constructor. Initialize requires metadata of
        /// exactly this type and throws otherwise.
        /// </summary>
        public static OptimizationAlgorithmMetadata GetInfo()
        {
            return new ParticleSwarmOptimizationAlgorithmMetadata();
        }

        /// <summary>
        /// The three counters are shown read-only. The particles group holds one subgroup per key
        /// still in particlesByKey, so only particles that were handed out and not yet answered are
        /// saved.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>
                {
                    new SettingItemInteger("processedIterationsCount", processedIterationsCount){VisibilityMode = VisibilityMode.VisibleDisabled},
                    new SettingItemInteger("processedParticlesCount", processedParticlesCount){VisibilityMode = VisibilityMode.VisibleDisabled},
                    new SettingItemDouble("bestFitness", bestFitness){VisibilityMode = VisibilityMode.VisibleDisabled},
                    new SettingItemGroup("particles", particlesByKey.Select(p => new SettingItemGroup(p.Key,p.Value.Settings)).Cast<SettingItem>().ToList())
                };
            }
            set
            {
                // Unknown names are skipped. Each value is cast directly, so a value of another
                // type throws InvalidCastException.
                foreach (SettingItem item in value)
                {
                    switch (item.Name)
                    {
                        case "processedIterationsCount":
                            processedIterationsCount = (int)item.Value;
                            break;
                        case "processedParticlesCount":
                            processedParticlesCount = (int)item.Value;
                            break;
                        case "bestFitness":
                            bestFitness = (double)item.Value;
                            break;
                        case "particles":
                            foreach (SettingItem particleSetting in (IList<SettingItem>)item.Value)
                            {
                                // Saved particles whose key is no longer pending are ignored.
                                // Restored state is written into the existing Particle object,
                                // which is the same object held in particles.
                                if (particlesByKey.TryGetValue(particleSetting.Name, out Particle particle))
                                {
                                    particle.Settings = (IList<SettingItem>)particleSetting.Value;
                                }
                            }
                            break;
                    }
                }
                // Reports right away so the progress text shows the restored counters; metaData
                // must already be set by Initialize.
                ReportProgress();
            }
        }
        


        /// <summary>
        /// Starts at double.MinValue so the first result above it becomes the swarm best.
        /// bestPosition holds the point that produced that result.
        /// </summary>
        private double bestFitness = double.MinValue;
        private double[] bestPosition;
        private Particle[] particles;
        /// <summary>
        /// Maps each key issued by GetParamtersForTargetCalucation to its particle until
        /// SetTargetValue removes it.
        /// </summary>
        private readonly Dictionary<string, Particle> particlesByKey = new Dictionary<string, Particle>();
        private Random random;
        private OptimizationValueItem[] values;
        private ParticleSwarmOptimizationAlgorithmMetadata metaData;
        /// <summary>
        /// Index of the next particle to hand out in the current round. Reaching particles.Length
        /// marks the round as fully dispatched.
        /// </summary>
        private int processedIterationsCount;
        private int processedParticlesCount;
        private IProgress<string> progress;
        /// <summary>
        /// Set while parameters may be handed out. It is reset when the last particle of a round is
        /// dispatched, which makes IsFinished block.
        /// </summary>
        private readonly ManualResetEventSlim resetEvent = new ManualResetEventSlim();

        public override void Initialize(OptimizationAlgorithmMetadata algorithmMetadata, IEnumerable<OptimizationValueItem> optimizationValues, CancellationToken token, IProgress<string> progress)
        {
            this.progress = progress;
            this.progress?.Report($"Initializing...");

            ParticleSwarmOptimizationAlgorithmMetadata psoMetaData = algorithmMetadata as ParticleSwarmOptimizationAlgorithmMetadata;
            if (psoMetaData == null)
            {
                throw new Exception("No metadata");
            }
            this.metaData = new ParticleSwarmOptimizationAlgorithmMetadata(psoMetaData);

            this.random = new Random();
            // values[j] lines up with dimension j of every position, velocity and best-position
            // array.
            int numDimensions = optimizationValues.Count();

            // Clears the swarm best and the pending keys so a repeated Initialize does not mix in
            // results from earlier particles.
            bestFitness = double.MinValue;
            bestPosition = new double[numDimensions];
            particles = new Particle[metaData.numParticles];
            particlesByKey.Clear();

            values = optimizationValues.ToArray();

            //initialize particles
            for (int i = 0; i < metaData.numParticles; i++)
            {
                Particle particle = new Particle(numDimensions);
                for (int j = 0; j < numDimensions; j++)
                {
                    double distance = values[j].Max - values[j].Min;
                    // Example: Min 10, Max 20 gives a position drawn from 10..20 and rounded to
                    // the increment. Rounding can land outside the range, so the next line clamps
                    // it back.
                    particle.position[j] = NextDoubleInRange(values[j].Min, values[j].Max).RoundToIncrement(values[j].Increment); //position
                    particle.position[j] = Math.Max(values[j].Min, Math.Min(values[j].Max, particle.position[j]));
                    // The velocity spans the full width in both directions, here -10..10, so one
                    // move can cross the whole range.
                    particle.velocity[j] = NextDoubleInRange(-distance, distance).RoundToIncrement(values[j].Increment); //velocity
                }
                particles[i] = particle;
            }

            ReportProgress();
            // Opens the gate so IsFinished returns and the first round can be handed out.
            resetEvent.Set();
        }

        public override (string key,IEnumerable<OptimizationParametrValue>) GetParamtersForTargetCalucation(CancellationToken token)
        {
            // Reads the particle at the round counter. After a round is fully dispatched, this
            // needs a result to reset the counter first, because index particles.Length is out of
            // bounds.
            Particle particle = particles[processedParticlesCount];
            List<OptimizationParametrValue> retList = new List<OptimizationParametrValue>();
            
            for (int j=0;j<values.Length;j++)
            {
                retList.Add(
                    new OptimizationParametrValue()
                    {
                        Key = values[j].Key,
                        Value = particle.position[j]
                    }
                );
            }
            ReportProgress();

            // Each hand-out gets a fresh GUID key, so a result can be matched back to its particle
            // only once.
            string key = Guid.NewGuid().ToString();
            particlesByKey[key] = particle;
            processedParticlesCount++;

            // The last particle of the round closes the gate, so IsFinished waits for a result
            // instead of requesting more parameters.
            if (processedParticlesCount >= particles.Length)
            {
                resetEvent.Reset();
            }

            return (key,retList);
        }

        public override void SetTargetValue(string key, double trgetFunctionValue)
        {
            // A key that is unknown or already answered is ignored, so a duplicate result changes
            // nothing.
            if (!particlesByKey.TryGetValue(key, out Particle particle))
            {
                return;
            }
            particlesByKey.Remove(key);

            // The first result after a fully dispatched round restarts the counter at 0, counts
            // the iteration and reopens IsFinished.
            if (processedParticlesCount >= particles.Length)
            {
                processedParticlesCount = 0;
                processedIterationsCount++;
                resetEvent.Set();
            }

            // Evaluating before moving lets the move use the bests that this result just updated.
            EvaluateParticle(particle,trgetFunctionValue);
            MoveParticle(particle);

            ReportProgress();
        }

        public override bool IsFinished(CancellationToken token)
        {
            // Blocks while a round is fully dispatched and no result has arrived. Cancelling the
            // token throws OperationCanceledException.
            resetEvent.Wait(token);
            return processedIterationsCount >= metaData.numOfIterations;
        }

       

        private void EvaluateParticle(Particle p,double trgetFunctionValue)
        {
            p.fitness = trgetFunctionValue;

            // The swarm best is checked only when the personal best improves. That is enough,
            // because the swarm best is the largest personal best seen so far.
            if (p.fitness > p.bestFitness)
            {
                p.bestFitness = p.fitness;
                Array.Copy(p.position, p.bestPosition, p.position.Length);

                if (p.bestFitness > bestFitness)
                {
                    bestFitness = p.bestFitness;
                    Array.Copy(p.bestPosition, bestPosition, p.bestPosition.Length);
                }
            }
        }

        private void MoveParticle(Particle p)
        {
            for (int j = 0; j < p.position.Length; j++)
            {
                // The random factors are drawn from 0..1 without rounding, so the pull toward a
                // best point scales smoothly; only the resulting velocity is rounded below.
                double r_p = random.NextDouble();
                double r_g = random.NextDouble();
                // Example: omega 0.729, velocity 2, position 8, personal best 10, swarm best 12,
                // both random factors 0.5 and both coefficients 1.49445 give 1.458 + 1.494 + 2.989
                // = 5.941 before rounding.
                p.velocity[j] = metaData.omega * p.velocity[j] 
                    + metaData.phi_P * r_p * (p.bestPosition[j] - p.position[j])
                    + metaData.phi_G * r_g * (bestPosition[j] - p.position[j]);
                p.velocity[j] = p.velocity[j].RoundToIncrement(values[j].Increment);

                p.position[j] += p.velocity[j];

                // The step size is not limited, so positions past the range are clamped. With Max
                // 12, a step from 8 to about 14 stops at 12.
                if (p.position[j] > values[j].Max)
                {
                    p.position[j] = values[j].Max;
                }
                if (p.position[j] < values[j].Min)
                {
                    p.position[j] = values[j].Min;
                }
            }
        }

        private void ReportProgress()
        {
            // Uses the configured counts from metaData, which is assigned only in Initialize.
            progress?.Report($"Iterations: {processedIterationsCount}/{metaData.numOfIterations} Particles processed: {processedParticlesCount}/{metaData.numParticles}");
        }

        /// <summary>
        /// NextDouble lies in [0,1), so the result lies in [min, max). For example, min -10, max 10
        /// and 0.25 give -5.
        /// </summary>
        private double NextDoubleInRange(double min, double max)
        {
            return random.NextDouble() * (max - min) + min;
        }
    }

    /// <summary>
    /// Holds one particle's state and exposes it as settings so it can be saved and restored.
    /// </summary>
    internal sealed class Particle : ICustomizable
    {
        public double[] position;
        public double[] velocity;
        public double[] bestPosition;
        public double fitness;
        public double bestFitness;

        public Particle(int numDimensions)
        {
            position = new double[numDimensions];
            velocity = new double[numDimensions];
            bestPosition = new double[numDimensions];
            // Both fitness values start at double.MinValue so any real result above it counts as a
            // personal best.
            bestFitness = fitness = double.MinValue;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>
                {
                    new SettingItemDouble("fitness", fitness){VisibilityMode = VisibilityMode.VisibleDisabled},
                    new SettingItemDouble("bestFitness", bestFitness){VisibilityMode = VisibilityMode.VisibleDisabled},
                    new SettingItemGroup("position",position.Select(p=>new SettingItemDouble(Guid.NewGuid().ToString(),p)).Cast<SettingItem>().ToList()),
                    new SettingItemGroup("velocity",velocity.Select(v=>new SettingItemDouble(Guid.NewGuid().ToString(),v)).Cast<SettingItem>().ToList()),
                    new SettingItemGroup("bestPosition",bestPosition.Select(bp=>new SettingItemDouble(Guid.NewGuid().ToString(),bp)).Cast<SettingItem>().ToList()),
                };
            }
            set
            {
                foreach (SettingItem item in value)
                {
                    switch (item.Name)
                    {
                        case "fitness":
                            fitness = (double)item.Value;
                            break;
                        case "bestFitness":
                            bestFitness = (double)item.Value;
                            break;
                        case "position":
                            // Replaces the array with a new one of the saved length rather than
                            // filling the existing array.
                            position = ((IList<SettingItem>)item.Value).Select(si=>(double)si.Value).ToArray();
                            break;
                        case "velocity":
                            velocity = ((IList<SettingItem>)item.Value).Select(si=>(double)si.Value).ToArray();
                            break;
                        case "bestPosition":
                            bestPosition = ((IList<SettingItem>)item.Value).Select(si=>(double)si.Value).ToArray();
                            break;
                    }
                }
            }
        }
    }
}
