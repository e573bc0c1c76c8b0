// Stand-in for the vendor's updater program that LannoRex.Api extracts from its embedded resource "s60309" and starts
// as LannoRexUpdater.exe "{portId}" "{port}" (the real one is not to be had). It reads the update from the library's
// UpdaterChannel on 127.0.0.1:{port}, answers that it is ready, waits for the host process to exit when asked,
// unpacks each package with the library's own IndexedStreamReader into the host's folder, records the outcome where
// LastUpdate (registry key s63222) and UpdateController.GetUpdateHistory (LocalApplicationData "LannoRex\Updates")
// read it, and restarts the host unless NoRestart. Names are the library's placeholders ("s" + id).
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Xml;
using Microsoft.Win32;

namespace LannoRexUpdater
{
    public static class Updater
    {
        const int NoRestart = 1;

        public static int Main(string[] args)
        {
            string portId = args[0];
            int mode, waitPid, options;
            string startingVersion, exePath, commandLine, applicationId, libraryPath;
            var updates = new List<string[]>();
            using (var client = new TcpClient("127.0.0.1", int.Parse(args[1], CultureInfo.InvariantCulture)))
            using (NetworkStream stream = client.GetStream()) {
                var writer = new BinaryWriter(stream);
                writer.Write(portId);
                writer.Flush();
                var reader = new BinaryReader(stream);
                mode = reader.ReadInt32();
                waitPid = reader.ReadInt32();
                options = reader.ReadInt32();
                startingVersion = reader.ReadString();
                exePath = reader.ReadString();
                commandLine = reader.ReadString();
                reader.ReadString();                         // culture
                reader.ReadString();                         // UI culture
                applicationId = reader.ReadString();
                reader.ReadBytes(reader.ReadInt32());        // encrypted shared properties (not used here)
                libraryPath = reader.ReadString();
                int count = reader.ReadInt32();
                for (int i = 0; i < count; i++) {
                    var update = new string[6];              // file, signature, installer file name, version, summary, custom data
                    for (int j = 0; j < update.Length; j++)
                        update[j] = reader.ReadString();
                    updates.Add(update);
                }
                writer.Write((byte)1);                       // ready
                writer.Flush();
            }

            if (waitPid != 0) {
                try {
                    using (Process host = Process.GetProcessById(waitPid))
                        host.WaitForExit();
                } catch (ArgumentException) { }              // already gone
            }

            DateTime started = DateTime.Now;
            string hostFolder = Path.GetDirectoryName(Path.GetFullPath(exePath));
            string error = string.Empty;
            try {
                Type readerType = Assembly.Load(File.ReadAllBytes(libraryPath)).GetType("IndexedStreamReader", true);
                foreach (string[] update in updates) {
                    using (var package = File.OpenRead(update[0])) {
                        object archive = Activator.CreateInstance(readerType, BindingFlags.Instance | BindingFlags.NonPublic, null,
                            new object[] { package }, null);
                        readerType.GetMethod("ApplyToEntries").Invoke(archive, new object[] { hostFolder });
                    }
                }
            } catch (Exception ex) {
                error = (ex is TargetInvocationException && ex.InnerException != null ? ex.InnerException : ex).Message;
            }
            string updateVersion = updates.Count > 0 ? updates[updates.Count - 1][3] : startingVersion;
            string logPath = WriteLog(started, applicationId, updateVersion, error);

            using (RegistryKey key = Registry.CurrentUser.CreateSubKey("s63222")) {
                key.SetValue("s59436", XmlConvert.ToString(DateTime.UtcNow, XmlDateTimeSerializationMode.Utc));
                key.SetValue("s58562", startingVersion);
                key.SetValue("s57809", updateVersion);
                key.SetValue("s60673", logPath);
                key.SetValue("s62531", error);
                key.SetValue("s59836", error.Length == 0 ? "s60013" : "s60147");
                key.Flush();
            }

            if ((options & NoRestart) == 0 && error.Length == 0)
                Process.Start(new ProcessStartInfo(exePath, commandLine) { UseShellExecute = false });
            if (error.Length > 0)
                Console.Error.WriteLine(error);
            return error.Length == 0 ? 0 : 1;
        }

        // One log per run, in the legacy line form LoggedUpdate reads ("date time" + one space + text at depth 0);
        // the name is 28 characters + yyyyMMddHHmmssFF + ".log.xml".
        static string WriteLog(DateTime started, string applicationId, string updateVersion, string error)
        {
            string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LannoRex\\Updates");
            Directory.CreateDirectory(folder);
            string name = new Guid(applicationId).ToString("N").Substring(4) + started.ToString("yyyyMMddHHmmssff", CultureInfo.InvariantCulture);
            string path = Path.Combine(folder, name + ".log.xml");
            var log = new StringBuilder();
            Action<string> line = text => log.Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)).Append(' ').AppendLine(text);
            line("s60921".PadRight(14) + applicationId);
            line("s58562".PadRight(14) + updateVersion);
            line(error.Length == 0 ? "s58177" : "s59107");
            if (error.Length > 0)
                line(error);
            File.WriteAllText(path, log.ToString());
            return path;
        }
    }
}
