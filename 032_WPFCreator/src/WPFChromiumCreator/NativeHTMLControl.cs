/*
 * A WPF Chromium browser control that loads local or remote HTML, pulls template elements out of
 * the markup, points stylesheet links at the selected theme, and connects DOM events to .NET
 * handlers through a script-bound object. LoadHTML parses the page with HtmlAgilityPack, caches
 * and strips templates, rewrites theme links, clears handlersCache and then loads the result. When
 * the main frame finishes loading, isBrowserReady is set and the input queue starts, so scripts
 * queued by AddEventHandler, RemoveEventHandler and InsertTemplate run against the new page. Page
 * callbacks reach OnEvent, which queues the registered handlers on the output processor. A static
 * pool of CACHE_SIZE preloaded controls, hosted in an off-screen window, is handed out by
 * CreateNativeHTMLControl and refilled later.
 */
namespace WPFChromiumCreator
{
    using CefSharp;
    using CefSharp.Event;
    using CefSharp.JavascriptBinding;
    using CefSharp.Wpf;
    using HtmlAgilityPack;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Net.Http;
    using System.Threading.Tasks;
    using System.Web;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Threading;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using WPFChromiumCreator.Misc.Extensions;
    using WPFCreator;
    using Application = System.Windows.Application;
    using Cursors = System.Windows.Input.Cursors;
    using Grid = System.Windows.Controls.Grid;
    using Point = System.Windows.Point;
    using Window = System.Windows.Window;

    internal sealed partial class NativeHTMLControl : ChromiumWebBrowser, IHTMLNativeControl
    {
        /// <summary>
        /// One pending dispatch of a page event. Handlers is the same list object stored in
        /// handlersCache, not a copy, so handlers added to or removed from that list before
        /// processing are seen when it runs.
        /// </summary>
        private class OutputJSEventHolder
        {
            public string ElementId;
            public object Args;
            public List<JavaScriptHandler> Handlers { get; set; }
        }

        /// <summary>
        /// Process calls each handler of the holder in list order. An exception from one handler is
        /// logged and the remaining handlers still run.
        /// </summary>
        private class OutputJSBufferedProcessor : BufferedProcessor<OutputJSEventHolder>
        {
            protected override void Process(OutputJSEventHolder subject)
            {
                for (int i = 0; i < subject.Handlers.Count; i++)
                {
                    try
                    {
                        subject.Handlers[i](subject.ElementId, subject.Args);
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex);
                    }
                }
            }
        }

        /// <summary>
        /// Name under which jsBoundObject is exposed to page script. It must match the name in
        /// DEFAULT_HTML's BindObjectAsync call and in the generated "bound.onEvent" scripts,
        /// because the resolve handler registers the object only when script asks for this name.
        /// </summary>
        private const string BOUND_OBJECT_NAME = "bound";

        public bool FocusedNative { get { return IsFocused; } }

        public INativeLayout Layout { get; internal set; }

        /// <summary>
        /// Off the control's dispatcher thread, reads CanGoBack through a synchronous Invoke on the
        /// application dispatcher and returns the captured value, so the caller blocks until the UI
        /// thread runs it.
        /// </summary>
        public bool CanGoBackNative
        {
            get
            {
                if (!Dispatcher.CheckAccess())
                {
                    bool value = false;
                    Application.Current.Dispatcher.Invoke(new Func<bool>(() => value = CanGoBack));
                    return value;
                }

                return CanGoBack;
            }
        }

        /// <summary>
        /// Same marshalling as CanGoBackNative, applied to CanGoForward.
        /// </summary>
        public bool CanGoForwardNative
        {
            get
            {
                if (!Dispatcher.CheckAccess())
                {
                    bool value = false;
                    Application.Current.Dispatcher.Invoke(new Func<bool>(() => value = CanGoForward));
                    return value;
                }

                return CanGoForward;
            }
        }

        /// <summary>
        /// Works only when LifeSpanHandler is a LifespanHandler. Otherwise the getter returns false
        /// and the setter does nothing.
        /// </summary>
        public bool AllowOpenNewWindow
        {
            get
            {
                return (LifeSpanHandler as LifespanHandler) != null && (LifeSpanHandler as LifespanHandler).AllowOpenNewWindow;
            }
            set
            {
                if (LifeSpanHandler as LifespanHandler != null)
                    (LifeSpanHandler as LifespanHandler).AllowOpenNewWindow = value;
            }
        }

        /// <summary>
        /// The value is kept here as well, so the getter still answers when RequestHandler is not a
        /// CustomRequestHandler. The setter forwards it only when it is one.
        /// </summary>
        private bool processLinkByExternalBrowser;
        public bool ProcessLinkByExternalBrowser
        {
            get { return processLinkByExternalBrowser; }
            set
            {
                processLinkByExternalBrowser = value;
                if (RequestHandler as CustomRequestHandler != null)
                    (RequestHandler as CustomRequestHandler).ProcessLinkByExternalBrowser = value;
            }
        }

        /// <summary>
        /// Same pattern as ProcessLinkByExternalBrowser: the local copy is always stored and
        /// forwarded only to a CustomRequestHandler.
        /// </summary>
        private bool supressHistoryForwarding;
        public bool SupressHistoryForwarding
        {
            get { return supressHistoryForwarding; }
            set
            {
                supressHistoryForwarding = value;
                if (RequestHandler as CustomRequestHandler != null)
                    (RequestHandler as CustomRequestHandler).SupressHistoryForwarding = supressHistoryForwarding;
            }
        }

        public event Action<NativeWebBrowserEventArgs> BrowserLoaded;

        public event Action OnMouseDownOnDraggableElement;

        public event Action OnMouseOnDoubleClick;

        public event Action OnBrowserSubprocessTerminated;

        public event Action CloseByLifeSpan;

        /// <summary>
        /// Explicit interface members forward to the base control's own Address and IsEnabled.
        /// </summary>
        string IHTMLNativeControl.Address { get { return this.Address; } set { this.Address = value; } }

        bool INativeControl.IsEnabled { get { return this.IsEnabled; } set { this.IsEnabled = value; } }
        private string currentHTMLPath;
        private string currentHTML;
        /// <summary>
        /// Maps element id to event name to handlers. Only the first handler for an element/event
        /// pair installs a script hook; later ones are only appended. Every access is guarded by
        /// cacheLocker. The map is cleared on each local LoadHTML because the new page carries no
        /// hooks.
        /// </summary>
        private readonly Dictionary<string, Dictionary<string, List<JavaScriptHandler>>> handlersCache = new();
        private readonly object cacheLocker = new object();
        /// <summary>
        /// Cleared before each load and set on the main frame's FrameLoadEnd. ExecuteAction starts
        /// the input queue only while this is true.
        /// </summary>
        private bool isBrowserReady;
        /// <summary>
        /// Templates keyed by name. LoadHTML never clears this map and skips names already present,
        /// so the first definition seen keeps winning across page loads.
        /// </summary>
        private readonly Dictionary<string, Template> templatesCache = new();
        const int CACHE_SIZE = 4;
        /// <summary>
        /// Minimal page whose startup script binds the "bound" object. Pooled controls load it so
        /// that they are initialized and bound before they are handed out.
        /// </summary>
        const string DEFAULT_HTML = "<html><head><script type=\"text/javascript\">(async function(){await CefSharp.BindObjectAsync(\"bound\");})();</script></head>\r\n<body style=\"background-color: #252e37; \"></body>\r\n</html>";
        private readonly JavaScriptBound jsBoundObject = new JavaScriptBound();

        /// <summary>
        /// Fills the pool the first time the type is used. This creates a window, so that first use
        /// must happen on a thread able to host WPF windows.
        /// </summary>
        static NativeHTMLControl()
        {
            FillCache();
        }

        /// <summary>
        /// Private, so instances come only from FillCache or CreateNativeHTMLControl. It wires the
        /// bound object's callbacks, lifetime, request and theme events and starts the output
        /// processor at once. The input processor stays stopped until a page is ready.
        /// </summary>
        private NativeHTMLControl()
        {
            jsBoundObject.JSEvent += OnEvent;
            jsBoundObject.OnMouseDownOnDraggableElement += MouseDownOnDraggableElement;
            jsBoundObject.OnMouseOnDoubleClick += MouseOnDoubleClick;
            JavascriptObjectRepository.ResolveObject += JavascriptObjectRepository_ResolveObject;
            FrameLoadEnd += B_FrameLoadEnd;
            CustomRequestHandler crequestHandler = new CustomRequestHandler();
            IsBrowserInitializedChanged += B_IsBrowserInitializedChanged;
            MenuHandler = new CustomMenuHandler();
            RequestHandler = crequestHandler;
            LifeSpanHandler = new LifespanHandler();
            (LifeSpanHandler as LifespanHandler).OnClose += () => CloseByLifeSpan?.Invoke();
            UseLayoutRounding = true;

            crequestHandler.RenderProcessTerminate += () => OnBrowserSubprocessTerminated?.Invoke();
            TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedThemeChanged += ThemesOnSelectedThemeChanged;

            outputJSBufferedProcessor.Start();
        }

        /// <summary>
        /// Registers jsBoundObject lazily, when page script requests the "bound" name. The
        /// camel-case converter is why the generated scripts call onEvent,
        /// mouseDownOnDraggableElement and mouseOnDoubleClick.
        /// </summary>
        private void JavascriptObjectRepository_ResolveObject(object sender, JavascriptBindingEventArgs e)
        {
            var repo = e.ObjectRepository;
            if (e.ObjectName == BOUND_OBJECT_NAME)
            {
                repo.NameConverter = new CamelCaseJavascriptNameConverter();
                repo.Register(BOUND_OBJECT_NAME, jsBoundObject, BindingOptions.DefaultBinder);
            }
        }
        /// <summary>
        /// Overridden without calling the base implementation, so the base class's handling of the
        /// hidden state is skipped.
        /// </summary>
        protected override void OnBrowserWasHidden(bool hidden)
        {

        }

        /// <summary>
        /// Rewrites stylesheet links in the page that is already loaded, moving them from the
        /// previous theme's folder to the new one.
        /// </summary>
        private void ThemesOnSelectedThemeChanged(object sender, ThemesEventArgs e)
        {
            ChangeThemeLinks(e.PreviousTheme, e.Theme);
        }

        /// <summary>
        /// Detaches from the bound object, the script repository and the application-wide theme
        /// event, and stops both queues before base disposal. Without the theme unsubscription, the
        /// theme service would keep the disposed control alive and keep calling into it.
        /// </summary>
        protected override void Dispose(bool isDisposing)
        {
            jsBoundObject.JSEvent -= OnEvent;
            jsBoundObject.OnMouseDownOnDraggableElement -= MouseDownOnDraggableElement;
            jsBoundObject.OnMouseOnDoubleClick -= MouseOnDoubleClick;
            if (JavascriptObjectRepository != null)
                JavascriptObjectRepository.ResolveObject -= JavascriptObjectRepository_ResolveObject;
            TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedThemeChanged -= ThemesOnSelectedThemeChanged;

            outputJSBufferedProcessor.Stop();
            inputJSBufferedProcessor.Stop();

            base.Dispose(isDisposing);
        }

        /// <summary>
        /// Creates the resource factory on the first call only. It then reads the whole stream into
        /// memory and registers the bytes under path, with the MIME type taken from the file
        /// extension.
        /// </summary>
        public void RegisterResource(string path, Stream stream)
        {
            if (ResourceRequestHandlerFactory == null)
            {
                var factory = new ResourceRequestHandlerFactory();
                var t = factory as IResourceRequestHandlerFactory;
                ResourceRequestHandlerFactory = factory;
            }

            // Read bytes
            using (var binaryReader = new BinaryReader(stream))
            {
                // Reading by Length needs a seekable stream whose size fits in an int. Disposing
                // the BinaryReader also closes the caller's stream.
                var buffer = binaryReader.ReadBytes((int)stream.Length);
                ((ResourceRequestHandlerFactory)ResourceRequestHandlerFactory).RegisterHandler(path, buffer, ResourceHandler.GetMimeType(Path.GetExtension(path))); // Method allows registering multiple handlers 
            }
        }


        /// <summary>
        /// An empty or null path does nothing. Addresses starting with "http" are navigated to
        /// directly. Any other path is parsed, stripped of templates, rewritten for the theme and
        /// loaded as a string, or deferred until the browser is initialized.
        /// </summary>
        public void LoadHTML(string htmlPath, string htmlcontent = null, string folderName = null)
        {
            if (string.IsNullOrEmpty(htmlPath))
                return;

            // Matches both http and https. This path skips template extraction, theme rewriting
            // and the clearing of handlersCache.
            if (htmlPath.StartsWith("http"))
            {
                isBrowserReady = false;
                inputJSBufferedProcessor.Stop();
                this.Load(htmlPath);
                return;
            }

            currentHTMLPath = htmlPath;

            HtmlDocument document = new HtmlDocument();
            // Supplied content takes priority; the path is read only when htmlcontent is null or
            // empty.
            if (string.IsNullOrEmpty(htmlcontent))
            {
                if (htmlPath.StartsWith("file:///"))
                    htmlPath = htmlPath.Substring("file:///".Length);
                if (Uri.IsWellFormedUriString(htmlPath, UriKind.Absolute))
                {
                    // The download is waited on with .Result, so the calling thread blocks until
                    // the whole page has been fetched.
                    using (HttpClient client = new HttpClient())
                    using (Stream s = client.GetStreamAsync(htmlPath).Result)
                        document.Load(s);
                }
                else
                    document.Load(htmlPath.Replace("%20", " "));
            }
            else
            {
                document.LoadHtml(htmlcontent);
            }
            // The XPath condition holds only for elements whose template attribute exists and is
            // not empty.
            var templatesArr = document.DocumentNode.SelectNodes(".//*[@template!='']");
            if (templatesArr != null)
                foreach (var templateNode in templatesArr)
                {
                    // Elements marked with a dummy attribute are removed from the page like any
                    // template, but they are never cached.
                    if (templateNode.Attributes["dummy"] == null)
                    {
                        var templateName = templateNode.Attributes["template"].Value;

                        if (templatesCache.ContainsKey(templateName))
                            continue;

                        var template = new Template
                        {
                            Name = templateName,
                            Xml = templateNode,
                            ParentId = templateNode.ParentNode.Attributes["id"]?.Value,
                        };

                        templatesCache.Add(templateName, template);
                    }
                    // Templates are removed so they do not render. SelectNodes returned a separate
                    // collection, so detaching nodes from the tree does not disturb this loop.
                    templateNode.ParentNode.RemoveChild(templateNode);
                }

            ChangeThemeLinksBeforeLoad(document, folderName);

            // InnerHtml of the document node is the whole serialized document after template
            // removal and link rewriting.
            currentHTML = document.DocumentNode.InnerHtml;

            // Old page handlers are dropped, so callers must register their handlers again once
            // the new page has loaded, for example from LoadHTMLFinished.
            lock (cacheLocker)
            {
                handlersCache.Clear();
            }

            if (currentHTML == null)
                return;

            // Before initialization the HTML is stored and later loaded by
            // B_IsBrowserInitializedChanged. The request flag is still set, so the first
            // FrameLoadEnd raises LoadHTMLFinished.
            if (!IsBrowserInitialized)
            {
                loadHTMLWasRequested = true;
                needLoadHTMLOnInitialization = currentHTML;
                return;
            }

            if (IsBrowserInitialized && currentHTML != null)
            {
                // Clearing the ready flag and stopping the queue keeps scripts queued during the
                // load waiting for the new page's main-frame FrameLoadEnd, instead of running
                // against the page being replaced.
                isBrowserReady = false;
                inputJSBufferedProcessor.Stop();

                loadHTMLWasRequested = true;

                this.LoadHtml(currentHTML, currentHTMLPath);

            }
        }

        public event Action LoadHTMLFinished;

        /// <summary>
        /// Registers handler for a DOM event on elementId. Only the first handler for a pair queues
        /// a script that assigns the element's event property to a function calling bound.onEvent;
        /// the payload depends on eventName. Exceptions are logged, not thrown.
        /// </summary>
        public void AddEventHandler(string elementId, string eventName, JavaScriptHandler handler, bool stopPropogation = true, string valueSource = "value")
        {
            try
            {
                if (IsDisposed)
                    return;

                // Whether a hook is needed is decided under the lock, but the script is queued
                // after the lock is released.
                bool addHandlerToJs = false;
                lock (cacheLocker)
                {
                    if (handlersCache.TryGetValue(elementId, out var events))
                    {
                        if (events.TryGetValue(eventName, out var eventHandlers))
                        {
                            // List.Add accepts duplicates, so adding the same handler twice makes
                            // it run twice per event.
                            eventHandlers.Add(handler);
                        }
                        else
                        {
                            events.Add(eventName, new List<JavaScriptHandler> { handler });
                            addHandlerToJs = true;
                        }
                    }
                    else
                    {
                        handlersCache.Add(elementId, new Dictionary<string, List<JavaScriptHandler>>()
                        {
                            {eventName, new List<JavaScriptHandler>{handler}},
                        });
                        addHandlerToJs = true;
                    }
                }

                if (addHandlerToJs)
                {
                    var stopPropogationStr = stopPropogation ? "ev.stopPropagation();" : string.Empty;
                    // For example, valueSource "checked" makes the hook send this.checked. Only
                    // the oninput hook uses this value.
                    var value = "this." + valueSource;

                    switch (eventName)
                    {
                        // No hook is installed. Handlers run only when page script itself calls
                        // bound.onEvent with this event name.
                        case "oncustomevent":
                            break;
                        case "oninput":
                            ExecuteAction(() =>
                            {
                                if (IsDisposed)
                                    return;

                                // Assigning the on-property replaces any handler the page had set
                                // on that same property.
                                this.ExecuteScriptAsync($"document.getElementById('{elementId}').{eventName} = function(ev){{ {BOUND_OBJECT_NAME}.onEvent('{elementId}', '{eventName}', {value}); {stopPropogationStr} }}");
                            });
                            break;
                        // Sends checked for checkbox and radio inputs and value for anything else.
                        case "onchange":
                            ExecuteAction(() =>
                            {
                                if (IsDisposed)
                                    return;

                                this.ExecuteScriptAsync($"document.getElementById('{elementId}').{eventName} = function(ev)" +
                                    $"{{ " +
                                    $"var controlValue = this.tagName === 'INPUT' && (this.type == 'checkbox' || this.type == 'radio') ? this.checked : this.value; {BOUND_OBJECT_NAME}.onEvent('{elementId}', '{eventName}', controlValue ); {stopPropogationStr} " +
                                    $"}}");
                            });
                            break;
                        // Sends ev.deltaY and always calls preventDefault. The stopPropogation
                        // argument is not applied to this event.
                        case "onwheel":
                            ExecuteAction(() =>
                            {
                                if (IsDisposed)
                                    return;

                                this.ExecuteScriptAsync($"document.getElementById('{elementId}').{eventName} = function(ev){{ {BOUND_OBJECT_NAME}.onEvent('{elementId}', '{eventName}', ev.deltaY); ev.preventDefault(); }}");
                            });
                            break;
                        // All three key events send an object with key and keyCode.
                        case "onkeyup":
                        case "onkeypress":
                        case "onkeydown":
                            ExecuteAction(() =>
                            {
                                if (IsDisposed)
                                    return;

                                this.ExecuteScriptAsync($"document.getElementById('{elementId}').{eventName} = function(ev){{ {BOUND_OBJECT_NAME}.onEvent('{elementId}', '{eventName}', {{key: ev.key, keyCode: ev.keyCode}}); {stopPropogationStr} }}");
                            });
                            break;
                        // Uses addEventListener rather than the on-property, and ignores
                        // stopPropogation. Pressing starts a 50 ms timer; once more than 20 ticks
                        // have passed (from the 21st, about 1050 ms), every further tick calls
                        // onEvent until mouseup on the body or mouseleave on the element.
                        case "onhold":
                            ExecuteAction(() =>
                            {
                                if (IsDisposed)
                                    return;

                                this.ExecuteScriptAsync(
                                    $"(function() {{" +
                                        $"var mouseTimer;" +
                                        $"var loopsPassed = 0;" +
                                        $"function mouseDown() {{" +
                                        $"mouseUp();" +
                                        $"mouseTimer = window.setInterval(execMouseDown, 50);" +
                                        $"}}" +
                                        $"function mouseUp() {{ " +
                                        $"if (mouseTimer) {{" +
                                        $"loopsPassed = 0;" +
                                        $"window.clearTimeout(mouseTimer);" +
                                        $"}}" +
                                        $"}}" +
                                        $"function execMouseDown() {{ " +
                                        $"loopsPassed++;" +
                                        $"if (loopsPassed > 20) {{{BOUND_OBJECT_NAME}.onEvent('{elementId}', '{eventName}')" +
                                        $"}}" +
                                        $"}}" +
                                        $"var elem = document.getElementById(\"{elementId}\");" +
                                        $"elem.addEventListener(\"mousedown\", mouseDown);" +
                                        $"elem.addEventListener(\"mouseleave\", mouseUp);" +
                                        $"document.body.addEventListener(\"mouseup\", mouseUp); " +
                                    $"}}" +
                                    $"());");
                            });
                            break;
                        // Sends ClickCount from ev.detail, which the browser sets to 1 for a
                        // single click and 2 for a double click.
                        case "onclick":
                        case "onmousedown":
                            ExecuteAction(() =>
                            {
                                if (IsDisposed)
                                    return;

                                this.ExecuteScriptAsync($"document.getElementById('{elementId}').{eventName} = function(ev){{ {BOUND_OBJECT_NAME}.onEvent('{elementId}', '{eventName}', {{ ClickCount: ev.detail }} ); {stopPropogationStr} }}");
                            });
                            break;
                        // Sends the pointer position in screen coordinates as X and Y.
                        case "onmousemove":
                            ExecuteAction(() =>
                            {
                                if (IsDisposed)
                                    return;

                                this.ExecuteScriptAsync($"document.getElementById('{elementId}').{eventName} = function(ev){{ {BOUND_OBJECT_NAME}.onEvent('{elementId}', '{eventName}', {{X: ev.screenX , Y: ev.screenY }} ); {stopPropogationStr} }}");
                            });
                            break;
                        // Any other event name gets a hook that sends no payload.
                        default:
                            ExecuteAction(() =>
                            {
                                if (IsDisposed)
                                    return;

                                this.ExecuteScriptAsync($"document.getElementById('{elementId}').{eventName} = function(ev){{ {BOUND_OBJECT_NAME}.onEvent('{elementId}', '{eventName}'); {stopPropogationStr} }}");
                            });
                            break;
                    }
                }

                // Every onclick registration also adds a no-op onmousedown handler, which installs
                // an onmousedown hook using the same stopPropogation setting. The recursive call
                // uses "onmousedown", so it does not recurse again.
                if (eventName == "onclick")
                {
                    AddEventHandler(elementId, "onmousedown", OnEmptyEvent, stopPropogation, "value");
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }

        /// <summary>
        /// Removes one occurrence of handler, matched by delegate equality; a handler that is not
        /// in the list changes nothing. Removing the last handler for an event queues a script that
        /// nulls the element's event property and drops the cache entries.
        /// </summary>
        public void RemoveEventHandler(string elementId, string eventName, JavaScriptHandler handler)
        {
            lock (cacheLocker)
            {
                if (handlersCache.TryGetValue(elementId, out var events))
                {
                    // A null or empty event name clears every handler list of the element but
                    // leaves its hooks in the page. Their later calls reach OnEvent, find no list
                    // and are ignored.
                    if (string.IsNullOrEmpty(eventName))
                    {
                        events.Clear();
                    }
                    else if (events.TryGetValue(eventName, out var handlers))
                    {
                        handlers.Remove(handler);
                        if (handlers.Count == 0)
                        {
                            var browser = this;
                            ExecuteAction(() =>
                            {
                                if (browser.IsDisposed)
                                    return;

                                browser.ExecuteScriptAsync($"document.getElementById('{elementId}').{eventName} = null");
                            });

                            events.Remove(eventName);

                            if (events.Count == 0)
                            {
                                handlersCache.Remove(elementId);
                            }
                        }
                    }
                }
            }

            // Mirrors the onclick pairing in AddEventHandler, removing one of the no-op
            // onmousedown handlers added there.
            if (eventName == "onclick")
            {
                RemoveEventHandler(elementId, "onmousedown", OnEmptyEvent);
            }
        }

        /// <summary>
        /// Clones a cached template, gives it elementId, and queues an insertAdjacentHTML into the
        /// parent element. An unknown template name does nothing. When neither parentNodeId nor the
        /// template's recorded parent id is set, it throws.
        /// </summary>
        public void InsertTemplate(string templateName, string elementId, string parentNodeId = null, HtmlInsertPosition position = HtmlInsertPosition.beforeend)
        {
            if (templatesCache.TryGetValue(templateName, out Template template))
            {
                var xmlCopy = template.Xml.CloneNode(true);

                xmlCopy.SetAttributeValue("id", elementId);

                var subElements = xmlCopy.SelectNodes(".//*[@templateitem!='']");

                if (subElements != null)
                    foreach (var subElement in subElements)
                    {
                        var templateItem = subElement.GetAttributeValue("templateItem", string.Empty);
                        // For example, elementId "row5" and a templateitem value of "price" give
                        // the sub-element id "row5:price".
                        var subElementId = elementId + ":" + templateItem;
                        subElement.SetAttributeValue("id", subElementId);
                    }

                string insertPosition = "beforeend";

                if (position == HtmlInsertPosition.afterbegin)
                    insertPosition = "afterbegin";

                if (string.IsNullOrEmpty(parentNodeId))
                    parentNodeId = template.ParentId;

                if (string.IsNullOrEmpty(parentNodeId))
                    throw new Exception("No parent node id for " + templateName + " template");

                ExecuteAction(() =>
                {
                    if (IsDisposed)
                        return;

                    // Line breaks are replaced with spaces because the markup is embedded in a
                    // single-quoted script string literal, which cannot contain raw line breaks.
                    this.ExecuteScriptAsync(
                        $"var parent = document.getElementById('{parentNodeId}').insertAdjacentHTML('{insertPosition}', '{xmlCopy.OuterHtml.Replace('\r', ' ').Replace('\n', ' ')}');");
                });
            }
        }

        /// <summary>
        /// Evaluates script synchronously by waiting on .Result. It fails fast while the main frame
        /// cannot run script, and exceptions are logged and returned as a failed response. What
        /// elementId and additionalParam mean depends on the action.
        /// </summary>
        public NativeJavascriptResponse GetHtmlValue(string elementId, HtmlGetValueAction htmlAction, string additionalParam = null)
        {
            if (!CanExecuteJavascriptInMainFrame)
                return new NativeJavascriptResponse { Success = false, Message = "Browser is not ready yet" };

            try
            {
                switch (htmlAction)
                {
                    case HtmlGetValueAction.GetAttributeValue:
                        // additionalParam is appended as an expression after the element. For
                        // example, "value" evaluates document.getElementById(id).value.
                        return CreateNativeJavascriptResponseFromJavascriptResponse(this.EvaluateScriptAsync($"document.getElementById('{elementId}').{additionalParam};").Result);
                    case HtmlGetValueAction.ElementPosition:
                        {
                            {

                                // Converts the element's left and top to screen coordinates
                                // through PointToScreen. Width and height stay in page units, and
                                // each number is truncated by ParseNember.
                                var jsResponce = this.EvaluateScriptAsync("document.getElementById('" + elementId + "').getBoundingClientRect();").Result;

                                if (jsResponce.Success)
                                {
                                    var expando = jsResponce.Result as System.Dynamic.ExpandoObject;

                                    if (expando == null)
                                        return new NativeJavascriptResponse { Success = false, Message = "No ExpandoObject" };

                                    dynamic x = expando;

                                    int resX = ParseNember(x.left);
                                    int resY = ParseNember(x.top);

                                    Point p = new Point();

                                    // PointToScreen needs the UI thread, so the conversion is
                                    // marshalled with a blocking Dispatcher.Invoke.
                                    Dispatcher.Invoke(DispatcherPriority.Normal, (Action)(() => p = this.PointToScreen(new Point(resX, resY))));

                                    System.Drawing.Rectangle res = new System.Drawing.Rectangle((int)p.X, (int)p.Y, ParseNember(x.width), ParseNember(x.height));

                                    return new NativeJavascriptResponse
                                    {
                                        Success = jsResponce.Success,
                                        Message = jsResponce.Message,
                                        Result = res
                                    };

                                }
                                else
                                    return CreateNativeJavascriptResponseFromJavascriptResponse(jsResponce);
                            }
                        }
                    case HtmlGetValueAction.Text:
                        // Here elementId is treated as a class name. The result is the innerText
                        // of the first child of the first matching element.
                        return CreateNativeJavascriptResponseFromJavascriptResponse(this.EvaluateScriptAsync($"document.getElementsByClassName('{elementId}')[0].children[0].innerText;").Result);

                    case HtmlGetValueAction.ExistsElement:
                        // additionalParam is a CSS selector, and the result is true or false
                        // depending on whether any element matches it.
                        return CreateNativeJavascriptResponseFromJavascriptResponse(this.EvaluateScriptAsync($"document.querySelector('" + additionalParam + "') ? true : false;").Result);

                    case HtmlGetValueAction.CheckEditable:
                        // Ignores elementId. Returns true only when the focused element is a
                        // textarea, or an input of one of the listed text-like types.
                        return CreateNativeJavascriptResponseFromJavascriptResponse(this.EvaluateScriptAsync(@"(function () {
    var el = document.activeElement;

    if (!el || !el.tagName) return false;

    const tag = el.tagName.toLowerCase();
    if (tag === ""textarea"") return true;

    if (tag === ""input"") {
      const textTypes = [
        ""text"", ""password"", ""email"", ""search"", ""url"", ""tel"", ""number""
      ];
      return textTypes.includes(el.type);
    }

    return false;
})();").Result);

                    case HtmlGetValueAction.Attribute:
                        return CreateNativeJavascriptResponseFromJavascriptResponse(this.EvaluateScriptAsync($"document.getElementById('{elementId}').getAttribute('{additionalParam}');").Result);

                    case HtmlGetValueAction.WindowSizeAction:
                        // Reads the property named by additionalParam from the first element that
                        // carries a windowsize attribute.
                        return CreateNativeJavascriptResponseFromJavascriptResponse(this.EvaluateScriptAsync("document.querySelectorAll('[windowsize]')[0]." + additionalParam + ";").Result);

                    case HtmlGetValueAction.GetInnerHtml:
                        // elementId is evaluated as a complete script, as it stands.
                        return CreateNativeJavascriptResponseFromJavascriptResponse(this.EvaluateScriptAsync(elementId).Result);
                    default:
                        return new NativeJavascriptResponse { Success = false, Message = "Unknown action" };
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
                return new NativeJavascriptResponse { Success = false, Message = ex.Message };
            }
        }

        private static NativeJavascriptResponse CreateNativeJavascriptResponseFromJavascriptResponse(JavascriptResponse jsResponce)
        {
            return new NativeJavascriptResponse
            {
                Success = jsResponce.Success,
                Message = jsResponce.Message,
                Result = jsResponce.Result
            };
        }

        /// <summary>
        /// Ints pass through and doubles truncate toward zero, so 12.9 gives 12 and -3.7 gives -3.
        /// Any other value, including null, gives 0.
        /// </summary>
        private int ParseNember(dynamic obj)
        {
            if (obj is int i)
                return (int)i;
            else if (obj is double d)
                return (int)d;
            else
                return 0;
        }

        /// <summary>
        /// Re-invokes itself on the dispatcher thread when needed. It navigates only when forward
        /// history exists and otherwise does nothing.
        /// </summary>
        public void GoForward()
        {
            if (!Dispatcher.CheckAccess())
            {
                Dispatcher.Invoke(new Action(this.GoForward));
                return;
            }
            if (CanGoForwardNative)
                this.Forward();
        }

        /// <summary>
        /// Same pattern as GoForward, for backward history.
        /// </summary>
        public void GoBack()
        {
            if (!Dispatcher.CheckAccess())
            {
                Dispatcher.Invoke(new Action(this.GoBack));
                return;
            }
            if (CanGoBackNative)
                this.Back();
        }

        public void Refresh(bool ignoreCache)
        {
            if (!Dispatcher.CheckAccess())
            {
                Dispatcher.Invoke(new Action(() => Refresh(ignoreCache)));
                return;
            }
            this.Reload(ignoreCache);
        }

        public void PrintContent()
        {
            this.Print();
        }

        /// <summary>
        /// Position is stored in Margin's left and top. Setting it resets the right and bottom
        /// margins to 0.
        /// </summary>
        public System.Drawing.Point Position
        {
            get { return new System.Drawing.Point((int)Margin.Left, (int)Margin.Top); }
            set { Margin = new Thickness(value.X, value.Y, 0, 0); }
        }

        /// <summary>
        /// The getter reports ActualWidth and ActualHeight, which stay 0 until layout, while the
        /// setter sets the requested Width and Height. A value that is set may therefore not read
        /// back until layout has run.
        /// </summary>
        public System.Drawing.Size Size
        {
            get { return new System.Drawing.Size((int)ActualWidth, (int)ActualHeight); }
            set
            {
                Width = value.Width;
                Height = value.Height;
            }
        }

        /// <summary>
        /// Uses the same mix as Position and Size: margins for the location and actual rendered
        /// size for the dimensions.
        /// </summary>
        public System.Drawing.Rectangle Bounds
        {
            get { return new System.Drawing.Rectangle((int)Margin.Left, (int)Margin.Top, (int)ActualWidth, (int)ActualHeight); }
            set
            {
                Position = value.Location;
                Size = value.Size;
            }
        }

        /// <summary>
        /// Converts a control-relative point to screen coordinates, truncating to ints. The caller
        /// must be on the control's UI thread.
        /// </summary>
        public System.Drawing.Point PointToScreen(int x, int y)
        {
            Point pt = new Point(x, y);
            pt = PointToScreen(pt);
            return new System.Drawing.Point((int)pt.X, (int)pt.Y);
        }

        /// <summary>
        /// Each read blocks on a dispatcher Invoke to sample the keyboard modifiers.
        /// </summary>
        public NativeModifierKeys ModifierKeys => Dispatcher.Invoke(() => Keyboard.Modifiers.ToNative());

        /// <summary>
        /// Holds script actions for the page. It is stopped during loads, so actions accumulate
        /// until the next page is ready.
        /// </summary>
        private readonly ActionBufferedProcessor inputJSBufferedProcessor = new ActionBufferedProcessor();
        private readonly OutputJSBufferedProcessor outputJSBufferedProcessor = new OutputJSBufferedProcessor();

        /// <summary>
        /// Always queues the action. The queue is started only when it is stopped, the page is
        /// ready and the main frame can run script. For example, actions queued during a load wait
        /// until B_FrameLoadEnd's own ExecuteAction calls start the queue.
        /// </summary>
        private void ExecuteAction(Action action)
        {
            if (action == null)
                return;

            inputJSBufferedProcessor.Push(action);

            if (inputJSBufferedProcessor.State == TradingPlatform.BusinessLayer.Utils.BufferedProcessorState.Stopped && isBrowserReady && CanExecuteJavascriptInMainFrame)
                inputJSBufferedProcessor.Start();
        }

        /// <summary>
        /// HTML requested before the browser was initialized, loaded by
        /// B_IsBrowserInitializedChanged.
        /// </summary>
        private string needLoadHTMLOnInitialization;

        /// <summary>
        /// Raises LoadHTMLFinished on the first load end after a request, whichever frame it comes
        /// from. For the main frame it marks the page ready, which lets the queue start, and queues
        /// hooks so that a left-button mousedown or double-click on draggable elements reaches the
        /// bound object. It then raises BrowserLoaded with the URL.
        /// </summary>
        private void B_FrameLoadEnd(object sender, FrameLoadEndEventArgs e)
        {
            try
            {
                if (loadHTMLWasRequested)
                {
                    LoadHTMLFinished?.Invoke();
                    loadHTMLWasRequested = false;
                }

                if (e.Frame.IsMain)
                {
                    isBrowserReady = true;

                    ExecuteAction(() => this.ExecuteScriptAsync("document.querySelectorAll('[draggable]').forEach(function(el) {el.onmousedown = function(ev){ if(ev.which==1) bound.mouseDownOnDraggableElement(); }});"));

                    ExecuteAction(() => this.ExecuteScriptAsync("document.querySelectorAll('[draggable]').forEach(function(el) {el.ondblclick = function(ev){ if(ev.which==1) bound.mouseOnDoubleClick(); }});"));

                    BrowserLoaded?.Invoke(new NativeWebBrowserEventArgs(e.Url));
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Performs the deferred load once IsBrowserInitialized becomes true.
        /// </summary>
        private void B_IsBrowserInitializedChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (IsBrowserInitialized)
            {
                if (!string.IsNullOrEmpty(needLoadHTMLOnInitialization))
                {
                    this.LoadHtml(needLoadHTMLOnInitialization, currentHTMLPath);
                }
            }
        }

        /// <summary>
        /// One shared method, so the delegates added for the onclick pairing compare equal to those
        /// RemoveEventHandler passes.
        /// </summary>
        private void OnEmptyEvent(string elementId, object args)
        {
        }

        /// <summary>
        /// Called from page script through the bound object. Events for unknown elements or names
        /// are ignored. Matching handlers run later, when the output processor takes the holder,
        /// not during this call.
        /// </summary>
        public void OnEvent(string elementId, string eventName, object args)
        {
            lock (cacheLocker)
            {
                if (handlersCache.TryGetValue(elementId, out var events))
                {
                    if (events.TryGetValue(eventName, out var handlers))
                    {
                        outputJSBufferedProcessor.Push(new OutputJSEventHolder
                        {
                            Handlers = handlers,
                            Args = args,
                            ElementId = elementId
                        });
                    }
                }
            }
        }

        public void MouseOnDoubleClick()
        {
            OnMouseOnDoubleClick?.Invoke();
        }

        public void MouseDownOnDraggableElement()
        {
            OnMouseDownOnDraggableElement?.Invoke();
        }

        /// <summary>
        /// Hands out a pooled, preloaded control and detaches it from the hidden grid so it can be
        /// given a new parent. When the pool is empty it creates a new control. The first take
        /// after a refill schedules another refill, and the flag stops further refills being
        /// scheduled in the meantime.
        /// </summary>
        public static NativeHTMLControl CreateNativeHTMLControl()
        {
            NativeHTMLControl browser = null;
            if (cache.Count > 0)
            {
                browser = cache.Dequeue();
                (cacheWindow.Content as Grid).Children.Remove(browser);
            }
            else
                browser = new NativeHTMLControl();

            if (!fillCacheRequested)
            {
                fillCacheRequested = true;
                // The continuation runs on a thread pool thread, so FillCache is posted to the
                // application dispatcher at idle priority. It is skipped when no application
                // exists.
                Task.Delay(3000).ContinueWith(x =>
                {
                    if (System.Windows.Application.Current == null)
                        return;
                    Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.ApplicationIdle, new Action(() =>
                    {
                        FillCache();
                    }));
                });
            }

            return browser;
        }

        /// <summary>
        /// Pooled controls, each already hosted in cacheWindow's grid and loading DEFAULT_HTML.
        /// </summary>
        private static readonly Queue<NativeHTMLControl> cache = new Queue<NativeHTMLControl>();

        static internal Window cacheWindow;

        /// <summary>
        /// Creates the hidden window on first use, then tops the pool up to CACHE_SIZE; for
        /// example, with 1 left it creates 3. Each new control is added to the grid, so it joins
        /// the live visual tree and loads its page.
        /// </summary>
        private static void FillCache()
        {
            if (cacheWindow == null)
                InitCacheBrowsersWindow();

            Console.WriteLine($"Refill browsers cache: {cache.Count}");
            while (cache.Count < CACHE_SIZE)
            {
                var browser = new NativeHTMLControl();
                (cacheWindow.Content as Grid).Children.Add(browser);

                // Because content is supplied, nothing is read from this path; it serves only as
                // the address passed to LoadHtml.
                browser.LoadHTML("C:\\empty.html", DEFAULT_HTML);

                cache.Enqueue(browser);
            }
            fillCacheRequested = false;
        }

        static bool fillCacheRequested = false;

        /// <summary>
        /// A 1x1 borderless window placed far off-screen and hidden from the taskbar. It is shown
        /// so that its contents are live. Closing is cancelled, so the window and the pooled
        /// controls stay for the application's lifetime.
        /// </summary>
        private static void InitCacheBrowsersWindow()
        {
            cacheWindow = new Window { Title = string.Empty };
            cacheWindow.Content = new Grid();
            cacheWindow.Width = 1;
            cacheWindow.Height = 1;
            cacheWindow.Left = -10000;
            cacheWindow.Top = -10000;
            cacheWindow.ResizeMode = ResizeMode.NoResize;
            cacheWindow.WindowStyle = WindowStyle.None;
            cacheWindow.ShowInTaskbar = false;

            cacheWindow.Closing += (sender, e) =>
            {
                e.Cancel = true;
            };

            cacheWindow.Show();
        }

        /// <summary>
        /// Reads the global cookie store shared by all browsers. The true argument includes
        /// HttpOnly cookies, and the visitor passes the results to callback.
        /// </summary>
        public void GetCookies(string url, Action<Dictionary<string, string>> callback)
        {
            MyCookieVisitor visitor = new MyCookieVisitor(callback);

            var m = Cef.GetGlobalCookieManager();
            m.VisitUrlCookies(url, true, visitor);
        }

        public void DeleteCookies(string url, string name)
        {
            var m = Cef.GetGlobalCookieManager();
            m.DeleteCookies(url, name);
        }

        /// <summary>
        /// Only the name and value are set, so every other cookie attribute keeps its default.
        /// </summary>
        public void SetCookie(string url, string name, string value)
        {
            var m = Cef.GetGlobalCookieManager();

            var cookie = new Cookie();

            cookie.Name = name;
            cookie.Value = value;

            m.SetCookie(url, cookie);
        }

        public void Redraw()
        {

        }

        /// <summary>
        /// In the live page, removes custom links under the previous theme's folder and custom
        /// links starting with "css", then adds a custom link after each original theme and plugin
        /// link. For example, with folder "X", theme "Dark" and href
        /// "../../../themes/a/css/main.css", the new link is "X/Dark/css/main.css". The plugin path
        /// uses the folderName stored by the last LoadHTML.
        /// </summary>
        private void ChangeThemeLinks(ITheme previousTheme, ITheme currentTheme)
        {
            var theme = currentTheme.Name;
            // When the new theme is Default and light, the removals still run but no new links are
            // added, so the page's original links apply again.
            var isDefualtTheme = currentTheme.Name == "Default" && currentTheme.Type == ThemeType.LIGHT ? "yes" : "no";
            var parentFolder = previousTheme.GetParentFolder();
            var currentFolder = currentTheme.GetParentFolder();
            this.ExecuteScriptAsync($@"

                function insertAfter(elem, refElem) {{
                    var parent = refElem.parentNode;
                    var next = refElem.nextSibling;
                    if (next)
                        return parent.insertBefore(elem, next);
                    else
                        return parent.appendChild(elem);
                    }}

                 function getFileName(href) {{
                    return href.substring(href.lastIndexOf('/')+1)
                    }}

                //
                // Remove all previous general resources
                //
                var links = document.querySelectorAll(""link[href^='""+'{parentFolder}'+""']"");
                for (i = 0; i < links.length; i++)
                {{
                    var themeLink = links.item(i);
                    if(themeLink.getAttribute('id') == 'custom')
                        themeLink.remove();
                }}

                // Replace general css
                links = document.querySelectorAll(""link[href^='""+'../../../themes'+""']"");
                for (i = 0; i < links.length; i++)
                {{
                    var themeLink = links.item(i);
                    var themeLinkHref = themeLink.getAttribute('href');

                    var path = '{currentFolder}/{theme}/css/'+getFileName(themeLinkHref);

                    if(themeLinkHref.toLowerCase() == path.toLowerCase() || '{isDefualtTheme}'=='yes')
                        continue;

                    var newLink = document.createElement('link');
                    newLink.setAttribute('rel', 'stylesheet');
                    newLink.setAttribute('type', 'text/css');
                    newLink.setAttribute('id', 'custom');
                    newLink.setAttribute('href', path);
                    insertAfter(newLink,themeLink);
                }}

                //
                // Remove plugin css
                //
                links = document.querySelectorAll(""link[href^='""+'css'+""']"");
                for (i = 0; i < links.length; i++)
                {{
                    var themeLink = links.item(i);
                    if(themeLink.getAttribute('id') == 'custom')
                        themeLink.remove();
                }}

                // Replace general css
                links = document.querySelectorAll(""link[href^='""+'css'+""']"");
                for (i = 0; i < links.length; i++)
                {{
                    var themeLink = links.item(i);
                    var themeLinkHref = themeLink.getAttribute('href');

                    var path = '{currentFolder}/{theme}/plug-ins/{folderName}/HTML/css/'+getFileName(themeLinkHref);

                    if (themeLinkHref.toLowerCase() == path.toLowerCase() || '{isDefualtTheme}'=='yes')
                        continue;

                    var newLink = document.createElement('link');
                    newLink.setAttribute('rel', 'stylesheet');
                    newLink.setAttribute('type', 'text/css');
                    newLink.setAttribute('id', 'custom');
                    newLink.setAttribute('href', path);
                    insertAfter(newLink,themeLink);
                }}

            ");
        }

        /// <summary>
        /// Stores folderName for later theme changes, then inserts a custom link to the selected
        /// theme's folder after each global and plugin stylesheet link in the parsed document,
        /// skipping links that already point there. Unlike ChangeThemeLinks, it does not treat the
        /// Default light theme specially. Errors are logged and the load continues.
        /// </summary>
        private void ChangeThemeLinksBeforeLoad(HtmlDocument document, string folderName)
        {
            this.folderName = folderName;
            try
            {
                var theme = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme;
                var currentFolder = theme.GetParentFolder();

                // Replace global css
                var linkNodeCollection = document.DocumentNode.SelectNodes("//link[starts-with(@href, '../../../themes')]");
                if (linkNodeCollection != null && linkNodeCollection.Any())
                {
                    foreach (var item in linkNodeCollection)
                    {
                        var themePath = $"{currentFolder}/{theme.Name}/css/{System.IO.Path.GetFileName(item.GetAttributeValue("href", string.Empty))}";
                        if (item.GetAttributeValue("href", string.Empty).ToLower() == themePath.ToLower())
                            continue;
                        var newLinkNode = document.CreateElement("link");
                        newLinkNode.SetAttributeValue("rel", "stylesheet");
                        newLinkNode.SetAttributeValue("type", "text/css");
                        newLinkNode.SetAttributeValue("id", "custom");
                        newLinkNode.SetAttributeValue("href", themePath);
                        // The new node is inserted through the parent of the first matched link,
                        // so every matched link must share that parent.
                        linkNodeCollection.First().ParentNode.InsertAfter(newLinkNode, item);
                    }
                }

                // Replace plugin css
                linkNodeCollection = document.DocumentNode.SelectNodes("//link[starts-with(@href, 'css')]");
                if (linkNodeCollection != null && linkNodeCollection.Any())
                {
                    foreach (var item in linkNodeCollection)
                    {
                        var themePath = $"{currentFolder}/{theme.Name}/plug-ins/{folderName}/HTML/css/{System.IO.Path.GetFileName(item.GetAttributeValue("href", string.Empty))}";
                        if (item.GetAttributeValue("href", string.Empty).ToLower() == themePath.ToLower())
                            continue;
                        var newLinkNode = document.CreateElement("link");
                        newLinkNode.SetAttributeValue("rel", "stylesheet");
                        newLinkNode.SetAttributeValue("type", "text/css");
                        newLinkNode.SetAttributeValue("id", "custom");
                        newLinkNode.SetAttributeValue("href", themePath);
                        linkNodeCollection.First().ParentNode.InsertAfter(newLinkNode, item);
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Set when a load is started through LoadHTML and cleared by the first FrameLoadEnd that
        /// raises LoadHTMLFinished.
        /// </summary>
        bool loadHTMLWasRequested;
        private string folderName;
    }
}
