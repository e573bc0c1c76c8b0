/*
 * Reads a packaged archive whose entries are stored one after another in a single stream, each
 * entry preceded by its own header. PackageEntry.ReadHeader parses one entry's header using the
 * archive's PackageHeader. It records where the entry's bytes start and then skips past them, so
 * repeated calls walk the entries in order. OpenStream wraps that byte range in a SubStream,
 * checks its MD5 once, and adds gzip decompression for compressed entries. ExtractTo and
 * WriteToFile copy the result to disk with the stored timestamp and the read-only and hidden
 * flags.
 */
using System;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;

using LannoRex.Api.Properties;

/// <summary>
/// Read-only, seekable window of _length bytes starting at _offset in a source stream that several
/// windows can share; all positions are relative to the window.
/// </summary>
internal class SubStream : Stream {
    private Stream _source;
    private long _length;
    private long _position;
    private long _offset;
    private PackageEntry _info;

    internal SubStream(Stream source, long offset, long length)
        : this(source, offset, length, null) {
    }

    /// <summary>
    /// When info is given, the window becomes unusable once that entry no longer has a stream.
    /// </summary>
    internal SubStream(Stream source, long offset, long length, PackageEntry info) {
        _source = source;
        _offset = offset;
        _length = length;
        _info = info;
    }

    /// <summary>
    /// Without an entry every window is readable; with one, readability follows the entry's
    /// HasStream.
    /// </summary>
    private bool IsReadable {
        get {
            if (_info != null) {
                return _info.HasStream;
            }
            return true;
        }
    }

    public override bool CanRead {
        get { return (_source.CanRead && this.IsReadable); }
    }

    public override bool CanSeek {
        get { return this.IsReadable; }
    }

    public override bool CanWrite {
        get { return false; }
    }

    public override void Flush() {
    }

    public override long Length {
        get {
            this.FailIfDisposed();
            return _length;
        }
    }

    /// <summary>
    /// The setter accepts any value; Read returns 0 for positions at or past the end.
    /// </summary>
    public override long Position {
        get { return _position; }
        set { _position = value; }
    }

    private void FailIfDisposed() {
        if (!this.IsReadable) {
            throw new ObjectDisposedException(null, Resources.ArchiveItemDisposed);
        }
    }

    /// <summary>
    /// Clamps count to the bytes left in the window, moves the source to the absolute offset,
    /// reads, and then puts the source position back in every case, so reads through one window do
    /// not disturb other users of the shared source.
    /// </summary>
    public override int Read(byte[] buffer, int offset, int count) {
        this.FailIfDisposed();
        if (buffer == null) throw new ArgumentNullException("buffer");
        if (offset < 0) throw new ArgumentOutOfRangeException("offset", Resources.ParametersMustBePositive);
        if (count < 0) throw new ArgumentOutOfRangeException("count", Resources.ParametersMustBePositive);
        if ((offset + count) > buffer.Length) throw new ArgumentException(Resources.ArrayTooSmallForParameters);

        if (count == 0) {
            return 0;
        }

        if (_position >= _length) {
            return 0;
        } else {
            // Example: _length 10, _position 8 and count 5 give count 2, so a read never runs past
            // the window.
            count = (int)Math.Min(count, _length - _position);
        }

        long oldPosition = _source.Position;
        try {
            if (oldPosition != (_offset + _position)) {
                _source.Position = _offset + _position;
            }
            int result = _source.Read(buffer, offset, count);
            _position += result;
            return result;
        } finally {
            // The position is restored even when Read throws, which keeps intact the sequential
            // position that PackageEntry.ReadHeader relies on.
            _source.Position = oldPosition;
        }
    }

    /// <summary>
    /// Only updates the window-relative position; the source itself is moved on the next Read.
    /// </summary>
    public override long Seek(long offset, SeekOrigin origin) {
        this.FailIfDisposed();

        if (_offset == -1) {
            throw new NotSupportedException();
        }

        // Accepts only Begin, Current and End, whose values are 0, 1 and 2.
        if (((int)origin < 0) || ((int)origin > 2)) {
            throw new System.ComponentModel.InvalidEnumArgumentException("origin", (int)origin, typeof(SeekOrigin));
        }

        long reference;
        if (origin == SeekOrigin.Begin) {
            reference = 0;
        } else if (origin == SeekOrigin.Current) {
            reference = _position;
        } else {
            reference = _length;
        }

        // Example: with _length 10, Seek(-4, SeekOrigin.End) gives 6, while Seek(-11,
        // SeekOrigin.End) throws; positions past the end are allowed.
        if ((reference + offset) < 0) throw new System.ArgumentException(Resources.AttemptToSetNegativePosition);
        _position = reference + offset;
        return _position;
    }

    public override void SetLength(long value) {
        throw new NotSupportedException();
    }

    public override void Write(byte[] buffer, int offset, int count) {
        throw new NotSupportedException();
    }
}

/// <summary>
/// One archive entry: its header fields, the offset of its data in the shared archive stream, and
/// whether its stored hash has been checked.
/// </summary>
internal sealed class PackageEntry {
    private const int HashLength = 16;
    private HashAlgorithm _hasher;
    private long _itemLength;
    private long _itemOffset;
    private DateTime _itemTimestamp;
    private bool _isCompressed;
    private ModeFlags _itemAttributes;
    private string _itemRelativeName;
    private byte[] _itemRelativeNameArray;
    private byte[] _itemMD5Hash;
    private Stream _itemStream;
    /// <summary>
    /// Absolute start of the entry's data in _itemStream, set by ReadHeader and used by OpenStream.
    /// </summary>
    private long _readOffset;
    /// <summary>
    /// Set after the first successful hash check, so later OpenStream calls skip rereading the
    /// data.
    /// </summary>
    private bool _hashChecked;
    private static System.Text.Encoding _Utf8 = System.Text.Encoding.UTF8;

    internal PackageEntry(Stream stream) {
        this._hasher = new System.Security.Cryptography.MD5CryptoServiceProvider();
        _itemStream = stream;
    }

    public string RelativePath {
        get {
            return _itemRelativeName;
        }
    }

    public DateTime LastWriteTimeUtc {
        get {
            return _itemTimestamp;
        }
    }

    public bool IsCompressed {
        get {
            return _isCompressed;
        }
    }

    public ModeFlags Attributes {
        get {
            return _itemAttributes;
        }
    }

    /// <summary>
    /// Built lazily from the name; ReadHeader fills it directly with the bytes it read.
    /// </summary>
    private byte[] Utf8NameBytes {
        get {
            if (_itemRelativeNameArray == null) {
                _itemRelativeNameArray = _Utf8.GetBytes(_itemRelativeName);
            }
            return _itemRelativeNameArray;
        }
    }

    /// <summary>
    /// Header byte counts for the three layouts ReadHeader distinguishes: with the compression flag
    /// and attributes, with only the flag, and with neither.
    /// </summary>
    private int DataLength {
        get {
            return 28 + this.Utf8NameBytes.Length + HashLength + 1 + 4;
        }
    }

    private int LastVersionDataLength {
        get {
            return 28 + this.Utf8NameBytes.Length + HashLength + 1;
        }
    }

    private int VeryOldVersionDataLength {
        get {
            return 28 + this.Utf8NameBytes.Length + HashLength;
        }
    }

    private static int SystemElementSize {
        get {
            return 44;
        }
    }

    /// <summary>
    /// False when the entry was built without a stream; SubStreams tied to this entry then refuse
    /// reads.
    /// </summary>
    internal bool HasStream {
        get {
            return _itemStream != null;
        }
    }

    /// <summary>
    /// Requires ReadHeader to have run first, so that the data offset and length are known.
    /// </summary>
    public Stream OpenStream() {
        if (!this.HasStream) {
            throw new InvalidOperationException(Resources.ArchiveItemUnavailable);
        }
        SubStream result = new SubStream(_itemStream, _readOffset, _itemLength);
        // The hash covers the stored bytes, so it is checked on the raw window before any
        // decompression wrapper is added.
        if (!_hashChecked) {
            this.CheckFileHash(result);
        }
        if (!this.IsCompressed) {
            return result;
        }else {
            return CreateDecompressionStream(result);
        }
    }

    /// <summary>
    /// ComputeHash reads the window to its end, so the window is rewound afterwards to let the
    /// caller read from the start; any length or byte mismatch throws with the entry's path.
    /// </summary>
    private void CheckFileHash(SubStream sourceStream) {
        byte[] hash = this._hasher.ComputeHash(sourceStream);
        sourceStream.Seek(0, SeekOrigin.Begin);
        if (hash.Length != _itemMD5Hash.Length) {
            throw new InvalidOperationException(String.Format(CultureInfo.CurrentCulture, Resources.ArchivedFileAccessedWasCorrupt, this.RelativePath));
        }
        for (int i = 0; i < hash.Length; i++) {
            if (hash[i] != _itemMD5Hash[i]) {
                throw new InvalidOperationException(String.Format(CultureInfo.CurrentCulture, Resources.ArchivedFileAccessedWasCorrupt, this.RelativePath));
            }
        }
        _hashChecked = true;
    }

    public void ExtractTo(string directory) {
        // A null or empty directory means the current directory.
        string baseDirectory = String.IsNullOrEmpty(directory) ? Directory.GetCurrentDirectory() : Path.GetFullPath(directory);
        string destination = Path.GetFullPath(Path.Combine(baseDirectory, _itemRelativeName));
        // Rejects names that resolve outside the base; for example, base C:\out with name ..\x
        // gives C:\x, which does not start with C:\out\ and therefore throws.
        if (!IsInsideDirectory(baseDirectory, destination)) {
            throw new InvalidOperationException(Resources.ArchiveReadFailed);
        }
        string destPath = Path.GetDirectoryName(destination);
        if (!Directory.Exists(destPath)) {
            Directory.CreateDirectory(destPath);
        }
        this.WriteToFile(destination);
    }

    /// <summary>
    /// Appends exactly one separator to the base so that a sibling such as C:\output does not match
    /// C:\out, and requires something after the root so the base itself is rejected; the comparison
    /// ignores case.
    /// </summary>
    private static bool IsInsideDirectory(string baseDirectory, string fullPath) {
        string root = baseDirectory.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
        return fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) && fullPath.Length > root.Length;
    }

    /// <summary>
    /// Streams the entry into the file in 4096-byte chunks, then applies the stored timestamp and
    /// adds ReadOnly or Hidden when the entry's attributes carry them.
    /// </summary>
    public void WriteToFile(string destinationFileName) {
        using (Stream sourceStream = this.OpenStream()) {
            bool replaceFile = File.Exists(destinationFileName);
            string largeDestinationFileName;
            // An existing file is not written in place; the data goes to a temp file first and is
            // copied over the existing file at the end.
            if (replaceFile) {
                largeDestinationFileName = Path.GetTempFileName();
            }else {
                largeDestinationFileName = destinationFileName;
            }

            using (FileStream destination = File.Create(largeDestinationFileName, 4096)) {
                byte[] buffer = new byte[4096];
                int read = 0;
                while ((read = sourceStream.Read(buffer, 0, buffer.Length)) > 0) {
                    destination.Write(buffer, 0, read);
                }
            }
            File.SetLastWriteTimeUtc(largeDestinationFileName, this.LastWriteTimeUtc);
            FileAttributes originalAttributes = File.GetAttributes(largeDestinationFileName);
            FileAttributes newAttributes = originalAttributes;
            if ((this.Attributes & ModeFlags.ReadOnly) == ModeFlags.ReadOnly) {
                newAttributes |= FileAttributes.ReadOnly;
            }
            if ((this.Attributes & ModeFlags.Hidden) == ModeFlags.Hidden) {
                newAttributes |= FileAttributes.Hidden;
            }
            if (newAttributes != originalAttributes) {
                File.SetAttributes(largeDestinationFileName, newAttributes);
            }
            if (replaceFile) {
                originalAttributes = File.GetAttributes(destinationFileName);
                newAttributes = originalAttributes;
                // ReadOnly or Hidden on the existing file would make the overwriting copy fail, so
                // both are cleared first.
                newAttributes &= ~(FileAttributes.ReadOnly | FileAttributes.Hidden);
                if (newAttributes != originalAttributes) {
                    File.SetAttributes(destinationFileName, newAttributes);
                }
                File.Copy(largeDestinationFileName, destinationFileName, true);
                // The temp file may have just been made read-only, which would stop Delete.
                File.SetAttributes(largeDestinationFileName, FileAttributes.Normal);
                File.Delete(largeDestinationFileName);
            }
        }
    }

    /// <summary>
    /// Call with the archive stream at the start of an entry header; it leaves the stream just past
    /// the entry's data, ready for the next header.
    /// </summary>
    internal void ReadHeader(PackageHeader header) {
        if (this._itemStream == null) {
            throw new InvalidOperationException(Resources.ArchiveStreamMissing);
        }
        BinaryReader reader = new BinaryReader(this._itemStream);
        // totalLength is the size of the whole header, including this field, and must be at least
        // SystemElementSize.
        int totalLength = reader.ReadInt32();
        if (totalLength < PackageEntry.SystemElementSize)
            throw new InvalidOperationException(Resources.ArchiveReadFailed);
        _itemLength = reader.ReadInt64();
        if (_itemLength < 0)
            throw new InvalidOperationException(Resources.ArchiveReadFailed);
        _itemOffset = reader.ReadInt64();
        if (_itemOffset < 0)
            throw new InvalidOperationException(Resources.ArchiveReadFailed);
        try {
            // Tick values outside DateTime's range are reported as a read failure rather than as a
            // range error.
            _itemTimestamp = new DateTime(reader.ReadInt64(), DateTimeKind.Utc);
        } catch (ArgumentOutOfRangeException ex) {
            throw new InvalidOperationException(Resources.ArchiveReadFailed, ex);
        }
        // ReadBytes returns fewer bytes at the end of the stream, hence the length check after
        // each read.
        _itemMD5Hash = reader.ReadBytes(HashLength);
        if (_itemMD5Hash.Length < HashLength)
            throw new InvalidOperationException(Resources.ArchiveReadFailed);
        int nameLength = reader.ReadInt32();
        if (nameLength < 0)
            throw new InvalidOperationException(Resources.ArchiveReadFailed);
        _itemRelativeNameArray = reader.ReadBytes(nameLength);
        if (_itemRelativeNameArray.Length < nameLength)
            throw new InvalidOperationException(Resources.ArchiveReadFailed);
        this._itemRelativeName = _Utf8.GetString(_itemRelativeNameArray);

        // Older compatibility versions lack later fields: below 1.10 there is no compression flag
        // and the entry counts as uncompressed, and from 1.11 an attribute field follows the flag.
        if (header.CompatibilityVersion >= 1.10f) {
            _isCompressed = reader.ReadBoolean();
            if (header.CompatibilityVersion >= 1.11f) {
                _itemAttributes = (ModeFlags)reader.ReadInt32();
                totalLength -= this.DataLength;
            } else {
                totalLength -= LastVersionDataLength;
            }
        } else {
            _isCompressed = false;
            totalLength -= VeryOldVersionDataLength;
        }

        // Any header bytes left after the known fields are skipped; a negative remainder means the
        // declared size was too small.
        if (totalLength < 0)
            throw new InvalidOperationException(Resources.ArchiveReadFailed);
        if (totalLength > 0) {
            _itemStream.Seek(totalLength, SeekOrigin.Current);
        }

        // The data starts right after the header; seeking past _itemLength bytes moves the stream
        // to the next entry's header.
        _readOffset = this._itemStream.Position;
        this._itemStream.Seek(_itemLength, SeekOrigin.Current);
    }

    /// <summary>
    /// leaveOpen is true, so disposing the decompressor does not dispose the SubStream beneath it.
    /// </summary>
    private static Stream CreateDecompressionStream(Stream sourceStream) {
        return new System.IO.Compression.GZipStream(sourceStream, System.IO.Compression.CompressionMode.Decompress, true);
    }
}
