namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to native open file dialog
    /// </summary>
    public interface ISaveFileDialogNative
    {
        /// <summary>
        /// This method is show native open file dialog without filters.
        /// </summary>
        string Show();

        /// <summary>
        /// This method is show native open file dialog and filter file for you.
        /// </summary>
        /// <param name="filter">Defaut value is "All files (*.*)|*.* ". All files is be showed.</param>
        /// <param name="FileName">Specify defaut file name.</param>
        string Show(string filter,string FileName);
    }
}
