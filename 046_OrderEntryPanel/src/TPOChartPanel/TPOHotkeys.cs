/*
 * Defines the TPO group of chart hotkeys. Each class registers a named action with no preset key,
 * and when fired it acts only if the sender is a TPOChartPanel; otherwise it does nothing. Most
 * actions forward to the panel's TPOChartRenderer: reset, split modes for all profiles or the
 * hovered one, merges, dividing at a bar, undo, and POC rays. The display toggles instead flip
 * flags on TPOChartSettings. The toggle-view hotkey stores the panel's four visibility flags in
 * TPOViewState before hiding them, and it restores from that state on the next press.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Chart.Interaction.Control;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Model;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Utils;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.ViewConfig;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TPOChartPanel;

/// <summary>
/// Sends the whole TPO chart back through the renderer's ResetAll; no settings flags are touched
/// here.
/// </summary>
public class TPOResetAllHotkey : Hotkey
{
    /// <summary>
    /// NativeKey.None with NativeModifierKeys.None registers the action without a preset key
    /// combination, and GroupName "TPO" files it with the others; every constructor in this file
    /// repeats this and differs only in the label.
    /// </summary>
    public TPOResetAllHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Reset all"), "Reset all") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        // The pattern match both filters and casts, so a hotkey fired from any other sender, or
        // with a null sender, is ignored without error.
        if (sender is TPOChartPanel panel)
        {
            panel.TPOChart.TPOChartRenderer.ResetAll();
        }
    }
}

public class TPOShowPOCHotkey : Hotkey
{
    public TPOShowPOCHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Show POC"), "Show POC") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            // Flips between two POC display types: poc becomes price, while price or any other
            // value becomes poc.
            if (panel.TPOChart.TPOChartSettings.POCType == TPOChartPOCType.poc)
            {
                panel.TPOChart.TPOChartSettings.POCType = TPOChartPOCType.price;
                // Returning here keeps the assignment below from setting poc straight back after
                // switching to price.
                return;
            }

            panel.TPOChart.TPOChartSettings.POCType = TPOChartPOCType.poc;
        }
    }
}

public class TPOShowValueAreaHotkey : Hotkey
{
    public TPOShowValueAreaHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Show Value Area"), "Show Value Area") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            // Plain boolean toggle on the chart settings; initial balance and midpoint below use
            // the same form.
            panel.TPOChart.TPOChartSettings.ShowValueArea = !panel.TPOChart.TPOChartSettings.ShowValueArea;
        }
    }
}

public class TPOShowInitialBalanceAreaHotkey : Hotkey
{
    public TPOShowInitialBalanceAreaHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Show Initial Balance"), "Show Initial Balance") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            panel.TPOChart.TPOChartSettings.ShowInitialBalance = !panel.TPOChart.TPOChartSettings.ShowInitialBalance;
        }
    }
}

public class TPOShowMidPointAreaHotkey : Hotkey
{
    public TPOShowMidPointAreaHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Show Midpoint"), "Show Midpoint") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            panel.TPOChart.TPOChartSettings.ShowMidPoint = !panel.TPOChart.TPOChartSettings.ShowMidPoint;
        }
    }
}

public class TPOAllProfilesStandardHotkey : Hotkey
{
    public TPOAllProfilesStandardHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("All profiles - Standard"), "All profiles - Standard") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            // SplitAll applies one TPOChartItemState to every profile; the next three hotkeys
            // differ only in the state they pass.
            panel.TPOChart.TPOChartRenderer.SplitAll(TPOChartItemState.Standard);
        }
    }
}

public class TPOAllProfilesSplitHotkey : Hotkey
{
    public TPOAllProfilesSplitHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("All profiles - Split"), "All profiles - Split") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            panel.TPOChart.TPOChartRenderer.SplitAll(TPOChartItemState.Split);
        }
    }
}

public class TPOAllProfilesStandardSplitHotkey : Hotkey
{
    public TPOAllProfilesStandardSplitHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("All profiles - Standard & Split"), "All profiles - Standard & Split") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            panel.TPOChart.TPOChartRenderer.SplitAll(TPOChartItemState.StandardAndSplit); // StandardSplit in the file
        }
    }
}

public class TPOAllProfilesSplitStandardHotkey : Hotkey
{
    public TPOAllProfilesSplitStandardHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("All profiles - Split & Standard"), "All profiles - Split & Standard") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            panel.TPOChart.TPOChartRenderer.SplitAll(TPOChartItemState.SplitAndStandard); // SplitStandard in the file
        }
    }
}

public class TPOSelectedProfileStandardHotkey : Hotkey
{
    public TPOSelectedProfileStandardHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Selected profile - Standard"), "Selected profile - Standard") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            // The selected-profile hotkeys act on the profile the renderer treats as hovered,
            // through StandardHovered, SplitHovered and StandardAndSplittedHovered.
            panel.TPOChart.TPOChartRenderer.StandardHovered();
        }
    }
}

public class TPOSelectedProfileSplitHotkey : Hotkey
{
    public TPOSelectedProfileSplitHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Selected profile - Split"), "Selected profile - Split") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            panel.TPOChart.TPOChartRenderer.SplitHovered();
        }
    }
}

public class TPOSelectedProfileStandardSplitHotkey : Hotkey
{
    public TPOSelectedProfileStandardSplitHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Selected profile - Standard & Split"), "Selected profile - Standard & Split") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            panel.TPOChart.TPOChartRenderer.StandardAndSplittedHovered();
        }
    }
}

public class TPOMergeRightHotkey : Hotkey
{
    public TPOMergeRightHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Merge right"), "Merge right") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            // true is passed for the right-hand merge; TPOMergeLeftHotkey calls the same method
            // with false.
            panel.TPOChart.TPOChartRenderer.Merge(true);
        }
    }
}

public class TPOMergeLeftHotkey : Hotkey
{
    public TPOMergeLeftHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Merge left"), "Merge left") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            panel.TPOChart.TPOChartRenderer.Merge(false);
        }
    }
}

public class TPOMDivideAtBarHotkey : Hotkey
{
    public TPOMDivideAtBarHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Divide at bar"), "Divide at bar") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            // false gives the plain divide; TPOMDivideAtBarContinuousHotkey passes true to the
            // same method for the continuous mode.
            panel.TPOChart.TPOChartRenderer.SplitByBar(false);
        }
    }
}

public class TPOMDivideAtBarContinuousHotkey : Hotkey
{
    public TPOMDivideAtBarContinuousHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Divide at bar continuous"), "Divide at bar continuous") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            panel.TPOChart.TPOChartRenderer.SplitByBar(true);
        }
    }
}

public class TPOMUndoLastMergeHotkey : Hotkey
{
    public TPOMUndoLastMergeHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Undo last merge"), "Undo last merge") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            panel.TPOChart.TPOChartRenderer.UndoLastMerge();
        }
    }
}

public class TPOAllProfilesPOCRayHotkey : Hotkey
{
    public TPOAllProfilesPOCRayHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("All profiles - POC Ray"), "All profiles - POC Ray") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            // Applies to all profiles at once, unlike TogglePOCRayForSelectedProfile in the next
            // class.
            panel.TPOChart.TPOChartRenderer.TogglePocRayForAllProfiles();
        }
    }
}

public class TPOSelectedProfilePOCRayHotkey : Hotkey
{
    public TPOSelectedProfilePOCRayHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Selected profile - POC Ray"), "Selected profile - POC Ray") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            panel.TPOChart.TPOChartRenderer.TogglePOCRayForSelectedProfile();
        }
    }
}

public class TPOToggleViewHotkey : Hotkey
{
    public TPOToggleViewHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Toggle view"), "Toggle view") { GroupName = "TPO" })
    { }

    public override void Action(object sender)
    {
        if (sender is TPOChartPanel panel)
        {
            // A saved state means the view is currently collapsed, so this press restores it;
            // without one, the current flags are saved and every panel part is hidden.
            if (panel.TPOViewState.HasSavedState)
            {
                // Only parts recorded as shown are turned back on; a part that was hidden before
                // collapsing stays as it is, and nothing is switched off here.
                if (panel.TPOViewState.ShowOE)
                {
                    panel.ShowOe = true;
                }
                if (panel.TPOViewState.ShowToolBar)
                {
                    panel.ShowToolBar = true;
                }
                if (panel.TPOViewState.ShowVABar)
                {
                    panel.ShowVABar = true;
                }
                if (panel.TPOViewState.ShowSideBar)
                {
                    panel.ShowSideBar = true;
                }
                // Clearing the saved state makes the next press collapse the view again instead of
                // restoring it.
                panel.TPOViewState.Reset();
            }
            else
            {
                // Set must run before the flags are cleared, or every saved value would be false.
                // Example: OE and side bar shown, toolbar and VA bar hidden saves (true, false,
                // false, true), and a second press reopens only OE and the side bar.
                panel.TPOViewState.Set(panel.ShowOe, panel.ShowToolBar, panel.ShowVABar, panel.ShowSideBar);
                panel.ShowOe = false;
                panel.ShowToolBar = false;
                panel.ShowVABar = false;
                panel.ShowSideBar = false;
            }
        }
    }
}
