/*
 * Builds a read-only record of one update run by parsing its log file once, when the object is
 * constructed. Each line is split by the nested LogLine class into a timestamp, a nesting depth
 * and text, in either a fixed-width format or an older legacy format. For fixed-width lines the
 * constructor keeps a stack of the enclosing section headings, and ProcessEntry uses it to decide
 * which field a line fills. Legacy lines go to ProcessLegacyLine, which only looks at depth-zero
 * lines. All properties are plain getters over fields set during that pass.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace LannoRex.Api
{
    public class LoggedUpdate
    {
        private Guid applicationId;
        private Version startingVersion;
        private Version updateVersion;
        private DateTime startTime;
        private DateTime endTime;
        /// <summary>
        /// Null until a top-level result line is seen; a later result line overwrites an earlier
        /// one.
        /// </summary>
        private UpdateResult? result;
        private string logPath;
        private UpdateElevationType? elevationType;
        /// <summary>
        /// Stays null unless at least one summary line was found; multiple lines are joined with
        /// line breaks.
        /// </summary>
        private string summaryText;
        private string customData;
        /// <summary>
        /// Opens the file with read, write and delete sharing, so a log that another process still
        /// holds open can be read. lastModified supplies the end time when no line has a timestamp,
        /// and the calendar date for legacy lines, which carry only a time of day. Lines without a
        /// timestamp and depth are skipped entirely.
        /// </summary>
        internal LoggedUpdate(string logPath, DateTime lastModified)
        {
            this.logPath = logPath;
            using FileStream stream = File.Open(this.logPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete);
            using StreamReader streamReader = new StreamReader(stream);
            StringBuilder summaryBuilder = null;
            StringBuilder customDataBuilder = null;
            DateTime? firstTimestamp = null;
            DateTime lastTimestamp = lastModified;
            // Stack of heading texts enclosing the current line: index 0 is the depth-0 heading,
            // index 1 the depth-1 heading, and so on.
            List<string> sections = new List<string>();
            string previousText = null;
            string text;
            while ((text = streamReader.ReadLine()) != null)
            {
                LogLine line = new LogLine(text, lastModified);
                if (line.HasTimestamp)
                {
                    if (!firstTimestamp.HasValue)
                    {
                        firstTimestamp = line.Timestamp;
                    }
                    lastTimestamp = line.Timestamp.Value;
                    int? depth = line.Depth;
                    if (!line.IsLegacyFormat)
                    {
                        // Going deeper pushes the previous line as the new heading, e.g. "A" at
                        // depth 0 then "x" at depth 1 gives sections ["A"]. A jump of more than
                        // one level pushes an empty string for each skipped level.
                        for (int index = sections.Count; index < depth.Value; index++)
                        {
                            sections.Add(previousText ?? string.Empty);
                            previousText = null;
                        }
                        int count = sections.Count;
                        // Coming back up truncates the stack to the new depth, e.g. sections
                        // ["A","B"] and a depth-0 line leaves [] before the line is processed.
                        if (depth.GetValueOrDefault() < count && depth.HasValue)
                        {
                            int noOfItemsToRemove = count - depth.Value;
                            sections.RemoveRange(sections.Count - noOfItemsToRemove, noOfItemsToRemove);
                        }
                        ProcessEntry(sections, line.Text, ref summaryBuilder, ref customDataBuilder);
                        // Remembered so the next, deeper line can push it as its heading.
                        previousText = line.Text;
                    }
                    else
                    {
                        ProcessLegacyLine(line.Text, depth.Value);
                    }
                }
            }
            this.endTime = lastTimestamp;
            // With no timestamped lines at all, both start and end equal lastModified.
            this.startTime = firstTimestamp ?? lastTimestamp;
            if (summaryBuilder != null)
            {
                this.summaryText = summaryBuilder.ToString();
            }
            if (customDataBuilder != null)
            {
                this.customData = customDataBuilder.ToString();
            }
        }
        public Guid ApplicationId => this.applicationId;
        public Version StartingVersion => this.startingVersion;
        public Version UpdateVersion => this.updateVersion;
        public DateTime StartTime => this.startTime;
        public DateTime EndTime => this.endTime;
        public UpdateResult? Result => this.result;
        public string LogPath => this.logPath;
        public UpdateElevationType? ElevationType => this.elevationType;
        public string SummaryText => this.summaryText;
        public string CustomData => this.customData;
        /// <summary>
        /// Only two positions in the heading tree matter. Lines nested exactly two levels deep set
        /// a field chosen by their two headings, and top-level lines set the result. Lines at any
        /// other depth are ignored.
        /// </summary>
        private void ProcessEntry(List<string> list, string str, ref StringBuilder summaryBuilder, ref StringBuilder customDataBuilder)
        {
            if (list.Count == 2)
            {
                if (list[0].StartsWith(ResourceStrings.GetString("", 62166), StringComparison.Ordinal))
                {
                    // The first heading must match on both prefix and suffix; the suffix then
                    // selects the group, and the second heading selects the field within it.
                    if (list[0].EndsWith(ResourceStrings.GetString("", 58157), StringComparison.Ordinal))
                    {
                        if (list[1] == ResourceStrings.GetString("", 62117))
                        {
                            this.elevationType = ParseElevationType(str);
                        }
                        else if (list[1] == ResourceStrings.GetString("", 63295))
                        {
                            this.startingVersion = ParseVersion(str);
                        }
                    }
                    else if (list[0].EndsWith(ResourceStrings.GetString("", 61274), StringComparison.Ordinal))
                    {
                        if (list[1] == ResourceStrings.GetString("", 59476))
                        {
                            this.applicationId = ParseGuid(str);
                        }
                        else if (list[1] == ResourceStrings.GetString("", 58712))
                        {
                            this.updateVersion = ParseVersion(str);
                        }
                    }
                    else if (list[0].EndsWith(ResourceStrings.GetString("", 60236), StringComparison.Ordinal))
                    {
                        if (list[1] == ResourceStrings.GetString("", 57718))
                        {
                            // Built lazily so SummaryText stays null, not empty, when no such line
                            // exists.
                            if (summaryBuilder == null)
                            {
                                summaryBuilder = new StringBuilder();
                            }
                            if (summaryBuilder.Length > 0)
                            {
                                summaryBuilder.AppendLine();
                            }
                            summaryBuilder.Append(str);
                        }
                        else if (list[1] == ResourceStrings.GetString("", 61227))
                        {
                            if (customDataBuilder == null)
                            {
                                customDataBuilder = new StringBuilder();
                            }
                            if (customDataBuilder.Length > 0)
                            {
                                customDataBuilder.AppendLine();
                            }
                            customDataBuilder.Append(str);
                        }
                    }
                }
                return;
            }
            if (list.Count != 0)
            {
                return;
            }
            // The top-level result strings are compared for exact equality, so any other top-level
            // text leaves the result unchanged.
            if (str == ResourceStrings.GetString("", 61380))
            {
                this.result = UpdateResult.Success;
                return;
            }
            if (str == ResourceStrings.GetString("", 63049))
            {
                this.result = UpdateResult.Failure;
                return;
            }
            if (str == ResourceStrings.GetString("", 62302))
            {
                this.result = UpdateResult.Cancellation;
            }
        }
        /// <summary>
        /// Each legacy field is read only from depth-0 lines. The application id and update version
        /// are taken from the fourteen characters after the start of the line. They are only filled
        /// while still unset, so the first successful value wins. A failed GUID parse leaves
        /// Guid.Empty, so a later matching line can still fill it.
        /// </summary>
        private void ProcessLegacyLine(string str, int depth)
        {
            bool isApplicationIdLine = this.applicationId == Guid.Empty && depth == 0
                && str.StartsWith(ResourceStrings.GetString("", 60921), StringComparison.Ordinal);
            if (isApplicationIdLine)
            {
                this.applicationId = ParseGuid(str.Substring(14));
                return;
            }
            if (this.updateVersion == null && depth == 0 && str.StartsWith(ResourceStrings.GetString("", 58562), StringComparison.Ordinal))
            {
                this.updateVersion = ParseVersion(str.Substring(14));
                return;
            }
            if (depth == 0 && str == ResourceStrings.GetString("", 58177))
            {
                this.result = UpdateResult.Success;
                return;
            }
            if (depth == 0 && str == ResourceStrings.GetString("", 59107))
            {
                this.result = UpdateResult.Failure;
                return;
            }
            if (depth == 0 && str == ResourceStrings.GetString("", 63422))
            {
                this.result = UpdateResult.Cancellation;
            }
        }
        /// <summary>
        /// Returns Guid.Empty instead of throwing for null or malformed input.
        /// </summary>
        private static Guid ParseGuid(string str)
        {
            Guid guid;
            try
            {
                guid = new Guid(str);
            }
            catch (ArgumentNullException)
            {
                guid = Guid.Empty;
            }
            catch (FormatException)
            {
                guid = Guid.Empty;
            }
            catch (OverflowException)
            {
                guid = Guid.Empty;
            }
            return guid;
        }
        /// <summary>
        /// Returns null for null, malformed or out-of-range input, so the version properties can be
        /// null.
        /// </summary>
        private static Version ParseVersion(string str)
        {
            Version version;
            try
            {
                version = new Version(str);
            }
            catch (ArgumentException)
            {
                version = null;
            }
            catch (FormatException)
            {
                version = null;
            }
            catch (OverflowException)
            {
                version = null;
            }
            return version;
        }
        /// <summary>
        /// Unrecognised text falls back to None, the same as an explicit none value.
        /// </summary>
        private static UpdateElevationType ParseElevationType(string str)
        {
            if (str == ResourceStrings.GetString("", 61055))
            {
                return UpdateElevationType.None;
            }
            if (str == ResourceStrings.GetString("", 60049))
            {
                return UpdateElevationType.LannoRexUpdateService;
            }
            if (str == ResourceStrings.GetString("", 60915))
            {
                return UpdateElevationType.Uac;
            }
            return UpdateElevationType.None;
        }
        /// <summary>
        /// Parses a single log line. If neither format matches, only Text is set and HasTimestamp
        /// is false.
        /// </summary>
        private class LogLine
        {
            private DateTime? timestamp;
            private int? depth;
            private string text;
            private bool isLegacyFormat;
            public LogLine(string line, DateTime lastModified)
            {
                // Fixed-width format: a 24-character timestamp, then spaces, then a marker. Text
                // starts two characters after the marker's start.
                if (line.Length >= 28)
                {
                    string timestampText = line.Substring(0, 24);
                    if (DateTime.TryParseExact(timestampText, ResourceStrings.GetString("", 62493), CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out DateTime parsedTimestamp))
                    {
                        int textMarkerIndex = line.IndexOf(ResourceStrings.GetString("", 61900));
                        // The marker must sit at index 26 or later, and everything from index 24
                        // up to it must be spaces. Otherwise the line falls through to the legacy
                        // parser.
                        if (textMarkerIndex >= 26)
                        {
                            bool onlySpaces = true;
                            for (int index = 24; index < textMarkerIndex; index++)
                            {
                                if (line[index] != ' ')
                                {
                                    onlySpaces = false;
                                    break;
                                }
                            }
                            if (onlySpaces)
                            {
                                // Two spaces per level after the minimum: a marker at 26 gives
                                // (2/2)-1 = depth 0, at 28 gives depth 1, at 30 gives depth 2. An
                                // odd gap rounds down, e.g. 27 also gives depth 0.
                                this.depth = (textMarkerIndex - 24) / 2 - 1;
                                this.timestamp = parsedTimestamp;
                                this.text = line.Substring(textMarkerIndex + 2);
                                return;
                            }
                        }
                    }
                }
                if (this.TryParseLegacy(line, lastModified))
                {
                    return;
                }
                this.text = line;
            }
            public bool IsLegacyFormat => this.isLegacyFormat;
            public bool HasTimestamp => this.timestamp.HasValue && this.depth.HasValue;
            public DateTime? Timestamp => this.timestamp;
            public int? Depth => this.depth;
            public string Text => this.text;
            /// <summary>
            /// Grows a prefix one space-separated word at a time while the current culture still
            /// parses it as a date/time. It keeps the last successful parse and stops at the first
            /// failure. Returns false if not even the first word parses.
            /// </summary>
            private bool TryParseLegacy(string str, DateTime lastModified)
            {
                int timestampEnd = -1;
                DateTime? parsedTime = null;
                int prefixEnd;
                while ((prefixEnd = IndexOfOrEnd(str, ' ', timestampEnd + 1)) != -1)
                {
                    string prefix = str.Substring(0, prefixEnd);
                    if (DateTime.TryParse(prefix, CultureInfo.CurrentCulture, DateTimeStyles.AssumeLocal, out var parsed))
                    {
                        parsedTime = parsed;
                    }
                    else
                    {
                        break;
                    }
                    timestampEnd = prefixEnd;
                }
                if (!parsedTime.HasValue)
                {
                    return false;
                }
                // The remainder begins at the space that ended the timestamp. That single
                // separator plus two spaces per level gives an odd count, e.g. 1 space is depth 0
                // and 5 spaces are depth 2. An even count, including zero when the whole line was
                // a timestamp, rejects the line.
                string remainder = str.Substring(timestampEnd);
                int spaces = 0;
                for (; spaces < remainder.Length; spaces++)
                {
                    if (remainder[spaces] != ' ')
                    {
                        break;
                    }
                }
                if (spaces % 2 != 1)
                {
                    return false;
                }
                this.depth = (spaces - 1) / 2;
                // Only the time of day is kept from the parsed value; the date always comes from
                // the file's last-modified time.
                this.timestamp = new DateTime(lastModified.Date.Ticks + parsedTime.Value.TimeOfDay.Ticks);
                this.text = remainder.Substring(spaces);
                this.isLegacyFormat = true;
                return true;
            }
            /// <summary>
            /// Returning the string length when no further space exists lets the loop try the whole
            /// line as a final prefix. Returning -1 once startIndex passes the end stops the loop.
            /// </summary>
            private static int IndexOfOrEnd(string str, char ch, int startIndex)
            {
                if (startIndex >= str.Length)
                {
                    return -1;
                }
                int index = str.IndexOf(ch, startIndex);
                if (index == -1)
                {
                    return str.Length;
                }
                return index;
            }
        }
    }
}
