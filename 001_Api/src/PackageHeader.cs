/*
 * Parses the header at the start of an archive stream: a fixed signature, a format version and a
 * compatibility version, then a length-prefixed block holding the entry count. ReadFrom leaves the
 * stream at the first entry. PackageEntry.ReadHeader then uses CompatibilityVersion to choose each
 * entry's header layout.
 */
using System;
using System.IO;

using LannoRex.Api.Properties;

internal sealed class PackageHeader {
    private const float _MaximumArchiverVersion = 1.11f;
    private const float _MinimumArchiverVersion = 1f;
    private int _entryCount;
    private float _compatibilityVersion;
    private float _formatVersion;

    internal PackageHeader() {
    }

    internal int EntryCount {
        get {
            return _entryCount;
        }
    }

    internal float CompatibilityVersion {
        get {
            return _compatibilityVersion;
        }
    }

    internal float FormatVersion {
        get {
            return _formatVersion;
        }
    }

    private int HeaderSize {
        get {
            return 4;
        }
    }

    /// <summary>
    /// A short read or any signature byte mismatch throws, as does a format version above 1.11.
    /// </summary>
    internal void ReadFrom(Stream stream) {
        BinaryReader reader = new BinaryReader(stream);
        byte[] sysTest = reader.ReadBytes(_ArchiveSystemSignature.Length);
        if (sysTest.Length != _ArchiveSystemSignature.Length) {
            throw new InvalidOperationException(Resources.ArchiveSignatureInvalid);
        }
        for (int i = 0; i < sysTest.Length; i++) {
            if (sysTest[i] != _ArchiveSystemSignature[i]) {
                throw new InvalidOperationException(Resources.ArchiveSignatureInvalid);
            }
        }
        _formatVersion = reader.ReadSingle();
        _compatibilityVersion = reader.ReadSingle();
        if (FormatVersion > PackageHeader._MaximumArchiverVersion) {
            throw new InvalidOperationException(Resources.ArchiveVersionNotSupported);
        }
        int itemTotalLength = reader.ReadInt32();
        // The declared block length covers the entry count plus any extra bytes; for example, 12
        // means 4 bytes of count and 8 bytes skipped.
        if (itemTotalLength < this.HeaderSize) {
            throw new InvalidOperationException(Resources.ArchiveHeaderInvalid);
        }
        _entryCount = reader.ReadInt32();
        itemTotalLength -= this.HeaderSize;

        // seek past unused meta space
        if (itemTotalLength > 0) {
            reader.BaseStream.Seek(itemTotalLength, SeekOrigin.Current);
        }
    }
    private static readonly byte[] _ArchiveSystemSignature = System.Text.Encoding.ASCII.GetBytes("AlivenessUpdaterArchive");
}
