using System;
using System.Collections.Generic;
using System.Text;

using LannoRex.Api.Properties;

namespace LannoRex.Api {
    /// <summary>
    ///   Provides information about an available update.
    /// </summary>
    public class UpdateInformation {
        private Version _version;
        private DateTime _timestamp;
        private string _summary;
        private string _historicalSummary;
        private string _historicalSummaryHtml;
        private string _summaryHtml;
        private string _customData;
        private string _packageLocation;
        private string _installerLocation;
        private string _downloadedFilePath;
        private ItemKind _downloadSource;
        private bool? _allowChainingOverride;
        private long _fileSize;
        private string _signature;
        private Guid _applicationId;
        private ReleaseInfo[] _appliesFromVersions;
        private bool _isTestUpdate;
        private bool _allowChaining;
        private UpdateElevationType? _elevationType;
        private string _customOptions;
        private Dictionary<string, string> _translatedSummary;
        private Dictionary<string, string> _translatedSummaryHtml;
        private Dictionary<string, string> _translatedHistoricalSummaryHtml;
        private Dictionary<string, string> _translatedHistoricalSummary;

        internal UpdateInformation(Version version, DateTime timestamp, string summary, string historicalSummary, Dictionary<string, string> translatedSummary, string summaryHtml, string historicalSummaryHtml, Dictionary<string, string> translatedSummaryHtml, string customData, string packageLocation, string signature, long fileSize, string installerLocation, Guid applicationId, ReleaseInfo[] appliesFromVersions, bool isTestUpdate, bool allowChaining, UpdateElevationType? elevationType) {
            _version = version;
            _timestamp = timestamp;
            _summary = summary;
            _translatedSummary = translatedSummary ?? new Dictionary<string, string>();
            _summaryHtml = summaryHtml;
            _translatedSummaryHtml = translatedSummaryHtml ?? new Dictionary<string, string>();
            _historicalSummaryHtml = historicalSummaryHtml;
            _historicalSummary = historicalSummary;
            _customData = customData;
            _packageLocation = packageLocation;
            _signature = signature;
            _fileSize = fileSize;
            _installerLocation = installerLocation;
            _applicationId = applicationId;
            _appliesFromVersions = appliesFromVersions;
            _isTestUpdate = isTestUpdate;
            _allowChaining = allowChaining;
            _elevationType = elevationType;
        }

        /// <summary>
        ///   Gets the version number of the newest build.
        /// </summary>
        public Version Version { get { return _version; } }

        /// <summary>
        ///   Gets the date and time that the newest build was posted in the current time zone.
        /// </summary>
        /// <remarks>
        ///   <para>
        ///     <see cref="PostedDateUtc" /> and <see cref="PostedDate" /> provide the same date and time information,
        ///     but <see cref="PostedDateUtc" /> is preferrable when the local time zone cannot be controlled.
        ///   </para>
        /// </remarks>
        public DateTime PostedDate { get { return _timestamp.ToLocalTime(); } }

        /// <summary>
        ///   Gets the date and time, in Coordinated Universal Time (UTC), that the package was
        ///   posted to the internet.
        /// </summary>
        /// <remarks>
        ///   <para>
        ///     <see cref="PostedDateUtc" /> and <see cref="PostedDate" /> provide the same date and time information,
        ///     but <see cref="PostedDateUtc" /> is preferrable when the local time zone cannot be controlled.
        ///   </para>
        /// </remarks>
        public DateTime PostedDateUtc { get { return _timestamp; } }

        /// <summary>
        ///   Gets a simple summary of the release notes for this build.
        /// </summary>
        public string SimpleSummary { get { return _summary; } }

        /// <summary>
        ///   Gets a collection of simple summaries.
        /// </summary>
        public Dictionary<string, string> TranslatedSimpleSummary { get { return _translatedSummary; } }

        /// <summary>
        ///   <para>Gets a simple summary of the release notes for this build as HTML.</para>
        /// </summary>
        public string SimpleSummaryHtml {
            get {
                if (!String.IsNullOrEmpty(_summaryHtml)) {
                    return _summaryHtml;
                } else {
                    if (_htmlSummary == null) {
                        _htmlSummary = textToHtml(_summary);
                    }
                    return _htmlSummary;
                }
            }
        }
        internal string SimpleSummaryMarkup { get { return _summaryHtml; } }

        /// <summary>
        ///   Gets a collection of simple summaries as HTML.
        /// </summary>
        public Dictionary<string, string> TranslatedSimpleSummaryHtml { get { return _translatedSummaryHtml; } }

        /// <summary>
        ///   Gets a historical summary (for historical purposes in the "what's new" dialog).
        /// </summary>
        public string HistoricalSummary { get { return _historicalSummary; } }

        /// <summary>
        ///   Gets a historical summary of all release notes (for the "what's new" dialog) as HTML.
        /// </summary>
        public string HistoricalSummaryHtml {
            get {
                if (!String.IsNullOrEmpty(_historicalSummaryHtml)) {
                    return _historicalSummaryHtml;
                }

                if (_htmlHistoricalSummary == null) {
                    _htmlHistoricalSummary = textToHtml(_historicalSummary);
                }
                return _htmlHistoricalSummary;
            }
        }
        internal string HistoricalSummaryMarkup { get { return _historicalSummaryHtml; } }

        /// <summary>
        ///   Gets a collection of historical summaries as HTML.
        /// </summary>
        public Dictionary<string, string> TranslatedHistoricalSummaryHtml {
            get {
                if (_translatedHistoricalSummaryHtml == null) {
                    _translatedHistoricalSummaryHtml = new Dictionary<string, string>();
                }
                return _translatedHistoricalSummaryHtml;
            }
        }

        /// <summary>
        ///   Gets a collection of historical summaries.
        /// </summary>
        public Dictionary<string, string> TranslatedHistoricalSummary {
            get {
                if (_translatedHistoricalSummary == null) {
                    _translatedHistoricalSummary = new Dictionary<string, string>();
                }
                return _translatedHistoricalSummary;
            }
        }

        /// <summary>
        ///   Gets a custom string associated with the update.
        /// </summary>
        public string CustomData {
            get { return _customData; }
        }

        /// <summary>
        ///   Gets a <see cref="Boolean" /> indicating that this update package has been downloaded.
        /// </summary>
        public bool IsDownloaded {
            get {
                return this._downloadedFilePath != null;
            }
        }

        /// <summary>
        ///   Gets the file size of the package.
        /// </summary>
        public long FileSize {
            get {
                return this._fileSize;
            }
        }

        /// <summary>
        ///   Gets a <see cref="Boolean" /> indicating that this update represents an extension to the previous update
        ///   and can be immediately superseded by a new update.
        /// </summary>
        public bool AllowChaining {
            get {
                return this._allowChaining;
            }
        }

        /// <summary>
        ///   Gets the value, if any, that controls user-specific elevation requirements for this file.
        /// </summary>
        public UpdateElevationType? OverrideElevationType {
            get {
                return this._elevationType;
            }
        }
        internal string Signature {
            get {
                return this._signature;
            }
        }
        internal string InstallerLocation {
            get {
                return this._installerLocation;
            }
        }
        internal string PackageLocation {
            get {
                return this._packageLocation;
            }
        }
        internal string DownloadedFilePath {
            get {
                return this._downloadedFilePath;
            }
            set {
                this._downloadedFilePath = value;
            }
        }
        internal ItemKind DownloadSource {
            get {
                return this._downloadSource;
            }
            set {
                this._downloadSource = value;
            }
        }
        internal Guid ApplicationId {
            get {
                return this._applicationId;
            }
        }
        internal bool? AllowChainingOverride {
            get {
                return this._allowChainingOverride;
            }
            set {
                this._allowChainingOverride = value;
            }
        }
        internal bool IsTestUpdate {
            get {
                return this._isTestUpdate;
            }
        }
        internal string CustomOptions {
            get {
                return this._customOptions;
            }
            set {
                this._customOptions = value;
            }
        }
        internal ReleaseInfo[] GetAppliesFromVersions() {
            return this._appliesFromVersions;
        }

        /// <summary>
        ///   Indicates whether the update applies to a specific version.
        /// </summary>
        /// <param name="version">The version number to test.</param>
        /// <returns><see langword="true" /> if the update applies to <paramref name="version" />; otherwise, <see langword="false" />.</returns>
        public bool AppliesToVersion(Version version) {
            if (this.Version > version) {
                foreach (ReleaseInfo file in this.GetAppliesFromVersions()) {
                    if (((file.Version.Major == 0) && (file.Version.Minor == 0)) &&
                        ((file.Version.Build == 0) && (file.Version.Revision == 0))) {
                        // any version
                        return true;
                    } else if (file.Version == version) {
                        return true;
                    } else if (file.Mandatory && (file.Version < version)) {
                        return true;
                    }
                }
            }
            return false;
        }

        private string _htmlSummary;
        private string _htmlHistoricalSummary;

        // a plain-text summary as an HTML page: encoded, its line breaks kept
        private static string textToHtml(string text) {
            var builder = new StringBuilder();
            HtmlTextFormatter.AppendEncodedWithBreaks(text, builder);
            return HtmlTextFormatter.GetHtml(builder.ToString());
        }

        internal void ComposeSummaries(UpdateCatalog catalog) {
            if (catalog.HasHighlights && String.IsNullOrEmpty(_summaryHtml) && !String.IsNullOrEmpty(_summary)) {
                var builder = new StringBuilder(HtmlTextFormatter.MeasureTextLength(catalog) + (_summary.Length * 11 / 10) + Resources.HtmlReleaseNotesFooterText.Length);
                builder.Append(HtmlTextFormatter.GetFormattedText(catalog));
                HtmlTextFormatter.AppendEncodedWithBreaks(_summary, builder);
                builder.Append(Resources.HtmlReleaseNotesFooterText);
                _summaryHtml = builder.ToString();
            }

            if (catalog.HasHighlights && String.IsNullOrEmpty(_historicalSummaryHtml) && !String.IsNullOrEmpty(_historicalSummary)) {
                var builder = new StringBuilder(HtmlTextFormatter.MeasureTextLength(catalog) + (_historicalSummary.Length * 11 / 10) + Resources.HtmlReleaseNotesFooterText.Length);
                builder.Append(HtmlTextFormatter.GetFormattedText(catalog));
                HtmlTextFormatter.AppendEncodedWithBreaks(_historicalSummary, builder);
                builder.Append(Resources.HtmlReleaseNotesFooterText);
                _historicalSummaryHtml = builder.ToString();
            }
        }

        internal void SetHistoricalSummaries(string historicalSummary, string historicalSummaryHtml) {
            this._historicalSummary = historicalSummary;
            this._historicalSummaryHtml = historicalSummaryHtml;
        }

        internal void SetTranslatedHistoricalSummaries(Dictionary<string, string> translatedHistoricalSummary, Dictionary<string, string> translatedHistoricalSummaryHtml) {
            this._translatedHistoricalSummaryHtml = translatedHistoricalSummaryHtml;
            this._translatedHistoricalSummary = translatedHistoricalSummary;
        }
    }
}
