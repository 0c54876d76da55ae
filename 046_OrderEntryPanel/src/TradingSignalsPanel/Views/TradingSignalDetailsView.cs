/*
 * Builds a details screen over an HTML host from eleven label controllers and two button
 * controllers, each addressed by an element id in that host. The constructor creates, initializes
 * and populates every controller before any binding happens. BindContext then ties controller
 * properties such as text, color, label and command to view model keys, converting raw values into
 * display text along the way. Dispose releases every controller before the base view.
 */
using System;
using System.Runtime.InteropServices.ComTypes;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Custom.Controls;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TradingSignalsPanel.Views
{
    class TradingSignalDetailsView : BindableView
    {
        private readonly LabelViewController sourceLabel;
        private readonly LabelViewController statusLabel;
        private readonly LabelViewController confidenceLabel;
        private readonly LabelViewController entryLabel;
        private readonly LabelViewController targetLabel;
        private readonly LabelViewController stopLabel;
        private readonly LabelViewController publishedLabel;
        private readonly LabelViewController expiresAtLabel;
        private readonly LabelViewController durationLabel;
        private readonly LabelViewController detailsLabel;
        private readonly LabelViewController updatedAtLabel;
        private readonly ButtonViewController closeButton;
        private readonly ButtonViewController openOrderEntryButton;

        public TradingSignalDetailsView(IHtmlBindable browser)
        {
            // The second argument is the element id in the host, and each controller gets
            // Initialize and then Populate right after it is created.
            sourceLabel = new LabelViewController(browser, "source");
            sourceLabel.Initialize();
            sourceLabel.Populate();

            statusLabel = new LabelViewController(browser, "status");
            statusLabel.Initialize();
            statusLabel.Populate();

            confidenceLabel = new LabelViewController(browser, "confidence");
            confidenceLabel.Initialize();
            confidenceLabel.Populate();

            entryLabel = new LabelViewController(browser, "entry");
            entryLabel.Initialize();
            entryLabel.Populate();

            targetLabel = new LabelViewController(browser, "target");
            targetLabel.Initialize();
            targetLabel.Populate();

            stopLabel = new LabelViewController(browser, "stop");
            stopLabel.Initialize();
            stopLabel.Populate();

            publishedLabel = new LabelViewController(browser, "published");
            publishedLabel.Initialize();
            publishedLabel.Populate();

            expiresAtLabel = new LabelViewController(browser, "expiresAt");
            expiresAtLabel.Initialize();
            expiresAtLabel.Populate();

            durationLabel = new LabelViewController(browser, "duration");
            durationLabel.Initialize();
            durationLabel.Populate();

            detailsLabel = new LabelViewController(browser, "details");
            detailsLabel.Initialize();
            detailsLabel.Populate();

            updatedAtLabel = new LabelViewController(browser, "updatedAt");
            updatedAtLabel.Initialize();
            updatedAtLabel.Populate();

            // The button ids are "close" and "openOe", which differ from the command keys they are
            // bound to later.
            closeButton = new ButtonViewController(browser, "close");
            closeButton.Initialize();
            closeButton.Populate();

            openOrderEntryButton = new ButtonViewController(browser, "openOe");
            openOrderEntryButton.Initialize();
            openOrderEntryButton.Populate();
        }

        protected override void BindContext()
        {
            base.BindContext();

            Bind(sourceLabel, "text", "source").ApplyValue();
            // Status text is upper-cased with the invariant culture, so "active" shows as
            // "ACTIVE", and a null status stays null instead of throwing.
            Bind(statusLabel, "text", "status").WithConvertor<string>(s => s?.ToUpperInvariant()).ApplyValue();
            // The same label's color follows the side, not the status: Buy gives "greenColor" and
            // every other side gives "redColor".
            Bind(statusLabel, "color", "side").WithConvertor<Side>(s => s == Side.Buy ? "greenColor" : "redColor").ApplyValue();
            // P0 multiplies by 100 and rounds to a whole percent, so 0.853 shows as 85%, with the
            // spacing and symbol following the current culture.
            Bind(confidenceLabel, "text", "confidence").WithConvertor<double>(v => $"{v:P0}").ApplyValue();
            // Prices use plain ToString with the current culture and no fixed decimals, so 1.5
            // shows as 1.5, not 1.50.
            Bind(entryLabel, "text", "entry").WithConvertor<double>(v => v.ToString()).ApplyValue();
            Bind(targetLabel, "text", "target").WithConvertor<double>(v => v.ToString()).ApplyValue();
            Bind(stopLabel, "text", "stop").WithConvertor<double>(v => v.ToString()).ApplyValue();
            // Times are treated as UTC, moved to the user's selected time zone, then shown with
            // the short date and time pattern "g".
            Bind(publishedLabel, "text", "published").WithConvertor<DateTime>(v => $"{Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(v):g}").ApplyValue();
            Bind(expiresAtLabel, "text", "expiresAt").WithConvertor<DateTime>(v => $"{Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(v):g}").ApplyValue();
            Bind(durationLabel, "text", "duration").ApplyValue();
            Bind(detailsLabel, "text", "details").ApplyValue();
            // The updated-at label gets a localized caption and an HTML line break before the
            // converted time, while its text, bound on the next line, carries the update comment.
            Bind(updatedAtLabel, "label", "updatedAt").WithConvertor<DateTime>(v => $"{loc._("Updated at")} </br> {Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(v):g}").ApplyValue();
            Bind(updatedAtLabel, "text", "updatedComment").ApplyValue();
            // Both buttons take their commands from view model keys, so the close button runs
            // whatever action the view model was constructed with.
            Bind(closeButton, "command", "cancelCommand").ApplyValue();
            Bind(openOrderEntryButton, "command", "openOrderEntryCommand").ApplyValue();
        }

        public override void Dispose()
        {
            sourceLabel.Dispose();
            statusLabel.Dispose();
            confidenceLabel.Dispose();
            entryLabel.Dispose();
            targetLabel.Dispose();
            stopLabel.Dispose();
            publishedLabel.Dispose();
            expiresAtLabel.Dispose();
            durationLabel.Dispose();
            detailsLabel.Dispose();
            updatedAtLabel.Dispose();
            closeButton.Dispose();
            openOrderEntryButton.Dispose();

            base.Dispose();
        }
    }
}
