// Missing from the repository: the open-file dialog the factory hands out (CreateNativeOpenFileDialog), written from
// 007's IOpenFileDialogNative and shaped as the part's SaveFileDialogNative. Without a filter, the extensions given
// make one ("Files (*.cs;*.ts)|*.cs;*.ts"), else all files are shown. A cancelled dialog gives an empty string.
using Microsoft.Win32;
using TradingPlatform.PresentationLayer.Plugins;

namespace WPFCreator;

internal sealed class OpenFileDialogNative : IOpenFileDialogNative
{
    public string Show() => Show(string.Empty, null, string.Empty, string.Empty);

    public string Show(string filter, List<string> extensions, string fileName, string initialDirectory)
    {
        if (string.IsNullOrEmpty(filter))
        {
            var patterns = extensions?.Where(e => !string.IsNullOrEmpty(e)).Select(e => "*" + (e.StartsWith('.') ? e : "." + e)).ToList();
            filter = patterns is { Count: > 0 }
                ? $"Files ({string.Join(";", patterns)})|{string.Join(";", patterns)}"
                : "All files (*.*)|*.*";
        }

        OpenFileDialog d = new()
        {
            Filter = filter,
            FileName = fileName ?? string.Empty,
            InitialDirectory = initialDirectory ?? string.Empty,
        };

        return d.ShowDialog() == true ? d.FileName : string.Empty;
    }
}
