/*
 * Gives plugins the native system parameters, created once from the window factory at
 * construction, and opens URLs through the operating system's shell.
 */
using System.Diagnostics;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    public class ApplicationEnvironment : IEnvironment
    {
        private readonly INativeSystemParameters nativeParameters;

        public INativeSystemParameters SystemParameters => this.nativeParameters;


        #region Internal members

        internal ApplicationEnvironment(INativeWindowFactory nativeFactory)
        {
            this.nativeParameters = nativeFactory.CreateSystemParameters();
        }

        #endregion

        public void OpenInExternalBrowser(string url)
        {
            // UseShellExecute lets the shell open the URL with its default handler rather than run
            // it as an executable.
            Process.Start(new ProcessStartInfo(url)
            {
                UseShellExecute = true
            });
        }
    }
}
