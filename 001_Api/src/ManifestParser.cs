/*
 * Turns one listing line into a DataRecord, trying the Unix pattern first and the DOS pattern
 * second. A null or empty line, or one matching neither pattern, gives false with a null record.
 */
using System;
using System.Globalization;
using System.Text.RegularExpressions;

// Reads one line of an FTP directory listing (LIST), in Unix ("-rw-r--r-- 1 owner group 1234 Jan 01 12:00 name")
// or DOS ("01-31-20  12:00PM  1234 name", "<DIR>" for folders) form.
internal static class ManifestParser
{
    /// <summary>
    /// After the type letter and nine permission characters, \S* allows a trailing marker. Owner,
    /// group and three date tokens are skipped, and name takes the rest of the line, spaces
    /// included.
    /// </summary>
    private static readonly Regex UnixLine = new Regex(
        @"^(?<kind>[-dlbcps])[-rwxsStT]{9}\S*\s+(?<links>\d+)\s+\S+\s+\S+\s+(?<size>\d+)\s+\S+\s+\S+\s+\S+\s+(?<name>.+)$");

    private static readonly Regex DosLine = new Regex(
        @"^\d{2}-\d{2}-\d{2,4}\s+\d{1,2}:\d{2}\s*(AM|PM)?\s+(?<size><DIR>|\d+)\s+(?<name>.+)$", RegexOptions.IgnoreCase);

    public static bool TryParse(string line, out DataRecord record)
    {
        record = null;
        if (string.IsNullOrEmpty(line))
            return false;

        Match m = UnixLine.Match(line);
        if (m.Success)
        {
            // Only the "-" type letter counts as File; d, l and every other type become Info. A
            // link or size number too large for int or long makes Parse throw rather than return
            // false.
            record = new DataRecord
            {
                name = m.Groups["name"].Value,
                linkCount = int.Parse(m.Groups["links"].Value, CultureInfo.InvariantCulture),
                size = long.Parse(m.Groups["size"].Value, CultureInfo.InvariantCulture),
                kind = m.Groups["kind"].Value == "-" ? ErrorSeverity.File : ErrorSeverity.Info,
            };
            return true;
        }

        m = DosLine.Match(line);
        if (m.Success)
        {
            // <DIR> matches in any letter case. Folders get size 0 and a link count of 1, since
            // DOS lines carry neither.
            bool folder = string.Equals(m.Groups["size"].Value, "<DIR>", StringComparison.OrdinalIgnoreCase);
            record = new DataRecord
            {
                name = m.Groups["name"].Value,
                linkCount = 1,
                size = folder ? 0 : long.Parse(m.Groups["size"].Value, CultureInfo.InvariantCulture),
                kind = folder ? ErrorSeverity.Info : ErrorSeverity.File,
            };
            return true;
        }
        return false;
    }
}
