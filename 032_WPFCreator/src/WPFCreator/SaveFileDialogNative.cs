/*
 * Shows a WPF save-file dialog and returns the chosen path, or an empty string when it is
 * cancelled; the parameterless overload passes no filter and no initial name.
 */
using Microsoft.Win32;

using TradingPlatform.PresentationLayer.Plugins;

namespace WPFCreator;

internal sealed class SaveFileDialogNative : ISaveFileDialogNative
{
    public string Show()
    {
        return Show(string.Empty, string.Empty);
    }
    public string Show(string filter, string FileName)
    {
        SaveFileDialog d = new()
        {
            AddExtension = true,
            Filter = filter,
            FileName = FileName
        };
        var fd = d;
        var res = fd.ShowDialog();

        // ShowDialog returns a nullable bool, so both false and null give an empty string.
        return res == true ? fd.FileName : string.Empty;
    }
}
