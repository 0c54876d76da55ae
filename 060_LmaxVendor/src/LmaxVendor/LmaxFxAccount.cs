/*
 * Specializes the browser login for one account site. It picks the address by the demo flag and
 * runs a script to check whether the session is already signed in before falling back to entering
 * credentials. After the login page loads, it reads an error message and sets either LastError or
 * AuthCompleted. It also downloads an account statement one day at a time with the browser's
 * cookies and merges the parsed rows into one table.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using System.Threading.Tasks;

namespace LMAXVendor
{
    internal class LmaxFxAccount : LmaxAccount
    {
        private const string DemoAccountAddress = "https://account.london-demo.lmax.com";
        private const string LiveAccountAddress = "https://account.lmaxtrader.com";

        /// <summary>
        /// Both the demo and the live address come from resource strings.
        /// </summary>
        protected override string GetAddress(bool isDemo)
        {
            if (!isDemo)
            {
                return Resource.秘密_订阅地址;
            }
            return Resource.基于演示;
        }
        protected override bool ShowBrowser => false;
        protected override void OnAuthentication()
        {
            string script = Resource.硬币计价配对号;
            NativeJavascriptResponse authJS = MainBrowserForm.Browser.GetHtmlValue(script);
            // A successful script whose result is null counts as an existing authenticated
            // session, so no credentials are entered.
            if (authJS.Success && authJS.Result == null)
            {
                this.AuthCompleted = true;
                // avoid stoing sensitive info in RAM
                this.connectionParameters = null;
                return;
            }

            // UserName and password from user needed for log in
            base.OnAuthentication();
        }
        /// <summary>
        /// The check runs on a pool task instead of inside the browser's event callback.
        /// </summary>
        protected override void OnLoginPageLoaded(NativeWebBrowserEventArgs e)
        {
            Task.Factory.StartNew(this.CheckLoginResult);
        }

        /// <summary>
        /// Waits at most 20 seconds for the load. If it has not finished, the empty list created
        /// here is returned; error is always empty.
        /// </summary>
        internal List<string[]> GetAccountStatement(ReportRequestParameters parameters, out string error)
        {
            error = string.Empty;
            List<string[]> history = new List<string[]>();
            Task.Factory.StartNew(() => history = LoadAccountStatement(parameters)).Wait(20000);

            return history;
        }
        private List<string[]> LoadAccountStatement(ReportRequestParameters parameters)
        {
            List<string[]> result = new List<string[]>();
            if (MainBrowserForm == null)
            {
                return result;
            }

            // Both settings are cast straight to DateTime, so a missing item or a value of another
            // type throws here.
            DateTime dtFrom = (DateTime)parameters.ReportType.Settings.GetItemByName(Resource.开始时间_模式).Value;
            DateTime dtTill = (DateTime)parameters.ReportType.Settings.GetItemByName(Resource.结束时间_模式).Value;

            NativeJavascriptResponse uaResponse = MainBrowserForm.Browser.GetHtmlValue("navigator.userAgent");
            string statementAddress = uaResponse.Success ? uaResponse.Result as string : null;
            if (string.IsNullOrEmpty(statementAddress))
            {
                Core.Instance.Loggers.Log($"GetUserAgent return message: {uaResponse.Message}", LoggingLevel.Error);
                return result;
            }

            // One request is made per calendar day from dtFrom through dtTill inclusive, so a
            // three-day range makes three requests.
            bool isFirstDay = true;
            while (dtFrom.Date <= dtTill.Date)
            {
                string ret;
                try
                {
                    string address = statementAddress + "?startDate=" + dtFrom.ToString("yyyy-MM-dd");
                    ret = DownloadWithCookies(address);
                }
                catch (Exception ex)
                {
                    // A day whose download throws is logged and skipped, and the loop moves on to
                    // the next day.
                    Core.Instance.Loggers.Log(ex);
                    dtFrom = dtFrom.AddDays(1);
                    continue;
                }

                var x = ParseCsv(ret);
                // The title line is kept only for the first day
                if (isFirstDay)
                {
                    // The flag is cleared even if the first day returned no rows, in which case no
                    // header line is kept at all.
                    isFirstDay = false;
                }
                else if (x.Count > 0)
                {
                    x.RemoveAt(0);
                }
                result.AddRange(x);
                dtFrom = dtFrom.AddDays(1);
            }

            return result;
        }

        /// <summary>
        /// A non-empty message from the script becomes LastError, so Connect fails with that text.
        /// Otherwise, including when the script itself fails, the login counts as complete.
        /// </summary>
        private void CheckLoginResult()
        {
            string htmlMsg = Resource.回调错误;
            NativeJavascriptResponse authJS = MainBrowserForm.Browser.GetHtmlValue(htmlMsg);

            if (authJS.Success)
            {
                string message = authJS.Result as string;
                if (message != null && !string.IsNullOrEmpty(message))
                {
                    this.LastError = message;
                    return;
                }
            }
            this.AuthCompleted = true;
        }
    }
}
