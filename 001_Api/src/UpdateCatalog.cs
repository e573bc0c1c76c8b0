/*
 * Holds updates keyed by version, plus catalog-wide summary text and font settings. It works out
 * which updates to offer an installed version and what notes each should show. BuildSummary
 * decides whether HTML highlights are in use, lets each update compose its summaries, and may turn
 * the plain catalog summary into HTML. RefreshUpdates filters out test updates unless allowed,
 * caches the result newest first, and keeps those that apply to the current version and pass the
 * rollout check. ChainBuilder then traces an upgrade chain for each kept update so its notes can
 * be concatenated. Only BuildSummary sets mHasHighlights, so calling RefreshUpdates first produces
 * no HTML notes.
 */
using LannoRex.Api;

using System;
using System.Collections.Generic;
using System.Configuration;
using System.Text;

internal class UpdateCatalog
{
    /// <summary>
    /// Read once and cached for the process. The named debugging setting is checked first; only
    /// when that key is absent is a second key from ResourceStrings tried. A missing key, or a
    /// value that is not a valid boolean, counts as false, so an unparsable first key gives false
    /// even if the second would parse.
    /// </summary>
    internal static bool IsUpdateFlagEnabled
    {
        get
        {
            if (!mUseSimpleSubsetOverrideForDebugging.HasValue)
            {
                bool value;
                if (ConfigurationManager.AppSettings["UseSimpleSubsetOverrideForDebugging"] != null)
                {
                    if (bool.TryParse(ConfigurationManager.AppSettings["UseSimpleSubsetOverrideForDebugging"], out value))
                        mUseSimpleSubsetOverrideForDebugging = value;
                    else
                        mUseSimpleSubsetOverrideForDebugging = false;
                }
                else if (ConfigurationManager.AppSettings[ResourceStrings.GetString("", 63375)] != null)
                {
                    if (bool.TryParse(ConfigurationManager.AppSettings[ResourceStrings.GetString("", 63375)], out value))
                        mUseSimpleSubsetOverrideForDebugging = value;
                    else
                        mUseSimpleSubsetOverrideForDebugging = false;
                }
                else
                    mUseSimpleSubsetOverrideForDebugging = false;
            }
            return mUseSimpleSubsetOverrideForDebugging.Value;
        }
    }
    /// <summary>
    /// Null until the first read of IsUpdateFlagEnabled.
    /// </summary>
    private static bool? mUseSimpleSubsetOverrideForDebugging;

    internal UpdateCatalog(Dictionary<Version, UpdateInformation> allUpdates, string simpleSummary, string summary, string fontFamily, float fontSize, ItemKind catalogKind)
    {
        this.mAllUpdates = allUpdates;
        this.mSimpleSummary = simpleSummary;
        this.mSummary = summary;
        this.mFontFamily = fontFamily;
        this.mFontSize = fontSize;
        this.mCatalogKind = catalogKind;
    }

    public ItemKind CatalogKind
    {
        get { return this.mCatalogKind; }
    }

    public string NoUpdateText
    {
        get { return this.mSimpleSummary; }
    }

    /// <summary>
    /// Null or empty summaries are returned as they are. Otherwise the wrapper is built from
    /// whatever mSummary holds at the first non-empty read and reused after that.
    /// </summary>
    public string DisplaySummary
    {
        get
        {
            if (string.IsNullOrEmpty(this.mSummary))
                return this.mSummary;

            if (this.mCachedSummaryAsHtml == null)
                this.mCachedSummaryAsHtml = "<html><body>" + this.mSummary + "</body></html>";

            return this.mCachedSummaryAsHtml;
        }
    }

    public string Summary
    {
        get { return this.mSummary; }
    }

    public string FontFamily
    {
        get { return this.mFontFamily; }
    }

    public float FontSize
    {
        get { return this.mFontSize; }
    }

    /// <summary>
    /// Null until RefreshUpdates runs. After that it holds every update that passes the test-update
    /// filter, newest first, whatever the current version.
    /// </summary>
    public AvailableUpdateCollection ApplicableUpdates
    {
        get { return this.mHierarchicalUpToDateCheckUpdates; }
    }

    /// <summary>
    /// Subset of ApplicableUpdates that apply to the current version and pass the rollout check,
    /// newest first; null before RefreshUpdates.
    /// </summary>
    public AvailableUpdateCollection VisibleUpdates
    {
        get { return this.mHierarchicalFutureUpdates;  }
    }

    public bool HasHighlights
    {
        get { return this.mHasHighlights; }
    }

    /// <summary>
    /// Highlights are on when the catalog has its own summary or when any update has simple summary
    /// markup.
    /// </summary>
    public void BuildSummary()
    {
        if (!string.IsNullOrEmpty(this.mSummary))
            this.mHasHighlights = true;
        else
        {
            foreach (UpdateInformation update in this.mAllUpdates.Values)
            {
                if (!string.IsNullOrEmpty(update.SimpleSummaryMarkup))
                {
                    this.mHasHighlights = true;
                    break;
                }
            }
        }

        // Runs only after mHasHighlights is settled, passing this catalog to every update.
        foreach (UpdateInformation update in this.mAllUpdates.Values)
            update.ComposeSummaries(this);

        // The plain catalog summary is converted only when highlights are on, no summary was
        // supplied, and there is plain text to convert.
        if (!this.mHasHighlights || !string.IsNullOrEmpty(this.mSummary) || string.IsNullOrEmpty(this.mSimpleSummary))
            return; // No change

        // Capacity is the formatting prefix, plus the plain text with ten percent headroom for
        // encoding, plus the trailing break; 200 characters of text adds 220.
        StringBuilder summaryContentForIUsed = new StringBuilder(HtmlTextFormatter.MeasureTextLength(this) + this.mSimpleSummary.Length * 11 / 10 + UpdateCatalog.cSummaryLineBreak.Length);
        summaryContentForIUsed.Append(HtmlTextFormatter.GetFormattedText(this));
        HtmlTextFormatter.AppendEncodedWithBreaks(this.mSimpleSummary, summaryContentForIUsed);
        summaryContentForIUsed.Append(UpdateCatalog.cSummaryLineBreak);
        // mSummary is now non-empty, so a second call takes the early return and does not wrap the
        // text twice.
        this.mSummary = summaryContentForIUsed.ToString();
    }

    public void RefreshUpdates(Version currentVersion, bool enableTestUpdates, bool controlledRolloutEnabled, int controlledRolloutHours, int rolloutBucket)
    {
        // Test updates are included when the caller asks for them or the config flag is set.
        bool includeAllUpdates = enableTestUpdates || UpdateCatalog.IsUpdateFlagEnabled;
        // The filtered, sorted list is rebuilt only on the first call or when the include-all
        // choice changes; otherwise the cached collection is reused.
        if (this.mHierarchicalUpToDateCheckUpdates == null || this.mHierarchicalUpdatesIncludeAll != includeAllUpdates)
        {
            List<UpdateInformation> hierarchicalUpToDateCheckUpdates = new List<UpdateInformation>();
            foreach (UpdateInformation update in this.mAllUpdates.Values)
            {
                if (!update.IsTestUpdate || includeAllUpdates)
                    hierarchicalUpToDateCheckUpdates.Add(update);
            }
            hierarchicalUpToDateCheckUpdates.Sort(this.CompareUpdateInformationForSortingByVersionDecending);
            this.mHierarchicalUpToDateCheckUpdates = new AvailableUpdateCollection(hierarchicalUpToDateCheckUpdates.ToArray());
            this.mHierarchicalUpdatesIncludeAll = includeAllUpdates;
        }
        List<UpdateInformation> hierarchicalFutureUpdates = new List<UpdateInformation>();
        DateTime utcNow = DateTime.UtcNow;
        foreach (UpdateInformation update in this.mHierarchicalUpToDateCheckUpdates)
        {
            // Clears notes from an earlier refresh on every candidate, including those skipped
            // below, so no stale text remains.
            update.SetHistoricalSummaries(string.Empty, string.Empty);
            if (!update.AppliesToVersion(currentVersion))
                continue;

            // Test updates, and all updates when rollout is disabled, bypass the window. Any other
            // update is kept only if UpdateCatalogLoader.IsWithinWindow accepts its posted time,
            // the rollout hours, the current UTC time and the bucket.
            if (update.IsTestUpdate || !controlledRolloutEnabled ||
                UpdateCatalogLoader.IsWithinWindow(update.PostedDateUtc, controlledRolloutHours, utcNow, rolloutBucket))
                hierarchicalFutureUpdates.Add(update);
        }

        hierarchicalFutureUpdates.Sort(this.CompareUpdateInformationForSortingByVersionDecending);

        // Notes are filled in on the kept updates before those updates are wrapped into the
        // visible collection.
        this.AssignHierarchicalSummaries(currentVersion, hierarchicalFutureUpdates);

        this.mHierarchicalFutureUpdates = new AvailableUpdateCollection(hierarchicalFutureUpdates.ToArray());
    }

    /// <summary>
    /// Negating the comparison sorts newest first, so 2.0 comes before 1.5.
    /// </summary>
    private int CompareUpdateInformationForSortingByVersionDecending(UpdateInformation information1, UpdateInformation information2)
    {
        return -information1.Version.CompareTo(information2.Version);
    }

    /// <summary>
    /// For each visible update, finds a chain of releases from just above the current version up to
    /// that update and joins their notes, plain and HTML, plus the per-key translations. Each
    /// update's Version is used both to find its index and as a key into mAllUpdates.
    /// </summary>
    private void AssignHierarchicalSummaries(Version currentVersion, IList<UpdateInformation> hierarchicalFutureUpdates)
    {
        List<Version> allVersionsInAscendingOrder = new List<Version>(this.mAllUpdates.Keys);
        // The current version is added if absent so that BinarySearch can find its index. The sort
        // is needed because BinarySearch requires ascending order.
        if (!allVersionsInAscendingOrder.Contains(currentVersion))
            allVersionsInAscendingOrder.Add(currentVersion);

        allVersionsInAscendingOrder.Sort();
        // One ChainBuilder serves every update; BuildChain resets its visited set on each call.
        UpdateCatalog.ChainBuilder filterHelper = new UpdateCatalog.ChainBuilder(this.mAllUpdates, allVersionsInAscendingOrder);

        int index = 0;
        while (index < hierarchicalFutureUpdates.Count)
        {
            UpdateInformation sourceUpdate = hierarchicalFutureUpdates[index];
            List<UpdateCatalog.PathEntry> supersededRanges = new List<UpdateCatalog.PathEntry>();
            // If no chain reaches the current version, nothing is added here and the update's own
            // notes stand alone.
            filterHelper.BuildChain(allVersionsInAscendingOrder.BinarySearch(currentVersion), allVersionsInAscendingOrder.BinarySearch(sourceUpdate.Version), supersededRanges);
            supersededRanges.Add(new UpdateCatalog.PathEntry(sourceUpdate.Version));

            StringBuilder simpleSummaryContent = new StringBuilder();
            StringBuilder summaryContent = new StringBuilder();

            Dictionary<string, string> simpleSummaryTranslations = new Dictionary<string, string>();
            Dictionary<string, string> fullSummaryTranslations = new Dictionary<string, string>();

            // The chain is stored oldest first with the update last, so walking it backwards puts
            // the update's notes first and older releases after.
            for (int rangeIndex = supersededRanges.Count - 1; rangeIndex >= 0; --rangeIndex)
            {
                UpdateInformation release = this.mAllUpdates[supersededRanges[rangeIndex].ReleaseVersion];

                this.AppendUntranslated(release, simpleSummaryTranslations, fullSummaryTranslations);

                // Html
                bool addSimpleSummaryAsFallback = false;
                // With highlights on, a release's own markup is preferred, and cRuleAsHTML
                // separates it from the entries before it.
                if (this.mHasHighlights && !string.IsNullOrEmpty(release.SimpleSummaryMarkup))
                {
                    if (summaryContent.Length > 0)
                        summaryContent.Append(UpdateCatalog.cRuleAsHTML);

                    summaryContent.Append(release.SimpleSummaryMarkup);
                    addSimpleSummaryAsFallback = true;
                }

                if (!string.IsNullOrEmpty(release.SimpleSummary))
                {
                    if (simpleSummaryContent.Length > 0)
                    {
                        simpleSummaryContent.AppendLine();
                        simpleSummaryContent.AppendLine();
                    }
                    simpleSummaryContent.Append(release.SimpleSummary);

                    // A release without markup falls back to its plain summary, formatted,
                    // HTML-encoded and closed with a resource string.
                    if (this.mHasHighlights && addSimpleSummaryAsFallback == false)
                    {
                        if (summaryContent.Length > 0)
                            summaryContent.Append(UpdateCatalog.cRuleAsHTML);

                        summaryContent.Append(HtmlTextFormatter.GetFormattedText(this));
                        HtmlTextFormatter.AppendEncodedWithBreaks(release.SimpleSummary, summaryContent);
                        summaryContent.Append(ResourceStrings.GetString("", 60430));
                    }
                }
            }

            hierarchicalFutureUpdates[index].SetHistoricalSummaries(simpleSummaryContent.ToString(), summaryContent.ToString());
            hierarchicalFutureUpdates[index].SetTranslatedHistoricalSummaries(simpleSummaryTranslations, fullSummaryTranslations);
            ++index;
        }
    }

    /// <summary>
    /// Merges one release's entries from TranslatedSimpleSummary into the running texts for each
    /// key. It uses the same rule as the untranslated notes: markup first, otherwise the formatted
    /// plain text.
    /// </summary>
    private void AppendUntranslated(UpdateInformation release, Dictionary<string, string> simpleSummaryTranslations, Dictionary<string, string> fullSummaryTranslations)
    {
        foreach (KeyValuePair<string, string> simpleSummaryTranslation in release.TranslatedSimpleSummary)
        {
            bool addSimpleSummaryAsFallback = false;
            StringBuilder currentSimpleTranslation;
            // A key seen for the first time starts from empty text and is registered in both
            // dictionaries, so the two always share the same keys.
            if (simpleSummaryTranslations.ContainsKey(simpleSummaryTranslation.Key))
                currentSimpleTranslation = new StringBuilder(simpleSummaryTranslations[simpleSummaryTranslation.Key]);
            else
            {
                currentSimpleTranslation = new StringBuilder();
                simpleSummaryTranslations.Add(simpleSummaryTranslation.Key, string.Empty);
            }

            StringBuilder currentFullTranslation;
            if (fullSummaryTranslations.ContainsKey(simpleSummaryTranslation.Key))
                currentFullTranslation = new StringBuilder(fullSummaryTranslations[simpleSummaryTranslation.Key]);
            else
            {
                currentFullTranslation = new StringBuilder();
                fullSummaryTranslations.Add(simpleSummaryTranslation.Key, string.Empty);
            }

            // TranslatedSimpleSummaryHtml is looked up with each key taken from
            // TranslatedSimpleSummary.
            if (this.mHasHighlights && !string.IsNullOrEmpty(release.TranslatedSimpleSummaryHtml[simpleSummaryTranslation.Key]))
            {
                if (currentFullTranslation.Length > 0)
                    currentFullTranslation.Append(UpdateCatalog.cHtmlRuleForMappings);
                currentFullTranslation.Append(release.TranslatedSimpleSummaryHtml[simpleSummaryTranslation.Key]);
                addSimpleSummaryAsFallback = true;
            }
            if (!string.IsNullOrEmpty(simpleSummaryTranslation.Value))
            {
                if (currentSimpleTranslation.Length > 0)
                {
                    currentSimpleTranslation.AppendLine();
                    currentSimpleTranslation.AppendLine();
                }

                currentSimpleTranslation.Append(simpleSummaryTranslation.Value);

                if (this.mHasHighlights && addSimpleSummaryAsFallback == false)
                {
                    if (currentFullTranslation.Length > 0)
                        currentFullTranslation.Append(UpdateCatalog.cHtmlRuleForMappings);

                    currentFullTranslation.Append(HtmlTextFormatter.GetFormattedText(this));
                    HtmlTextFormatter.AppendEncodedWithBreaks(simpleSummaryTranslation.Value, currentFullTranslation);
                    // Here the plain fallback ends with cHtmlParagraphBreakForMappings, whereas
                    // the untranslated notes end with a resource string.
                    currentFullTranslation.Append(UpdateCatalog.cHtmlParagraphBreakForMappings);
                }
            }
            // Stores the grown text; the builders are created again from these strings for the
            // next release.
            simpleSummaryTranslations[simpleSummaryTranslation.Key] = currentSimpleTranslation.ToString();
            fullSummaryTranslations[simpleSummaryTranslation.Key] = currentFullTranslation.ToString();
        }
    }

    /// <summary>
    /// Depth-first search from an update down to the current version through each update's
    /// applies-from versions. It records the intermediate releases in mOutSupersededRanges.
    /// </summary>
    private class ChainBuilder
    {
        public ChainBuilder(Dictionary<Version, UpdateInformation> allUpdates, List<Version> allVersionsInAscendingOrder)
        {
            this.mAllUpdates = allUpdates;
            this.mAllVersionsInAscendingOrder = allVersionsInAscendingOrder;
            this.mRangesKnownToBeAlwaysSuperceded = new Dictionary<Version, object>();
            foreach (Version version in this.mAllVersionsInAscendingOrder)
                this.mRangesKnownToBeAlwaysSuperceded.Add(version, null);
        }

        public void BuildChain(int updatedCurrentIndex, int updatedCheckedIndex, List<UpdateCatalog.PathEntry> supersededRanges)
        {
            // The visited set is reset on each call. The target update is marked first so that no
            // path loops back to it.
            this.mProcessedEntriesThisTime = new Dictionary<Version, object>();

            this.mCurrentVersion = this.mAllVersionsInAscendingOrder[updatedCurrentIndex];
            this.mOutSupersededRanges = supersededRanges;
            this.mProcessedEntriesThisTime.Add(this.mAllVersionsInAscendingOrder[updatedCheckedIndex], null);

            ChainBuilder.UpgradeContext helper = new ChainBuilder.UpgradeContext(this.mAllUpdates[this.mAllVersionsInAscendingOrder[updatedCheckedIndex]], this.mAllVersionsInAscendingOrder, this.mRangesKnownToBeAlwaysSuperceded);
            this.FilterRecursive(helper);
        }

        /// <summary>
        /// Tries path versions from highest to lowest. Reaching the current version succeeds, and a
        /// version below it fails this branch because every remaining version is lower still. A
        /// higher, unvisited version is searched recursively and, on success, is recorded after its
        /// own descendants. For example, with current 1.0, update 3.0 applying from 2.0 and 2.0
        /// from 1.0, the search visits 2.0, finds 1.0, adds 2.0 and returns true.
        /// </summary>
        private bool FilterRecursive(UpgradeContext info)
        {
            for (int index = info.PathVersions.Count - 1; index >= 0; --index)
            {
                Version version = info.PathVersions[index];
                if (version == this.mCurrentVersion)
                    return true;
                if (version > this.mCurrentVersion)
                {
                    if (!this.mProcessedEntriesThisTime.ContainsKey(version))
                    {
                        this.mProcessedEntriesThisTime.Add(version, null);
                        if (this.FilterRecursive(new ChainBuilder.UpgradeContext(this.mAllUpdates[version], this.mAllVersionsInAscendingOrder, this.mRangesKnownToBeAlwaysSuperceded)))
                        {
                            this.mOutSupersededRanges.Add(new UpdateCatalog.PathEntry(version));
                            return true;
                        }
                    }
                }
                else
                    return false;
            }
            return false;
        }

        private Dictionary<Version, UpdateInformation> mAllUpdates;
        private List<Version> mAllVersionsInAscendingOrder;
        /// <summary>
        /// Holds every known version, the current one included. UpgradeContext uses it only to
        /// accept explicit applies-from versions that exist in the catalog.
        /// </summary>
        private Dictionary<Version, object> mRangesKnownToBeAlwaysSuperceded;
        private Version mCurrentVersion;
        private Dictionary<Version, object> mProcessedEntriesThisTime;
        private List<UpdateCatalog.PathEntry> mOutSupersededRanges;

        /// <summary>
        /// Expands an update's applies-from entries into a sorted list of concrete known versions
        /// it can be installed over.
        /// </summary>
        internal class UpgradeContext
        {
            public List<Version> PathVersions;

            public UpgradeContext(UpdateInformation update, List<Version> allVersionsInAscendingOrder, Dictionary<Version, object> ascendingOrdered)
            {
                ReleaseInfo[] supersededRanges = update.GetAppliesFromVersions();
                this.PathVersions = new List<Version>(supersededRanges.Length);
                foreach (ReleaseInfo supersededRange in supersededRanges)
                {
                    if ((supersededRange.Version.Major == 0) && (supersededRange.Version.Minor == 0) && (supersededRange.Version.Build == 0) && (supersededRange.Version.Revision == 0))
                    {
                        for (int index = allVersionsInAscendingOrder.Count - 1; index >= 0; --index)
                        {
                            Version versionAvailable = allVersionsInAscendingOrder[index];
                            if (versionAvailable < update.Version)
                                this.PathVersions.Add(versionAvailable);
                        }
                    }
                    else if (supersededRange.Mandatory)
                    {
                        for (int index = allVersionsInAscendingOrder.Count - 1; index >= 0; --index)
                        {
                            Version versionAvailable = allVersionsInAscendingOrder[index];
                            if (versionAvailable < supersededRange.Version)
                                break;
                            if (versionAvailable < update.Version)
                                this.PathVersions.Add(versionAvailable);
                        }
                    }
                    else if ((supersededRange.Version != update.Version) && ascendingOrdered.ContainsKey(supersededRange.Version))
                        this.PathVersions.Add(supersededRange.Version);
                }
                // Sorted ascending; overlapping entries can leave duplicates, which the visited
                // set in FilterRecursive skips.
                this.PathVersions.Sort();
            }
        }
    }

    /// <summary>
    /// One release version in a chain built by ChainBuilder.
    /// </summary>
    private class PathEntry
    {
        public Version ReleaseVersion;

        public PathEntry(Version key)
        {
            this.ReleaseVersion = key;
        }
    }

    private readonly float mFontSize;

    private Dictionary<Version, UpdateInformation> mAllUpdates;

    private readonly ItemKind mCatalogKind;
    private readonly string mSimpleSummary;
    private string mCachedSummaryAsHtml;
    private string mSummary;
    private bool mHasHighlights;
    private readonly string mFontFamily;
    private bool mHierarchicalUpdatesIncludeAll;

    private AvailableUpdateCollection mHierarchicalUpToDateCheckUpdates;
    private AvailableUpdateCollection mHierarchicalFutureUpdates;

    private static readonly string cSummaryLineBreak = Environment.NewLine + Environment.NewLine;
    /// <summary>
    /// The two HTML rule strings are identical; one separates the untranslated notes and the other
    /// the translated ones.
    /// </summary>
    private static readonly string cRuleAsHTML = @"<tr><th>&nbsp;</th><td><hr /></td></tr>";
    private static readonly string cHtmlRuleForMappings = @"<tr><th>&nbsp;</th><td><hr /></td></tr>";
    private static readonly string cHtmlParagraphBreakForMappings = @"</table><p>";
}
