// Chart leftovers: the power-trades item settings create their one-colour and filtered-volume colouring
// modes under these names; the repository holds them as src/_'s DefaultColoringMode and FilteredVolumeColoringMode
// (colours, highlight, alert sound and Telegram switches, the filter level), so the names are joined to them and the
// stand-ins once written for the centre (PowerTradesColoringModes.cs) are gone.
global using PowerTradesDefaultColoringMode = 넎.DefaultColoringMode;
global using PowerTradesFilteringColoringMode = 넎.FilteredVolumeColoringMode;
