/*
 * Drives an embedded browser page to read account data. InitBrowser starts InitApplying on a
 * background task, which reads an error and a culture from the page, places the window, polls
 * until the page reports login, hides the page and only then sets _initialized. GetOpenPositions,
 * GetPageValue and GetResponseForRequest return empty or default results until that flag is set.
 * Mid prices are fetched over HTTP with the browser's cookies and averaged from the XML reply.
 */
using Microsoft.CSharp.RuntimeBinder;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using CSharpBinder = Microsoft.CSharp.RuntimeBinder.Binder;

namespace LmaxVendor
{
    internal class WebSiteHelper : WebSiteHelperBase
    {
        private const string _Web_Fix_Address = "https://web-order.london-demo.lmax.com/";
        private const string _Web_Address = "https://trade.lmaxtrader.com/";
        private const string _Web_Realtime_Format = "dd/MM/yyyy HH:mm:ss";

        /// <summary>
        /// Set by InitApplying from the page's culture text; stays null when the page gives none or
        /// the one early-exit value.
        /// </summary>
        private CultureInfo _pageCultureInfo;

        internal CultureInfo PageCultureInfo => _pageCultureInfo ?? CultureInfo.InvariantCulture;

        protected override string GetRootUrl(bool fix)
        {
            // The flag selects which of two fixed root addresses the base class uses.
            return fix ? a.w.냯낒() : a.w.냯낿();
        }

        protected override void InitBrowser(NativeWebBrowserEventArgs arg)
        {
            // Runs InitApplying off the calling thread, since it sleeps and polls for login with
            // no time limit.
            Task.Factory.StartNew(InitApplying);
        }

        /// <summary>
        /// Each returned item becomes a PositionRecord keyed by position id; a later item with the
        /// same id replaces an earlier one.
        /// </summary>
        internal Dictionary<string, PositionRecord> GetOpenPositions()
        {
            var res = new Dictionary<string, PositionRecord>();

            if (!_initialized)
            {
                return res;
            }

            try
            {
                // The script text comes from an embedded resource; a call result that isn't a list
                // leaves the dictionary empty.
                string key = GetResource(a.w.냯낭());
                var response = ((IHtmlBindable)MainBrowserForm.Browser).GetHtmlValue(key,
                    HtmlGetValueAction.GetCallResult);
                if (response.Success)
                {
                    var arr = response.Result as List<object>;
                    if (arr != null)
                    {
                        foreach (var item in arr)
                        {
                            try
                            {
                                // Members are resolved at runtime by name; a missing member, a
                                // non-string id or a null instrument id throws, and the inner
                                // catch drops only that item.
                                var positionId = (string)InvokeDynamicMember(GetDynamicMember(item, a.w.냯냶()), a.w.냯넌(), a.w.냯냎(), string.Empty);
                                var instrumentId = GetDynamicMember(item, a.w.냯낰()) as string;
                                var dtConverted = Core.Instance.TimeUtils.DateTimeUtcNow;
                                if (DateTime.TryParseExact(
                                    (string)GetDynamicMember(item, a.w.냯낣()),
                                    a.w.냯냯(),
                                    CultureInfo.InvariantCulture,
                                    DateTimeStyles.None, out var dtParsed))
                                {
                                    // The page time is read as local time, so on a machine at
                                    // UTC+2 a parsed 10:00 becomes 08:00 UTC; otherwise the
                                    // current UTC time is kept.
                                    dtConverted = DateTime.SpecifyKind(dtParsed, DateTimeKind.Local);
                                    dtConverted = dtConverted.ToUniversalTime();
                                }
                                var numQty = 0.0;
                                // Failed parses leave quantity or average price at 0 instead of
                                // skipping the position.
                                double.TryParse(GetDynamicMember(item, a.w.냯냬()) as string, NumberStyles.Any, CultureInfo.InvariantCulture, out numQty);
                                var priceAvg = 0.0;
                                double.TryParse(GetDynamicMember(item, a.w.냯납()) as string, NumberStyles.Any, CultureInfo.InvariantCulture, out priceAvg);
                                res[positionId] = new PositionRecord(positionId, instrumentId.ToUpper(), numQty, dtConverted, priceAvg);
                            }
                            catch (Exception)
                            {
                            }
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                // Only failures outside the per-item loop reach here, and the dictionary built so
                // far is still returned.
                Core.Instance.Loggers.Log(exc);
            }
            return res;
        }

        /// <summary>
        /// Equivalent to reading ((dynamic)target).name; a new call site is built on every call.
        /// </summary>
        private static object GetDynamicMember(object target, string name)
        {
            var site = CallSite<Func<CallSite, object, object>>.Create(
                CSharpBinder.GetMember(CSharpBinderFlags.None, name, typeof(WebSiteHelper),
                    new[] { CSharpArgumentInfo.Create(CSharpArgumentInfoFlags.None, null) }));
            return site.Target(site, target);
        }

        /// <summary>
        /// Equivalent to ((dynamic)target).name(firstArgument, secondArgument), with the first
        /// argument bound as a constant string.
        /// </summary>
        private static object InvokeDynamicMember(object target, string name, string firstArgument, string secondArgument)
        {
            var site = CallSite<Func<CallSite, object, string, string, object>>.Create(
                CSharpBinder.InvokeMember(CSharpBinderFlags.None, name, null, typeof(WebSiteHelper),
                    new[]
                    {
                        CSharpArgumentInfo.Create(CSharpArgumentInfoFlags.None, null),
                        CSharpArgumentInfo.Create(CSharpArgumentInfoFlags.UseCompileTimeType | CSharpArgumentInfoFlags.Constant, null),
                        CSharpArgumentInfo.Create(CSharpArgumentInfoFlags.UseCompileTimeType, null)
                    }));
            return site.Target(site, target, firstArgument, secondArgument);
        }

        /// <summary>
        /// The generic parameter named Type hides System.Type inside this method. The script wraps
        /// replace between two fixed fragments; a string result is passed through predicate when
        /// given and converted with Convert.ChangeType under the current culture. Non-string
        /// results, failed calls and conversion errors all yield default(Type), and only conversion
        /// errors and exceptions are logged.
        /// </summary>
        internal Type GetPageValue<Type>(string pageKey, string replace, Func<string, string> predicate = null)
        {
            Type objValue = default(Type);

            if (!_initialized)
            {
                return objValue;
            }

            if (MainBrowserForm == null)
            {
                return objValue;
            }

            try
            {
                string key = a.w.냯낷() + replace + a.w.냯냂();
                var response = ((IHtmlBindable)this.MainBrowserForm.Browser).GetHtmlValue(
                    key,
                    HtmlGetValueAction.GetCallResult);
                if (response.Success)
                {
                    if (response.Result is string value)
                    {
                        objValue = (Type)Convert.ChangeType(predicate == null ? value : predicate(value), typeof(Type));
                    }
                }
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }
            return objValue;
        }
        private static string GetResource(string section)
        {
            Assembly programAssembly = Assembly.GetExecutingAssembly();
            using (Stream resFilestream =
                Assembly.GetExecutingAssembly().GetManifestResourceStream(programAssembly.GetName().Name + a.w.냯낤() + section))
            {
                if (resFilestream != null)
                {
                    using (StreamReader sr = new StreamReader(resFilestream, System.Text.Encoding.UTF8))
                    {
                        return sr.ReadToEnd();
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Cookies for FAddress arrive through a callback, so this polls every 100 ms for about one
        /// second. If the callback hasn't run or threw, NaN is returned; the static overload itself
        /// returns 0, not NaN, when it gets no usable data.
        /// </summary>
        internal double GetMidPrice(string instrument)
        {
            double price = Double.NaN;
            string address = FAddress + a.w.냯냭() + Uri.EscapeDataString(instrument);
            MainBrowserForm.Browser.GetCookies(FAddress, cookies =>
            {
                try
                {
                    price = GetMidPrice(address, cookies);
                }
                catch (Exception)
                {
                }
            });

            var maxTime = TimeSpan.FromSeconds(1);
            var sw = new Stopwatch();
            sw.Start();
            while (Double.IsNaN(price))
            {
                if (sw.Elapsed > maxTime)
                {
                    break;
                }

                Thread.Sleep(100);
            }

            sw.Stop();
            return price;
        }

        /// <summary>
        /// Sends one GET with the given cookies and returns the quantity-weighted average price
        /// from the XML reply, or 0 when the request fails, the reply is empty or no level has a
        /// usable price.
        /// </summary>
        internal static double GetMidPrice(string address, Dictionary<string, string> cookies)
        {
            double price = 0;
            string data = string.Empty;
            try
            {
                using (var client = new HttpClient())
                {
                    // Each cookie becomes name, a fixed separator and value followed by a second
                    // separator, and the entries are joined with that same separator.
                    client.DefaultRequestHeaders.Add(
                        a.w.낷(),
                        string.Join(a.w.냯너(), cookies.Select(cookie => cookie.Key + a.w.냯냴() + cookie.Value + a.w.냯너()))
                        );
                    client.DefaultRequestHeaders.Add(a.w.냯난(), a.w.냯냣());
                    var response = client.GetAsync(address).Result;
                    if (response.IsSuccessStatusCode)
                    {
                        data = response.Content.ReadAsStringAsync().Result;
                    }
                }
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }
            if (string.IsNullOrEmpty(data))
            {
                return price;
            }
            var doc = new XmlDocument();
            // Parsing sits outside the try blocks, so malformed XML throws to the caller; the
            // instance GetMidPrice swallows it and keeps NaN.
            doc.LoadXml(data);
            double total = 0.0;
            double sum = 0.0;
            try
            {
                var orders = doc.GetElementsByTagName(a.w.냯넎());
                if (orders == null) return price;
                foreach (XmlElement order in orders)
                {
                    foreach (XmlElement child in order.ChildNodes)
                    {
                        // The first node of each child holds quantity and the second holds price;
                        // fewer nodes throw into the catch below, which keeps price at 0 even if
                        // levels were already summed.
                        double quantity = ValueToDoubleConverter.Create(child.ChildNodes[0].InnerText);
                        double priceLevel = ValueToDoubleConverter.Create(child.ChildNodes[1].InnerText);
                        // Levels with NaN or zero price are skipped; for example 2 at 1.10 and 3
                        // at 1.20 give total 5, sum 5.8 and price 1.16.
                        if (!Double.IsNaN(priceLevel) && priceLevel != 0)
                        {
                            total += quantity;
                            sum += priceLevel * quantity;
                        }
                    }
                }
                if (total != 0)
                {
                    price = sum / total;
                }
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }
            return price;
        }

        private static Stream GetResponseStream(WebResponse response)
        {
            Stream stream = response.GetResponseStream();
            // The stream is wrapped for gzip decompression only when one fixed header has one
            // fixed value.
            if (response.Headers[a.w.냯냤()] == a.w.냯냡())
                stream = new GZipStream(stream, CompressionMode.Decompress);
            return stream;
        }

        /// <summary>
        /// Appends both report dates, formatted the same way and joined by a fixed separator, and
        /// returns the base GetResponse text, or empty on failure or before initialization.
        /// </summary>
        internal string GetResponseForRequest(ReportRequestParameters pars, string address)
        {
            if (!_initialized)
            {
                return string.Empty;
            }

            // These casts run outside the try, so a null or non-DateTime setting value throws to
            // the caller.
            var dtFrom = (DateTime)pars.ReportType.Settings.GetItemByName(a.w.냊()).Value;
            var dtTo = (DateTime)pars.ReportType.Settings.GetItemByName(a.w.냛()).Value;
            address = FAddress + address + dtFrom.ToString(a.w.냯낙()) + a.w.냯낗() + dtTo.ToString(a.w.냯낙());
            string data = string.Empty;
            try
            {
                data = base.GetResponse(address);
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }
            return data;
        }

        private void InitApplying()
        {
            try
            {
                //try get error from verification in case fail
                string key = a.w.냯냕();
                // A non-empty error string from the page is kept in _verificationError and ends
                // initialization with _initialized still false.
                var response = ((IHtmlBindable)MainBrowserForm.Browser).GetHtmlValue(key, HtmlGetValueAction.GetCallResult);
                if (response.Success)
                {
                    if (response.Result is string responseValue && !string.IsNullOrEmpty(responseValue))
                    {
                        _verificationError = responseValue;
                        return;
                    }
                }

                //try get culture
                key = a.w.냯냀();
                response = ((IHtmlBindable)MainBrowserForm.Browser).GetHtmlValue(key, HtmlGetValueAction.GetCallResult);
                if (response.Success)
                {
                    if (response.Result is string responseValue)
                    {
                        // This one culture value also ends initialization early, leaving
                        // _initialized false.
                        if (responseValue == a.w.냯냞())
                        {
                            return;
                        }

                        // Keeps the text before the first space with underscores turned into
                        // hyphens, so "en_GB x" becomes "en-GB"; an unknown name throws
                        // CultureNotFoundException, whose message lands in _verificationError.
                        _pageCultureInfo = new CultureInfo(responseValue.Split(' ')[0].Replace('_', '-'));
                    }
                }

                //show browser if needed
                if (this.ShowBrowser)
                {
                    ((IBound)MainBrowserForm).Bounds = new Rectangle(50, 50, 1200, 800);
                }
                else
                {
                    ((IBound)MainBrowserForm).Bounds = new Rectangle(-10000, -10000, 1200, 800);
                }

                //try get verification state
                key = a.w.냯냼();
                // Polls every 200 ms until the page reports true, stopping only if MainBrowserForm
                // becomes null; failed calls and non-bool results just continue the loop.
                while (true)
                {
                    if (MainBrowserForm == null)
                    {
                        return;
                    }

                    Thread.Sleep(200);
                    try
                    {
                        response = ((IHtmlBindable)MainBrowserForm.Browser).GetHtmlValue(key, HtmlGetValueAction.GetCallResult);
                        var logged = false;
                        if (response.Success)
                        {
                            if (response.Result is bool result)
                            {
                                logged = result;
                                if (logged)
                                {
                                    break;
                                }
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }

                //hide page content
                key = a.w.냯넄();
                ((IHtmlBindable)MainBrowserForm.Browser).UpdateHtml(string.Empty, HtmlAction.HtmlHideContent, key);
                Thread.Sleep(1000);
                //hide browser
                key = a.w.냯냮();
                ((IHtmlBindable)MainBrowserForm.Browser).UpdateHtml(string.Empty, HtmlAction.HtmlHideContent, key);

                // Set last, so the query methods run only after login was seen and the page was
                // hidden.
                _initialized = true;
            }
            catch (Exception exc)
            {
                // Failures here are reported through _verificationError rather than the logger,
                // and the flag stays false.
                _verificationError = exc.Message;
            }
        }
    }
}
