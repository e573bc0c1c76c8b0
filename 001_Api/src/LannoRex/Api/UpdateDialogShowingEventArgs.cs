using System;

namespace LannoRex.Api {
    /// <summary>
    ///   Provides information about the <see cref="LannoRexUpdater.UpdateDialogShowing" /> event.
    /// </summary>
    public class UpdateDialogShowingEventArgs : EventArgs {
        private AvailableUpdateCollection _availableUpdates;
        private UpdateInformation _update;
        private string _stockText;
        private string _stockHtml;
        private string _summaryText;
        private string _summaryHtml;

        internal UpdateDialogShowingEventArgs(UpdateCatalog catalog, UpdateInformation update) {
            if (catalog != null) {
                _availableUpdates = catalog.VisibleUpdates;
                _stockText = catalog.NoUpdateText ?? string.Empty;
                _stockHtml = catalog.DisplaySummary ?? string.Empty;
            } else {
                _availableUpdates = new AvailableUpdateCollection(new UpdateInformation[0]);
                _stockText = string.Empty;
                _stockHtml = string.Empty;
            }

            _update = update;
            _summaryText = _update != null ? _update.HistoricalSummary : _stockText;
            _summaryHtml = _update != null ? _update.HistoricalSummaryHtml : _stockHtml;
        }

        /// <summary>
        ///   Gets a collection of the updates that are available for download.
        /// </summary>
        public AvailableUpdateCollection AvailableUpdates { get { return _availableUpdates; } }

        /// <summary>
        ///   Gets an <see cref="UpdateInformation" /> object describing the update that will be proposed.
        /// </summary>
        public UpdateInformation CurrentUpdate { get { return _update; } }

        /// <summary>
        ///   Gets the summary text that will be displayed if there currently is no update available.
        /// </summary>
        public string NoUpdateDisplayText { get { return _stockText; } }

        /// <summary>
        ///   Gets the HTML-formatted summary text that will be displayed if there currently is no update available.
        /// </summary>
        public string NoUpdateDisplayHtml { get { return _stockHtml; } }

        /// <summary>
        ///   Gets or sets a plaintext summary message that will be displayed in the "what's new" box.
        /// </summary>
        public string DialogSummaryText {
            get { return _summaryText; }
            set { _summaryText = value ?? string.Empty; }
        }

        /// <summary>
        ///   Gets or sets an HTML-formatted summary message that will be displayed in the "what's new" box.
        /// </summary>
        public string DialogSummaryHtml {
            get { return _summaryHtml; }
            set { _summaryHtml = value ?? string.Empty; }
        }
    }
}
