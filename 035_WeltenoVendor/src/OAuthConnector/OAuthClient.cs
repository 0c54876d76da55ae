/*
 * Runs an OAuth sign-in in a browser window and collects its outcome in one OAuthResult shared by
 * a polling loop and the browser's events. AuthorizeAsync shows the browser and blocks its caller,
 * polling every 100 ms, until the token is cancelled or the result holds a token or error.
 * Navigations feed the result through the registered handlers, which should be added beforehand.
 */
using System;
using System.Threading;
using TradingPlatform.BusinessLayer.Integration;
using System.Web;
using OAuthConnector;
using System.Collections.Generic;


namespace OAuthConnector
{
    public class OAuthClient
    {
        private OAuthResult result;
        private readonly OAuthClientOptions options;
        private readonly List<OAuthHandler> navigateHandlers;

        public OAuthClient(OAuthClientOptions options)
        {
            this.options = options;
            this.navigateHandlers = new List<OAuthHandler>();
        }

        public OAuthResult AuthorizeAsync(IBrowserFactory browserFactory, CancellationToken cancellationToken)
        {
            this.result = new OAuthResult();
            IBrowser browser = null;
            try
            {
                var uri = this.options.BuildAuthUrl();
                browser = browserFactory.CreateBrowser(uri);
                browser.BrowserTitle = "OAuth";
                browser.BrowerSize = new System.Drawing.Size(580, 700);
                browser.Closed += this.Browser_Closed;
                browser.Navigated += this.Browser_Navigated;
                browser.Show();
                while (!cancellationToken.IsCancellationRequested && !this.result.ResultExists)
                {
                    Thread.Sleep(100);
                    // A handler can ask for the window to close; nulling the reference stops the
                    // finally block from closing it a second time.
                    if (this.result.CanCloseBrowser)
                    {
                        browser?.Close();
                        browser = null;
                    }
                }
            }
            catch
            {
            }
            finally
            {
                // Runs on every exit, including exceptions swallowed by the empty catch, which
                // leave the result as it stood.
                browser?.Close();
                browser = null;
            }

            return this.result;
        }

        public void AddNavigateHandler(OAuthHandler handler)
        {
            this.navigateHandlers.Add(handler);
        }

        private void Browser_Navigated(IBrowser browser, BrowserEventArgs e)
        {
            if(e.Url.Contains("error_description"))
            {
                // Takes everything after the 18-character "error_description=" marker, so
                // "error_description=Access+denied" gives "Access denied".
                var error = e.Url.Substring(e.Url.IndexOf("error_description=") + 18).Replace('+', ' ');
                this.result.Error = error;
                return;
            }
            else if(e.Url.Contains("error"))
            {
                this.result.Error = "Some error were occured. Please check your internet connection and try again";
                return;
            }
                
            // Handlers run in registration order and stop at the first one that fills in a token
            // or an error.
            foreach (var handler in this.navigateHandlers)
            {
                handler(this.result, e);
                if (this.result.ResultExists)
                    break;
            }
        }

        private void Browser_Closed(IBrowser browser, BrowserEventArgs e)
        {
            // A close the handlers asked for, or one after a result arrived, is not treated as
            // cancellation.
            if (!this.result.ResultExists && !this.result.CanCloseBrowser)
            {
                this.result.Error = "Operation was cancelled";
            }        
        }
    }
}
