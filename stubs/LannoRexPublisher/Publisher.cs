// Stand-in for the vendor's publishing tool (not to be had here): it makes what the update server serves.
// From a folder of files and an RSA key pair it writes an update package in the archive format LannoRex.Api reads
// (PackageHeader, PackageEntry, IndexedStreamReader), signs it (RSA PKCS#1 v1.5 over SHA-1, base64, as
// SignatureVerifier.VerifySignature checks) and writes the update catalog that UpdateCatalogLoader reads,
// with the library's placeholder names ("s" + id, see ResourceStrings).
//   mono LannoRexPublisher.exe SOURCE_DIR PRIVATE_KEY.xml OUT_DIR APPLICATION_ID VERSION [RELEASE_NOTES]
// Publishing again into OUT_DIR adds the version to the catalog there.
using System;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

namespace LannoRexPublisher
{
    public static class Publisher
    {
        // names the library reads (UpdateCatalogLoader, UpdateCatalog, PackageHeader)
        public const string CatalogFileName = "s63066";          // BuildUpdateSource: UpdateLocation + this
        public const string PackageSuffix = "s59900";            // GetUpdatePackageLocation: UpdateLocation + version + this
        const string CatalogElement = "s60708", ApplicationIdAttribute = "s62273";
        const string UpdateElement = "s60229", VersionAttribute = "s57790", DateAttribute = "s58191";
        const string SignatureAttribute = "s59338", SizeAttribute = "s60886", FileNameAttribute = "s59598";
        const string ReleaseNotesElement = "s62213", RequirementElement = "s59101";
        static readonly byte[] ArchiveSignature = Encoding.ASCII.GetBytes("AlivenessUpdaterArchive");
        const float ArchiveVersion = 1.11f;

        public static int Main(string[] args)
        {
            if (args.Length < 5) {
                Console.Error.WriteLine("usage: LannoRexPublisher SOURCE_DIR PRIVATE_KEY.xml OUT_DIR APPLICATION_ID VERSION [RELEASE_NOTES]");
                return 2;
            }
            string package = Publish(args[0], File.ReadAllText(args[1]), args[2], new Guid(args[3]), new Version(args[4]),
                args.Length > 5 ? args[5] : string.Empty, DateTime.UtcNow);
            Console.WriteLine("published " + package);
            return 0;
        }

        // Writes OUT_DIR/VERSION+PackageSuffix and adds the version to OUT_DIR/CatalogFileName; returns the package path.
        public static string Publish(string sourceDir, string privateKeyXml, string outDir, Guid applicationId, Version version,
            string releaseNotes, DateTime postedUtc)
        {
            Directory.CreateDirectory(outDir);
            string packagePath = Path.Combine(outDir, version + PackageSuffix);
            WritePackage(sourceDir, packagePath);
            string signature = Sign(packagePath, privateKeyXml);
            AddToCatalog(Path.Combine(outDir, CatalogFileName), applicationId, version, postedUtc, signature,
                new FileInfo(packagePath).Length, Path.GetFileName(packagePath), releaseNotes);
            return packagePath;
        }

        public static void WritePackage(string sourceDir, string packagePath)
        {
            string root = Path.GetFullPath(sourceDir).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string[] files = Directory.GetFiles(root, "*", SearchOption.AllDirectories).OrderBy(f => f, StringComparer.Ordinal).ToArray();
            using (var output = File.Create(packagePath))
            using (var w = new BinaryWriter(output)) {
                w.Write(ArchiveSignature);
                w.Write(ArchiveVersion);             // format version
                w.Write(ArchiveVersion);             // compatibility version: entries carry compressed flag and attributes
                w.Write(4);                          // header length after this field
                w.Write(files.Length);
                foreach (string file in files) {
                    byte[] data = Compress(File.ReadAllBytes(file));
                    byte[] name = Encoding.UTF8.GetBytes(file.Substring(root.Length).Replace(Path.DirectorySeparatorChar, '\\'));
                    byte[] md5;
                    using (var hasher = MD5.Create())
                        md5 = hasher.ComputeHash(data);
                    int attributes = 0;
                    FileAttributes fa = File.GetAttributes(file);
                    if ((fa & FileAttributes.ReadOnly) != 0) attributes |= 1;
                    if ((fa & FileAttributes.Hidden) != 0) attributes |= 2;
                    w.Write(8 + 8 + 8 + 16 + 4 + name.Length + 1 + 4);   // entry header length after this field
                    w.Write((long)data.Length);
                    w.Write(output.Position + 8 + 8 + 16 + 4 + name.Length + 1 + 4);   // offset of the data
                    w.Write(File.GetLastWriteTimeUtc(file).Ticks);
                    w.Write(md5);
                    w.Write(name.Length);
                    w.Write(name);
                    w.Write(true);                   // compressed (gzip)
                    w.Write(attributes);
                    w.Write(data);
                }
            }
        }

        static byte[] Compress(byte[] data)
        {
            using (var ms = new MemoryStream()) {
                using (var gzip = new GZipStream(ms, CompressionMode.Compress, true))
                    gzip.Write(data, 0, data.Length);
                return ms.ToArray();
            }
        }

        public static string Sign(string path, string privateKeyXml)
        {
            using (var rsa = new RSACryptoServiceProvider()) {
                rsa.FromXmlString(privateKeyXml);
                byte[] hash;
                using (var sha1 = SHA1.Create())
                using (var stream = File.OpenRead(path))
                    hash = sha1.ComputeHash(stream);
                return Convert.ToBase64String(rsa.SignHash(hash, CryptoConfig.MapNameToOID("SHA1")));
            }
        }

        static void AddToCatalog(string catalogPath, Guid applicationId, Version version, DateTime postedUtc, string signature,
            long size, string fileName, string releaseNotes)
        {
            var doc = new XmlDocument();
            if (File.Exists(catalogPath))
                doc.Load(catalogPath);
            else
                doc.AppendChild(doc.CreateElement(CatalogElement));
            XmlElement catalog = doc.DocumentElement;
            catalog.SetAttribute(ApplicationIdAttribute, applicationId.ToString("D"));
            foreach (XmlElement old in catalog.SelectNodes(UpdateElement).Cast<XmlElement>().ToArray())
                if (old.GetAttribute(VersionAttribute) == version.ToString())
                    catalog.RemoveChild(old);

            XmlElement update = doc.CreateElement(UpdateElement);
            update.SetAttribute(VersionAttribute, version.ToString());
            update.SetAttribute(DateAttribute, XmlConvert.ToString(postedUtc, XmlDateTimeSerializationMode.Utc));
            update.SetAttribute(SignatureAttribute, signature);
            update.SetAttribute(SizeAttribute, size.ToString(CultureInfo.InvariantCulture));
            update.SetAttribute(FileNameAttribute, fileName);
            XmlElement notes = doc.CreateElement(ReleaseNotesElement);
            notes.InnerText = releaseNotes ?? string.Empty;
            update.AppendChild(notes);
            // the versions the update applies to: here every earlier one
            XmlElement requirement = doc.CreateElement(RequirementElement);
            requirement.SetAttribute(VersionAttribute, "0.0.0.0");
            update.AppendChild(requirement);
            catalog.AppendChild(update);
            doc.Save(catalogPath);
        }
    }
}
