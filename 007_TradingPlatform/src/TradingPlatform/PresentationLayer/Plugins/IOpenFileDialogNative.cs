using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to native open file dialog
    /// </summary>
    public interface IOpenFileDialogNative
    {
        /// <summary>
        /// This method is show native open file dialog without filters.
        /// </summary>
        string Show();

        /// <summary>
        /// This method is show native open file dialog and filter file for you.
        /// </summary>
        /// <param name="filter">Defaut value is "All files (*.*)|*.* ". All files is be showed.</param>
        /// <param name="extensions">Specify one or more extentions and look text will be appended bydefault. Example: ".cs|.ts", All files(*.cs;*.ts;)</param>
        /// <param name="fileName">Specify defaut file name.</param>
        /// <param name="initialDirectory">Specify defaut directory.</param>
        string Show(string filter, List<string> extensions, string fileName, string initialDirectory);
    }
}
