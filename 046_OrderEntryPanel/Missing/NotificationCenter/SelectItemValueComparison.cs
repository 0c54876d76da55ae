// The notification settings' and historical symbol settings' selectors compare an item's value with CompareTo(this
// object, object): 007's comparison (the one its simulation controls and chart use).
global using static SimulationEnvironmentControls.Models.SelectItemValueComparison;
