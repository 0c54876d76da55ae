/*
 * Simulates a multi-step operation on a progress bar in the bound HTML. StartEmultaion walks the
 * items in order on a thread-pool task, and for each item DoOperation advances CurrentProgress in
 * small delayed steps; the setter writes the bar width and the percent text. Each finished item
 * gets the "done" class. The run stops after an item when Abort was called, or raises OnError when
 * the item's ID equals ErrorId; otherwise it sets IsCompleted and raises OnCompleted, and all
 * events are raised on the worker thread. StartEmultaion does not clear progress, so a new run
 * continues from the previous percentage unless Reset is called first.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace BackupManagerPlugin
{
    internal sealed class ProcessEmulator
    {
        private const string ID_STATUS = "status";

        private const string ID_STATUS_TEXT = "status:text";

        private const string PERCENT_SIGN = "%";

        private const string CLASS_DONE = "done";

        private const string CLASS_ERROR = "error";

        private const string CLASS_LEFT = "left";

        private const string CLASS_RIGHT = "right";

        private readonly List<ProcessItem> items;

        private readonly string parentTemplate;

        private readonly IHtmlBindable htmlBindable;

        private readonly Random rng;

        /// <summary>
        /// Volatile because Abort and Reset set these flags from the caller's thread while the
        /// worker task reads or writes them.
        /// </summary>
        private volatile bool isAbortRequested;

        private volatile bool isCompleted;

        private int currentProgress;

        /// <summary>
        /// Last value passed to UpdatePercentTextDirection; it starts false, so the first step
        /// below 50 adds the left class.
        /// </summary>
        private bool lastDirection;

        public event EventHandler OnCompleted;

        public event EventHandler OnError;

        public bool IsCompleted => this.isCompleted;

        /// <summary>
        /// ID of the item after which the run stops with OnError; that item still gets "done" and
        /// then also "error".
        /// </summary>
        public string ErrorId { get; set; }

        private int CurrentProgress
        {
            get => this.currentProgress;
            set
            {
                this.currentProgress = value;
                // Each assignment sends two updates; for example, 37 sets the style "width: 37%"
                // on "<template>:status" and the inner HTML "37%" on "<template>:status:text".
                this.htmlBindable.UpdateHtml($"{this.parentTemplate}:{ID_STATUS}", HtmlAction.Style, $"width: {this.currentProgress}{PERCENT_SIGN}");
                this.htmlBindable.UpdateHtml($"{this.parentTemplate}:{ID_STATUS_TEXT}", HtmlAction.SetInnerHTML, $"{this.currentProgress}{PERCENT_SIGN}");
            }
        }

        public ProcessEmulator(string parentTemplate, IHtmlBindable htmlBindable, List<ProcessItem> Items)
        {
            this.rng = new Random();
            this.items = Items;
            this.parentTemplate = parentTemplate;
            this.htmlBindable = htmlBindable;
            OnCompleted += (a, b) => { };
            OnError += (a, b) => { };
        }

        /// <summary>
        /// Only sets a flag: the worker checks it after each item finishes, so the current item
        /// runs to its end first.
        /// </summary>
        public void Abort()
        {
            this.isAbortRequested = true;
        }

        public void Reset()
        {
            this.CurrentProgress = 0;
            this.isAbortRequested = false;
            this.ErrorId = string.Empty;
            this.isCompleted = false;
            foreach (var item in this.items)
            {
                this.htmlBindable.UpdateHtml($"{this.parentTemplate}:{item.ID}", HtmlAction.RemoveClass, CLASS_DONE);
            }
        }

        /// <summary>
        /// The method is async void, so the caller cannot await the run and learns the outcome only
        /// through the events and IsCompleted.
        /// </summary>
        public async void StartEmultaion()
        {
            await Task.Run(() =>
            {
                // The first pass removes "done" and shows each item's plain translated text,
                // clearing marks left by an earlier run.
                foreach (var item in this.items)
                {
                    this.htmlBindable.UpdateHtml($"{parentTemplate}:{item.ID}", HtmlAction.RemoveClass, CLASS_DONE);
                    this.htmlBindable.UpdateHtml($"{parentTemplate}:{item.ID}", HtmlAction.SetInnerHTML, loc._(item.Text));
                }
                foreach (var item in items)
                {
                    // The running item shows its text followed by "..." until DoOperation returns.
                    this.htmlBindable.UpdateHtml($"{this.parentTemplate}:{item.ID}", HtmlAction.SetInnerHTML, loc._(item.Text) + "...");
                    this.DoOperation();
                    this.htmlBindable.UpdateHtml($"{parentTemplate}:{item.ID}", HtmlAction.AddClass, CLASS_DONE);
                    this.htmlBindable.UpdateHtml($"{parentTemplate}:{item.ID}", HtmlAction.SetInnerHTML, loc._(item.Text));
                    // Abort is checked before the error test, so an aborted run raises neither
                    // OnError nor OnCompleted.
                    if (this.isAbortRequested)
                    {
                        return;
                    }
                    if (item.ID == this.ErrorId)
                    {
                        this.htmlBindable.UpdateHtml($"{parentTemplate}:{item.ID}", HtmlAction.AddClass, CLASS_ERROR);
                        OnError.Invoke(this, new EventArgs());
                        return;
                    }
                }
                if (!this.isAbortRequested)
                {
                    this.isCompleted = true;
                    OnCompleted.Invoke(this, new EventArgs());
                }
            });
        }

        /// <summary>
        /// Runs 100 / items.Count steps of 20 to 39 ms each; with five items that is 20 steps per
        /// item, so the bar ends at 100%, and more than 100 items gives 0 steps.
        /// </summary>
        private void DoOperation()
        {
            for (int num = 0; num < 100 / items.Count; num++)
            {
                Task.Delay(rng.Next(20, 40)).Wait();
                this.CurrentProgress++;
                // True while progress is below 50, e.g. true at 49 and false from 50 on.
                this.UpdatePercentTextDirection(currentProgress < 50);
            }
        }

        private void UpdatePercentTextDirection(bool isRightDirection)
        {
            // Writes the classes only when the side changes: once at the first step and once on
            // crossing 50, not on every step.
            if (this.lastDirection == isRightDirection)
            {
                return;
            }
            if (isRightDirection)
            {
                this.htmlBindable.UpdateHtml($"{this.parentTemplate}:{ID_STATUS_TEXT}", HtmlAction.AddClass, CLASS_LEFT);
                this.htmlBindable.UpdateHtml($"{this.parentTemplate}:{ID_STATUS_TEXT}", HtmlAction.RemoveClass, CLASS_RIGHT);
            }
            else
            {
                this.htmlBindable.UpdateHtml($"{this.parentTemplate}:{ID_STATUS_TEXT}", HtmlAction.AddClass, CLASS_RIGHT);
                this.htmlBindable.UpdateHtml($"{this.parentTemplate}:{ID_STATUS_TEXT}", HtmlAction.RemoveClass, CLASS_LEFT);
            }
            this.lastDirection = isRightDirection;
        }
    }
}
