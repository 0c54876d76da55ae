/*
 * Lifecycle calls shared by option analytics popup screens, plus an enum naming the three screen
 * types.
 */
namespace OptionAnalyticsPanel.AdditionalScreens.OptionAnalyticsPopupScreen.Screens;

public interface IOptionAnalyticsPopupScreen
{
    void Populate();
    void Localize();
    void Dispose();
    void PrepareAndClear();
    void OnAsyncTimer();
}

public enum OptionAnalyticsPopupScreenType
{
    Series,
    Overlay,
    WhatIf
}
