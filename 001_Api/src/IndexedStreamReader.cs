/*
 * Reads a package from a seekable stream. The header is parsed once, on first need, and the
 * position where it ends is remembered. Each later pass over the entries seeks back to that
 * position and reads the entries one after another from the same stream. Extraction walks those
 * entries in order, and closing the reader closes the stream it was given.
 */
using System;
using System.Collections.Generic;
using System.IO;

internal class IndexedStreamReader : IDisposable
{
    private PackageHeader cabInfo;
    private Stream cabStream;
    private long headerOffset;

    internal IndexedStreamReader(Stream cabinet)
    {
        if (cabinet == null)
            throw new ArgumentNullException("cabinet");

        if (!cabinet.CanRead || !cabinet.CanSeek)
            throw new ArgumentException(LannoRex.Api.Properties.Resources.CabCannotReadOrSeekStreamErrorMsg, "cabinet");

        cabStream = cabinet;
    }

    public IEnumerable<PackageEntry> Entries
    {
        get
        {
            // This check runs when enumeration starts, not when the property is read. Later passes
            // rewind to the remembered position, so each pass starts again at the first entry.
            if (cabInfo == null)
                ReadIndex();
            else
                cabStream.Seek(headerOffset, SeekOrigin.Begin);

            for (int fileIndex = 0; fileIndex < cabInfo.EntryCount; fileIndex++)
            {
                var curFileInfo = new PackageEntry(cabStream);
                curFileInfo.ReadHeader(cabInfo);
                yield return curFileInfo;
            }
        }
    }

    public void ApplyToEntries(string destDir)
    {
        if (destDir == null)
            throw new ArgumentNullException("destDir");

        foreach (var cabFile in Entries)
            cabFile.ExtractTo(destDir);
    }

    public void EnsureIndex()
    {
        if (cabInfo == null)
            ReadIndex();
    }

    private void ReadIndex()
    {
        cabInfo = new PackageHeader();
        cabInfo.ReadFrom(cabStream);
        headerOffset = cabStream.Position;
    }

    #region IDisposable Members

    public void Close()
    {
        Dispose(true);
    }

    void IDisposable.Dispose()
    {
        Dispose(true);
    }

    private void Dispose(bool disposing)
    {
        if (disposing)
            cabStream.Close();
    }

    #endregion IDisposable Members
}
