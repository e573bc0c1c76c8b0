/*
 * Finds the folder of a location starting with Constants.WEB_PROTOCOL by probing upward until a
 * server answers with an X-LANNOREX-FOLDER header, and remembers it in a process-wide static
 * dictionary. TryProbeAndCache does the probing under a lock and fills the dictionary;
 * GetCachedEntry reads from it and ClearCache empties it.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net;

internal class UrlProbeCache
{


    /// <summary>
    /// TryProbeAndCache stores its keys as appBase URLs with a trailing slash.
    /// </summary>
    private static Dictionary<string, UrlEntry> cachedFolders = new Dictionary<string, UrlEntry>();

    /// <summary>
    /// Only TryProbeAndCache takes this lock.
    /// </summary>
    private static object lockobj = new object();

    public static void ClearCache()
    {
        cachedFolders.Clear();
    }


    private static string trimURL(string appBase)
    {
        appBase = appBase.TrimEnd(new char[] { '/' });
        return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}/", new Object[] { appBase });
    }

    internal static UrlEntry? GetCachedEntry(string appBase)
    {
        // The lookup key gets the manifest extension appended when it lacks one.
        if (!appBase.EndsWith(Constants.MANIFEST_EXTENSION, StringComparison.OrdinalIgnoreCase))
        {
            appBase += Constants.MANIFEST_EXTENSION;
        }

        if (cachedFolders.ContainsKey(appBase))
        {
            return cachedFolders[appBase];
        }
        return null;
    }


    public static bool TryProbeAndCache(string appBase, IWebProxy webProxy)
    {
        lock (lockobj)
        {
            Uri location = new Uri(appBase);
            var manifestName = location.Segments[location.Segments.Length - 1];
            // If the last segment names a manifest, it is cut off so probing starts from its
            // folder.
            if (manifestName.Contains(Constants.MANIFEST_EXTENSION))
            {
                appBase = location.AbsoluteUri.Replace(manifestName, string.Empty);
            }

            if (!appBase.StartsWith(Constants.WEB_PROTOCOL, StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }

            // An entry already cached returns true without any network request.
            if (GetCachedEntry(appBase) != null) return true;

            string[] els = appBase.Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries);

            int i = els.Length;
            string folder = appBase.Trim('/');

            while (i > 1)
            {


                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(trimURL(folder) + LannoRexBuildEngine.filename);
                request.Proxy = webProxy;
                request.Method = "HEAD";

                try
                {
                    using (WebResponse response = request.GetResponse())
                    {

                        foreach (string key in response.Headers)
                        {
                            // Only the header's presence decides success; its value becomes the
                            // entry's version.
                            if (key == "X-LANNOREX-FOLDER")
                            {
                                var cache = new UrlEntry(folder, appBase, response.Headers["X-LANNOREX-FOLDER"].ToString());
                                appBase = appBase.EndsWith("/", StringComparison.OrdinalIgnoreCase) ? appBase : appBase + "/";
                                try
                                {
                                    if (!cachedFolders.ContainsKey(appBase))
                                    {
                                        // A duplicate key is ignored, and the probe still counts
                                        // as a success.
                                        cachedFolders.Add(appBase, cache);
                                    }
                                }
                                catch (ArgumentException)
                                {
                                }
                                return true;
                            }

                        }

                    }
                }
                catch (WebException we)
                {
                    if (we.Status == WebExceptionStatus.ProtocolError && we.Response != null)
                    {
                        var webResponse = (HttpWebResponse)we.Response;
                        if (webResponse.StatusCode == HttpStatusCode.NotFound || webResponse.StatusCode == HttpStatusCode.MethodNotAllowed)
                        {
                            folder = folder.Substring(0, folder.Length - els[i - 1].Length);
                            folder = folder.TrimEnd(new char[] { '/' });
                        }
                    }
                }
                i--;
            }
            // Reached when no probed level answered with the header.
            return false;
        }
    }
}
