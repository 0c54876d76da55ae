/*
 * Drives a login through an embedded native browser window, then reuses that window's cookies for
 * plain HTTP downloads. Initialize must run first: it creates the dispatcher and a panel window.
 * Connect then points the browser at the subclass-supplied address and blocks, polling
 * AuthCompleted and LastError, which handlers set from other threads. OnBrowserLoaded handles only
 * the first page load: it places the window and calls the overridable OnAuthentication, whose
 * default fills in the credentials and runs a script. Disconnect deletes the cookies and closes
 * the window on the dispatcher thread.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;
using System.Drawing;
using System.Threading;
using System.Threading.Tasks;
using System.Net.NetworkInformation;
using System.Net.Http;
using System.Linq;

namespace LMAXVendor
{
    // LMAX connector Account connection
    internal abstract class LmaxAccount
    {
        /// <summary>
        /// Created in Initialize; window creation, navigation and closing are all marshalled
        /// through it.
        /// </summary>
        private INativeDispatcher nativeDispatcher;
        private INativeWindowFactory nativeWindowFactory;
        private INativeWindow mainBrowserForm;

        protected ConnectionParameters connectionParameters;

        protected INativeWindow MainBrowserForm { get => mainBrowserForm; private set => mainBrowserForm = value; }
        
        protected abstract string GetAddress(bool isDemo);
        /// address of current server
        private string address; 
        protected string FAddress { get => address; private set => address = value; }

        /// <summary>
        /// Set to true on another thread once login is confirmed; Connect's polling loop ends when
        /// it becomes true.
        /// </summary>
        protected bool AuthCompleted = false;

        /// <summary>
        /// Any non-empty value makes Connect stop polling and report this text as the error
        /// message.
        /// </summary>
        protected string LastError;

        /// <summary>
        /// When true, the window is shown on-screen at 600x600 after the first load; otherwise it
        /// is placed at -10000,-10000 so the browser keeps working but stays out of view.
        /// </summary>
        protected virtual bool ShowBrowser => false;

        /// <summary>
        /// Must be called before Connect, which uses MainBrowserForm without a null check.
        /// </summary>
        public void Initialize()
        {
            nativeWindowFactory = NativeWindowFactoryManager.GetCurrentNativeWindowFactory();
            nativeDispatcher = nativeWindowFactory.CreateNativeDispatcher();
            nativeDispatcher.Invoke(() =>
            {
                NativeWindowParameters parameters = NativeWindowParameters.Panel;
                parameters.ShowInTaskbar = false;

                this.MainBrowserForm = nativeWindowFactory.CreateNativeWindow(parameters);
            });
        }
        /// <summary>
        /// Blocks the caller until authentication completes, fails, is cancelled, or five minutes
        /// pass. State and Message are set only on the error paths, so a successful login returns
        /// the result as constructed.
        /// </summary>
        public ConnectionResult Connect(ConnectionParameters parameters, CancellationToken cancellationToken)
        {
            var connResult = new ConnectionResult();
            connectionParameters = parameters;

            // Stored so that later cookie lookup, cookie deletion and Ping all use the same
            // server.
            FAddress = this.GetAddress(connectionParameters.IsDemo);

            // A 1x1 size keeps the window practically invisible until the first page load resizes
            // or moves it.
            MainBrowserForm.Bounds = new Rectangle(50, 50, 1, 1);

            MainBrowserForm.Text = "Browser Browser";

            // Subscribed before the address is set so the first load cannot be missed.
            MainBrowserForm.Browser.BrowserLoaded += this.OnBrowserLoaded;


            nativeDispatcher.Invoke(() =>
            {
                MainBrowserForm.Browser.Address = FAddress;
            });
            MainBrowserForm.Show(null, false);


            // Handle connection timeout
            var connectTask = Task.Factory.StartNew(() => {
                // Cancellation is checked before each 100 ms sleep and LastError after it, so an
                // error is picked up within about 100 ms.
                while (!AuthCompleted)
                {
                    if (cancellationToken.IsCancellationRequested)
                    {
                        connResult.State = ConnectionState.Error;
                        connResult.Message = "Connection has been aborted";
                        return;
                    }
                    Thread.Sleep(100);

                    if (!string.IsNullOrEmpty(LastError))
                    {
                        connResult.State = ConnectionState.Error;
                        connResult.Message = LastError;
                        return;
                    }
                }
            });
            // If the task has not finished within five minutes, the result is set to a timeout
            // error.
            var timeout = new TimeSpan(0, 5, 0);
            if (!connectTask.Wait(timeout))
            {
                connResult.State = ConnectionState.Error;
                connResult.Message = "Connection Timeout";
            }


            return connResult;
        }

        /// <summary>
        /// The work runs on a pool task. Unsubscribing first means later page loads, such as the
        /// one after the login form is submitted, are not treated as the initial load. Exceptions
        /// are logged, not rethrown.
        /// </summary>
        private void OnBrowserLoaded(NativeWebBrowserEventArgs e)
        {
            Task.Factory.StartNew(() =>
            {
                try
                {
                    MainBrowserForm.Browser.BrowserLoaded -= this.OnBrowserLoaded;

                    if (this.ShowBrowser)
                    {
                        this.MainBrowserForm.Bounds = new Rectangle(50, 50, 600, 600);
                    }
                    else
                    {
                        this.MainBrowserForm.Bounds = new Rectangle(-10000, -10000, 600, 600);
                    }

                    this.OnAuthentication();
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            });
        }
        /// <summary>
        /// Subclasses override this to detect a session that is already signed in; the default
        /// always performs Login.
        /// </summary>
        protected virtual void OnAuthentication()
        {
            Login();
        }
        protected void Login()
        {
            // Each credential becomes a quoted JavaScript string literal. Backslashes are doubled
            // first so the escapes added afterwards are not doubled again; for example O'Neil
            // becomes 'O\'Neil'. A null value yields ''.
            this.MainBrowserForm.Browser.UpdateHtml("UserName", HtmlAction.InnerText, "'" + connectionParameters.UserName?.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\"", "\\\"") + "'");
            this.MainBrowserForm.Browser.UpdateHtml("Password", HtmlAction.InnerText, "'" + connectionParameters.Password?.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\"", "\\\"") + "'");
            // Credentials are dropped right after use, so Login cannot run a second time in the
            // same Connect.
            connectionParameters = null;

            // Hooked before the script runs, so a page load that follows the script goes to
            // OnLoginPageLoaded.
            MainBrowserForm.Browser.BrowserLoaded += this.OnLoginPageLoaded;

            string code = Resource.回調;
            MainBrowserForm.Browser.UpdateHtml(string.Empty, HtmlAction.EvaluateJavascript, code);
        }
        protected virtual void OnLoginPageLoaded(NativeWebBrowserEventArgs e) { }
        public void Disconnect()
        {

            // Cookies are deleted while the browser still exists, since CloseBrowser disposes it.
            this.ClearCookies();

            this.CloseBrowser();
        }
        protected virtual void ClearCookies()
        {
            // Does nothing when Connect never set an address or the window has already been
            // closed.
            if(MainBrowserForm?.Browser != null && FAddress != null)
                this.MainBrowserForm.Browser.DeleteCookies(FAddress, string.Empty);
        }
        /// <summary>
        /// The close runs on the dispatcher thread, and any exception is swallowed so Disconnect
        /// does not throw from here.
        /// </summary>
        private void CloseBrowser()
        {
            try
            {
                if (this.nativeDispatcher != null && this.MainBrowserForm != null)
                {
                    this.nativeDispatcher.Invoke(() =>
                    {
                        this.CloseWindow();
                    });
                }
            }
            catch { }
        }
        private void CloseWindow()
        {
            // Makes repeated closes a no-op, because MainBrowserForm is set to null after the
            // first close.
            if (MainBrowserForm == null)
                return;

            try
            {
                // Both handlers are removed whichever is still attached; removing a handler that
                // is not subscribed has no effect on a C# event.
                MainBrowserForm.Browser.BrowserLoaded -= this.OnBrowserLoaded;
                MainBrowserForm.Browser.BrowserLoaded -= this.OnLoginPageLoaded;
                MainBrowserForm.Close(default(PluginClosingContext));
                (MainBrowserForm as IDisposable)?.Dispose();
                MainBrowserForm = null;
            }
            catch (Exception) { }
        }
        /// <summary>
        /// Requests FAddress's cookies from the browser through a callback, which performs the
        /// download itself. The method then polls every 100 ms for up to 20 seconds for a non-empty
        /// result. It returns an empty string when the window is closed, the download fails, or
        /// time runs out, so an empty response body looks the same as a failure.
        /// </summary>
        protected string DownloadWithCookies(string url)
        {
            string cookieResult = string.Empty;
            if (MainBrowserForm == null)
                return cookieResult;

            this.MainBrowserForm.Browser.GetCookies(FAddress, (p) => {
                try
                {
                    cookieResult = Download(url, p);
                }
                catch (Exception) { }
            });

            Task.Factory.StartNew(() =>
            {
                DateTime deadline = DateTime.UtcNow.AddSeconds(20);
                while (string.IsNullOrEmpty(cookieResult) && DateTime.UtcNow < deadline)
                {
                    Thread.Sleep(100);
                }
            }).Wait(TimeSpan.FromSeconds(20));


            return cookieResult;
        }
        /// <summary>
        /// Joins every cookie as key, separator, value, terminator (the separators come from
        /// resource strings) into one header value, then sends a synchronous GET. Errors are logged
        /// and give an empty string.
        /// </summary>
        private static string Download(string url, Dictionary<string, string> cookies)
        {
            string result = string.Empty;
            try
            {
                string cookieString = string.Join(string.Empty, cookies.Select(x => x.Key + Resource.要求 + x.Value + Resource.角色));
                using (HttpClient httpClient = new HttpClient())
                {
                    HttpRequestMessage httpRequestMessage = new HttpRequestMessage(HttpMethod.Get, url);
                    httpRequestMessage.Headers.Add(Resource.去市, cookieString);

                    result = httpClient.Send(httpRequestMessage).Content.ReadAsStringAsync().Result;
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            return result;
        }

        /// <summary>
        /// Splits the content into lines and skips empty ones. The first line's field count sets
        /// the row width: a shorter later row is padded with empty strings, so a 5-field header and
        /// a 3-field row give two extra empties. Longer rows are kept as they are. Null content
        /// throws inside the try, so an empty list is returned.
        /// </summary>
        internal static List<string[]> ParseCsv(string content)
        {
            List<string[]> history = new List<string[]>();
            try
            {
                string[] historyLinesSplitted = content.Split(new string[] { Resource.활동 }, StringSplitOptions.None);

                int allParametersCount = 0;

                for (int i = 0; i < historyLinesSplitted.Length; i++)
                {
                    // Title contains all the names of parameters
                    List<string> fields = new List<string>();
                    if (!string.IsNullOrEmpty(historyLinesSplitted[i]))
                    {
                        // Substring(1, Length - 2) trims one character from each end before
                        // splitting. A one-character line throws, and the rows gathered so far are
                        // returned.
                        fields.AddRange(historyLinesSplitted[i].Substring(1, historyLinesSplitted[i].Length - 1 - 1).Split(new string[] { Resource.市场, Resource.钞 }, StringSplitOptions.None));
                        if (i == 0)
                        {
                            allParametersCount = fields.Count;
                        }
                        else
                        {
                            if (allParametersCount != fields.Count)
                            {
                                for (int j = 0, additional = (allParametersCount - fields.Count); j < additional; j++)
                                {
                                    fields.Add(string.Empty);
                                }
                            }
                        }
                        history.Add(fields.ToArray());
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            return history;
        }

        /// <summary>
        /// Starts as Disconnected. Success gives Connected with the round-trip time,
        /// DestinationPortUnreachable gives Connected without a time, and any other status or
        /// exception leaves Disconnected. A null FAddress throws in the Uri constructor and is
        /// caught.
        /// </summary>
        public PingResult Ping()
        {
            PingResult pingRes = new PingResult() { State = PingEnum.Disconnected };
            try
            {
                Ping pingSender = new Ping();

                string data = Resource.基础知识;
                byte[] buffer = System.Text.Encoding.ASCII.GetBytes(data);

                // Wait 5 seconds for a reply.

                var timeOut = TimeSpan.FromSeconds(5);
                // 5000 ms, the timeout value in the form Ping.Send expects.
                int time = (int)timeOut.TotalMilliseconds;

                // The data packet cannot be fragmented.
                PingOptions options = new PingOptions();
                options.DontFragment = true;

                // Pinging the final authentication address
                Uri parsedFAddress = new Uri(FAddress);
                PingReply reply = pingSender.Send(parsedFAddress.Host, time, buffer, options);

                Core.Instance.Loggers.Log($"{Resource.按_发送请求ED}{reply.Status}", LoggingLevel.Trace);

                // Prints the reply status.
                if (reply.Status == System.Net.NetworkInformation.IPStatus.Success)
                {
                    pingRes.PingTime = TimeSpan.FromMilliseconds((int)reply.RoundtripTime);
                    pingRes.State = PingEnum.Connected;
                    return pingRes;
                }
                if (reply.Status == System.Net.NetworkInformation.IPStatus.DestinationPortUnreachable)
                {
                    // Pinging is considered as failed but LMAX ping is working
                    pingRes.State = PingEnum.Connected;
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            return pingRes;
        }
    }
}
