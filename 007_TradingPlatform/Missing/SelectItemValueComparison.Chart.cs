// Chart centre: the chart's settings compare a selector item's value with a value (`item.Value.CompareTo(1)`)
// through the comparison the simulation controls already hold (SimulationEnvironmentControls.Models.SelectItemValueComparison);
// it is imported here for the chart's files instead of being written twice.
global using static SimulationEnvironmentControls.Models.SelectItemValueComparison;
