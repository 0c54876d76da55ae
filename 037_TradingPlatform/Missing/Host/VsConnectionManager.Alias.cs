// The Visual Studio extension link the host creates and the settings screen switches is the repository's
// Tests/Hooks/VSExtensionConnector (the written VsConnectionManager was its twin).
global using VsConnectionManager = TradingPlatform.PresentationLayer.Tests.Hooks.VSExtensionConnector;
