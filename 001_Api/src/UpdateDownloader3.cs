using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Cache;
using System.Security;
using LannoRex.Api;
using LannoRex.Api.Properties;

/// <summary>
/// Downloader for HTTP and HTTPS addresses.
/// </summary>
internal class UpdateDownloader3 : UpdateDownloader2
{
    #region Fields (8)

    private IWebProxy proxy;
    private WebHeaderCollection customWebRequestHeaders;
    private readonly string userAgent;
    private readonly string xUserAgent;
    private readonly string clientAccessKey;
    private readonly string controllerVersion;
    private bool WebRequestKeepAlive = true;
    private readonly LastUpdate lastUpdate;

    #endregion Fields

    #region Constructors (1)

    /// <summary>
    /// Initializes a new instance of the <see cref="UpdateDownloader3" /> class.
    /// </summary>
    /// <param name="controller">The update controller.</param>
    /// <param name="userName">The user name.</param>
    /// <param name="password">The password.</param>
    /// <param name="domain">The domain.</param>
    /// <param name="mode">The download mode.</param>
    /// <param name="httpWebProxy">The HTTP web proxy.</param>
    /// <param name="sourceLocation">The source location.</param>
    /// <param name="updates">Relevant update information items provided by the client application.</param>
    internal UpdateDownloader3(UpdateController controller, string userName, string password,
        string domain, ScaleMode mode, IWebProxy httpWebProxy, string sourceLocation, IList<UpdateInformation> updates)
        : base(userName, password, domain, mode, controller.ApplicationId, controller.PublicKeyToken,
            sourceLocation, updates)
    {
        proxy = httpWebProxy;
        customWebRequestHeaders = controller.CustomHeaders;
        WebRequestKeepAlive = controller.WebRequestKeepAlive;
        userAgent = controller.ClientId;
        xUserAgent = controller.ClientIdentifier;
        clientAccessKey = controller.ClientAccessKey;
        controllerVersion = controller.Version.ToString();
        lastUpdate = controller.ReadLastUpdateInformation();
    }

    #endregion Constructors

    #region Methods (12)

    // Protected Methods (3)

    /// <summary>
    /// Checks if the specified address exists remote.
    /// </summary>
    /// <param name="addr">The address.</param>
    /// <returns><see langword="true" /> if the address exists; otherwise, <see langword="false" />.</returns>
    protected override bool IsFileCached(string addr)
    {
        try
        {
            WebRequest req = CreateWebRequest(addr);
            req.Method = "HEAD";
            // the GetResponse() will throw an exception, if the file does not exists
            using (req.GetResponse())
                return true;
        }
        catch (WebException)
        {
            return false;
        }
    }

    /// <summary>
    /// Downloads the file content of a specified resource to a stream.
    /// </summary>
    /// <param name="addr">The resource to download.</param>
    /// <param name="stream">The target stream, where the data will be written to.</param>
    /// <param name="offset">The offset where the data transfers starts, for e.g. resuming a download.</param>
    /// <returns>The amount of bytes, which were transferred.</returns>
    /// <exception cref="DownloadException">The download could not be completed.</exception>
    protected override long CopyContent(string addr, Stream stream, long offset)
    {
        var length = 0L;
        ICredentials credentials = GetCredentials();

        Uri url = null;
        try
        {
            url = new Uri(addr);
        }
        catch (UriFormatException formatEx)
        {
            // adding more context information in case of bad input
            throw new DownloadException(Resources.HttpDownloader_UnknownUriFormat, formatEx);
        }
        if ((url != null))
        {
            var totalOnlineLength = -2L; // -2 = FileInfo not retrieved || -1 = cannot be determined || 0 'or greater' = size in bytes
            try
            {
                totalOnlineLength = GetFileSize(url);
                if (totalOnlineLength == 0L)
                {
                    throw new SecurityException("Server requires authentication");
                }
            }
            catch (SecurityException secEx)
            {
                throw new DownloadException(Resources.HttpDownloader_ProxyAuthentication, secEx.InnerException);
            }
            catch (WebException ex)
            {
                throw new DownloadException(Resources.HttpDownloader_MissingWebServerResponse, ex);
            }

            if ((totalOnlineLength != -2 && IsCancelled == false))
            {
                try
                {
                    if (totalOnlineLength == -1 || offset < totalOnlineLength)
                    {
                        length = DownloadFile(url, credentials, stream, offset, totalOnlineLength);
                    }
                }
                catch (SecurityException secEx)
                {
                    throw new DownloadException(Resources.HttpDownloader_ProxyAuthentication, secEx);
                }
                catch (Exception ex)
                {
                    throw new DownloadException(Resources.DownloadException_InnerExceptionMsg, ex);
                }
            }
        }
        return length;
    }

    /// <summary>
    /// Determines if the specified exception means that the download configuration and the actual download doesn't match each other.
    /// This can happen e.g. when the download file has been updated, thus invalidating the checksum.
    /// <para>In that case the current data configuration has to be renewed from the server before executing again.</para>
    /// </summary>
    /// <param name="ex">The exception.</param>
    /// <returns><see langword="true"/> if the resource is not found or gone; otherwise, the result of the base implementation.</returns>
    protected override bool IsFatalException(Exception ex)
    {
        var response = ex as WebException;
        if (response != null)
        {
            var httpResponse = response.Response as HttpWebResponse;
            if (httpResponse != null)
            {
                return (httpResponse.StatusCode == HttpStatusCode.NotFound || httpResponse.StatusCode == HttpStatusCode.Gone);
            }
            var ftpResponse = response.Response as FtpWebResponse;
            if (ftpResponse != null)
            {
                return (ftpResponse.StatusCode == FtpStatusCode.ActionNotTakenFileUnavailable || ftpResponse.StatusCode == FtpStatusCode.ActionNotTakenFileUnavailableOrBusy);
            }
        }
        return base.IsFatalException(ex);
    }

    // Private Methods (9)

    private WebRequest CreateWebRequest(string addr)
    {
        // split accessable part from package information
        var path = addr.Substring(0, addr.LastIndexOf(Path.AltDirectorySeparatorChar.ToString(), StringComparison.OrdinalIgnoreCase) +
                                     1);
        var package = addr.Substring(
            addr.LastIndexOf(Path.AltDirectorySeparatorChar.ToString(), StringComparison.OrdinalIgnoreCase) +
            1);
        var urlEntry = UrlProbeCache.GetCachedEntry(path);
        if (urlEntry == null)
        {
            throw new InvalidOperationException("invalid package provided");
        }
        var target = new Uri(String.Format(CultureInfo.InvariantCulture, ResourceStrings.GetString("", 58800), urlEntry.BaseUrl));
        var webRequest = (HttpWebRequest)WebRequest.Create(target);
        AddCustomHeaders(webRequest, customWebRequestHeaders);
        webRequest.Headers.Add(@"X-UserAgent", ApplicationId.ToString());
        webRequest.Headers.Add(@"X-ClientAccessKey", package);
        webRequest.Headers.Add(@"X-ClientAccessToken", urlEntry.RelativePath);
        if (urlEntry.Version < new Version(ResourceStrings.GetString("", 62456)))
        {
            webRequest.Headers.Add(@"X-ClientVersion", this.xUserAgent);
        }
        else if (urlEntry.Version >= new Version(ResourceStrings.GetString("", 62456)))
        {
            webRequest.Headers.Add(@"X-ClientVersion", this.userAgent);
            webRequest.Headers.Add(@"X-SessionId", this.xUserAgent);
        }
        webRequest.Headers.Add(@"X-TargetVersion", this.clientAccessKey);
        if (string.Compare(package, @"PUT", true) == 0)
        {
            // add system report information if command does submit information to the server
            webRequest.Headers.Add(@"X-MachineName", Environment.MachineName);
            webRequest.Headers.Add(@"X-OperatingSystem", this.controllerVersion);

            // fetch last update information
            if ((this.lastUpdate != null))
            {
                webRequest.Headers.Add(@"X-LastUpdateVersion", CleanVersionInfo(this.lastUpdate.StartingVersion.ToString()));
                webRequest.Headers.Add(@"X-LastUpdatedToVersion", CleanVersionInfo(this.lastUpdate.UpdateVersion.ToString()));
                webRequest.Headers.Add(@"X-LastUpdateResult", (!this.lastUpdate.Result.HasValue || this.lastUpdate.Result.Value == UpdateResult.Failure) ? "failure" : "success");
                webRequest.Headers.Add(@"X-LastUpdateCompleteTime", this.lastUpdate.CompletedTime.ToUniversalTime().ToString(CultureInfo.InvariantCulture));
                if ((this.lastUpdate.Result.HasValue && this.lastUpdate.Result.Value == UpdateResult.Failure))
                {
                    //  last result failed, add failure reason and log-path
                    webRequest.Headers.Add(@"X-LastUpdateErrorText", CleanVersionInfo(this.lastUpdate.ErrorText));
                    webRequest.Headers.Add(@"X-LastUpdateLogPath", CleanVersionInfo(this.lastUpdate.LogPath));
                }
                // also pass last update log file to the server.
                if ((File.Exists(this.lastUpdate.LogPath)))
                {
                    try
                    {
                        using (TextReader tr = File.OpenText(this.lastUpdate.LogPath))
                        {
                            bool readLines = true;
                            while(readLines)
                            {
                                var msg = tr.ReadLine();
                                FillLastUpdateHeaderItems(webRequest, tr, msg);
                                if(msg.Contains("Let's just download and be done.")) readLines = false;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        // ignore errors
                        webRequest.Headers.Add(@"X-LastUpdateLog", "false");
                    }
                }
            }
        }

        ApplyKeepAlive(webRequest);
        webRequest.CachePolicy = new RequestCachePolicy(RequestCacheLevel.Reload);
        webRequest.Proxy = proxy;
        return webRequest;
    }

    private static string CleanVersionInfo(string info)
    {
        return info.Replace("Product=1, Install=", "");
    }

    private static void FillLastUpdateHeaderItems(HttpWebRequest request, TextReader reader, string msg)
    {
        string msgInfo = msg.Substring(26).Trim();
        if (msgInfo.StartsWith("Last update was completed: "))
        {
            msgInfo = reader.ReadLine().Substring(26).Trim();
            request.Headers.Add("X-LastUpdateLog-Completed", CleanVersionInfo(GetSafeInfo(msgInfo, 2)));
        }
        else if (msgInfo.StartsWith("Cur machine = "))
        {
            request.Headers.Add("X-LastUpdateLog-CurMachine", CleanVersionInfo(GetSafeInfo(msgInfo, 12)));
        }
        else if (msgInfo.StartsWith("Cur user = "))
        {
            request.Headers.Add("X-LastUpdateLog-CurUser", CleanVersionInfo(GetSafeInfo(msgInfo, 11)));
        }
        else if (msgInfo.StartsWith(ResourceStrings.GetString("", 58869)))
        {
            request.Headers.Add(ResourceStrings.GetString("", 59505), CleanVersionInfo(GetSafeInfo(msgInfo, 16)));
        }
        else if (msgInfo.StartsWith("Cur work dir = "))
        {
            request.Headers.Add("X-LastUpdateLog-CurWorkDir", CleanVersionInfo(GetSafeInfo(msgInfo, 15)));
        }
        else if (msgInfo.StartsWith("Cur exe command line = "))
        {
            request.Headers.Add("X-LastUpdateLog-CmdLine", CleanVersionInfo(GetSafeInfo(msgInfo, 25)));
        }
        else if (msgInfo.StartsWith("Information of the update to be reverted:"))
        {
            msgInfo = GetSafeInfo(reader.ReadLine(), 26).Trim();
            request.Headers.Add("X-LastUpdateLog-RevertProductVersion", CleanVersionInfo(GetSafeInfo(msgInfo, 2)));
        }
        else if (msgInfo.StartsWith("Information of the update to be installed:"))
        {
            msgInfo = GetSafeInfo(reader.ReadLine(), 26).Trim();
            request.Headers.Add("X-LastUpdateLog-InstallProductVersion", CleanVersionInfo(GetSafeInfo(msgInfo, 2)));
        }
        else if (msgInfo.StartsWith("Information of the target/newest version:"))
        {
            msgInfo = GetSafeInfo(reader.ReadLine(), 26).Trim();
            request.Headers.Add("X-LastUpdateLog-NewAvailableProductVersion", CleanVersionInfo(GetSafeInfo(msgInfo, 2)));
            return;
        }
    }

    private static string GetSafeInfo(string msgInfo, int length)
    {
        if (String.IsNullOrEmpty(msgInfo))
        {
            return string.Empty;
        }
        return msgInfo.Length < length ? string.Empty : msgInfo.Substring(length);
    }

    /// <summary>
    /// Applies the keep-alive setting to a web-request if the request is HTTP-type.
    /// </summary>
    /// <param name="request">The request.</param>
    private void ApplyKeepAlive(WebRequest request)
    {
        var httpRequest = request as HttpWebRequest;
        if (httpRequest == null)
        {
            return;
        }
        httpRequest.KeepAlive = WebRequestKeepAlive;
    }

    private long DownloadFile(Uri url, ICredentials credentials, Stream stream, long offset, long totalOnlineLength)
    {
        var request = CreateWebRequest(url.AbsoluteUri);
                    if (offset > 0)
                    {
                        var webRequest = (HttpWebRequest)request;
                        webRequest.AddRange(offset);
                    }

                    var totalLength = 0L;

        WebResponse response = null;
        try
        {
            try
            {
                response = request.GetResponse();
            }
            catch (WebException ex)
            {
                var httpWebExResponse = ex.Response as HttpWebResponse;
                if (httpWebExResponse != null)
                {
                    if (httpWebExResponse.StatusCode ==
                        HttpStatusCode.RequestedRangeNotSatisfiable)
                    {
                        throw new NotSupportedException();
                    }
                }
                throw;
            }
            if (offset > 0)
            {
                var httpResponse = response as HttpWebResponse;
                if (httpResponse != null)
                {
                    if (httpResponse.StatusCode != HttpStatusCode.PartialContent)
                    {
                        throw new NotSupportedException();
                    }
                }
            }
            using (var sourceStream = response.GetResponseStream())
            {
                const int bufferLength = 4096;
                var buffer = new byte[bufferLength];
                totalLength = offset;
                var count = 0;
                do
                {
                    if (IsCancelled)
                    {
                        break;
                    }
                    count = sourceStream.Read(buffer, 0, bufferLength);
                    stream.Write(buffer, 0, count);
                    totalLength += count;
                    RaiseProgress(totalLength, totalOnlineLength);
                }
                while (count > 0);
            }
        }
        finally
        {
            if (response != null)
            {
                response.Close();
            }
            // stream will be closed by caller
        }
        return totalLength;
    }

    private long GetFileSize(Uri url)
    {
        try
        {
            var request = CreateWebRequest(url.AbsoluteUri);
            request.Method = "GET";
            using (var response = request.GetResponse())
            {
                return response.ContentLength;
            }
        }
        // some servers do forbid the access to listing or file length rights.
        catch (WebException wex)
        {
            var response = wex.Response as HttpWebResponse;
            if ((response != null && response.StatusCode == HttpStatusCode.Unauthorized))
            {
                if (wex.Response.Headers["WWW-Authenticate"] != null)
                {
                    var error = wex.Response.Headers["WWW-Authenticate"];
                    throw new SecurityException(Resources.HttpDownloader_ProxyAuthentication,
                        new InvalidOperationException(error));
                }
                throw new SecurityException(Resources.HttpDownloader_ProxyAuthentication, wex);
            }
            return -1;
        }
        catch (Exception)
        {
            // file-size not determinable, ignore
            return -1;
        }
    }

    private static void AddCustomHeaders(WebRequest request, WebHeaderCollection headers)
    {
        if (headers == null)
        {
            return;
        }
        // fill custom HTTP Headers here, so they can be modified later by
        // more advanced or complex downloaders, if required
        // see espacially that there are some "restricted" HTTP headers, which
        // are not accessable by standard WebRequest.
        HttpWebRequest httpRequest = request as HttpWebRequest;
        foreach (string key in headers.Keys)
        {
            if (WebHeaderCollection.IsRestricted(key, false))
            {
                // need to use a typed reference to
                // get access to the restricted headers
                if ((httpRequest != null))
                {
                    SetWebHeaderValue(httpRequest, key, headers[key]);
                }
            }
            else
            {
                // any other header can be customized easily
                request.Headers.Add(key, headers[key]);
            }
        }
    }

    // adds one restricted HTTP Header. Need to fetch
    // the header type first and then set the value of this header.
    private static void SetWebHeaderValue(HttpWebRequest req, string hdrType, string value)
    {
        switch (hdrType.ToLowerInvariant())
        {
            case "accept":
                req.Accept = value;
                break;
            case "connection":
                req.Connection = value;
                break;
            case "content-type":
                req.ContentType = value;
                break;
            case "content-length":
                throw new InvalidOperationException(
                    string.Format(CultureInfo.CurrentCulture, Resources.HttpDownloader_NotSupportedHeader,
                        hdrType));
            case "expect":
                req.Expect = value;
                break;
            case "date":
                throw new InvalidOperationException(
                    string.Format(CultureInfo.CurrentCulture, Resources.HttpDownloader_NotSupportedHeader,
                        hdrType));
            case "host":
                throw new InvalidOperationException(
                    string.Format(CultureInfo.CurrentCulture, Resources.HttpDownloader_NotSupportedHeader,
                        hdrType));
            case "if-modified-since":
                {
                    DateTime ifModifiedSinceDate;
                    if ((DateTime.TryParse(value, out ifModifiedSinceDate)))
                    {
                        req.IfModifiedSince = ifModifiedSinceDate;
                    }
                    break;
                }
            case "range":
                throw new InvalidOperationException(
                    string.Format(CultureInfo.CurrentCulture, Resources.HttpDownloader_NotSupportedHeader,
                        hdrType));
            case "referer":
                req.Referer = value;
                break;
            case "transfer-encoding":
                req.TransferEncoding = value;
                break;
            case "user-agent":
                req.UserAgent = value;
                break;
            default:
                if (hdrType == ResourceStrings.GetString("", 63624))
                {
                    throw new InvalidOperationException(
                        string.Format(CultureInfo.CurrentCulture, Resources.HttpDownloader_NotSupportedHeader,
                            hdrType));
                }
                break;
        }
    }

    #endregion Methods
}
