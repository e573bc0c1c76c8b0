/*
 * Downloads update files from HTTP, HTTPS, FTP or file URIs with WebRequest, and resumes from a
 * byte offset where the protocol allows it. CopyContent first asks maxLengthOfSubfile for the
 * remote size, then has getSubfileData stream the body into the caller's stream in 4096-byte
 * blocks while raising progress. Both build their requests the same way, from the proxy, custom
 * headers, keep-alive flag and credential choice captured in the constructor. Failures reach the
 * caller as DownloadException carrying a resource message, and IsFatalException decides which web
 * errors count as fatal.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Security;
using LannoRex.Api;

internal class HttpDownloader : UpdateDownloader2
{
    /// <summary>
    /// Set on every request built here; whether it is null also picks how maxLengthOfSubfile asks
    /// an FTP server for the size.
    /// </summary>
    private IWebProxy webProxy;
    /// <summary>
    /// Custom headers from the controller, copied onto size and data requests by AddHeaders; when
    /// null, no headers are added.
    /// </summary>
    private WebHeaderCollection? webHeaderCollection;
    /// <summary>
    /// The initializer only matters until the constructor overwrites it with the controller's
    /// WebRequestKeepAlive.
    /// </summary>
    private bool keepAlive = true;
    /// <summary>
    /// When true, HTTP and HTTPS requests use the process's default credentials instead of the
    /// explicit ones; other schemes still get the explicit credentials.
    /// </summary>
    private bool useDefaultCredentials;


    internal HttpDownloader(UpdateController uc, string userName, string password, string domain, bool useDefaultCredentials, ScaleMode mode, IWebProxy webProxy, string sourceLocation, IList<UpdateInformation> updateList)
        : base(userName, password, domain, mode, uc.ApplicationId, uc.PublicKeyToken, sourceLocation, updateList)
    {

        this.webProxy = webProxy;
        webHeaderCollection = uc.CustomHeaders;
        keepAlive = uc.WebRequestKeepAlive;
        this.useDefaultCredentials = useDefaultCredentials;

    }


    /// <summary>
    /// Returns true when a request to the location gets any response, and false when GetResponse
    /// throws WebException, which includes HTTP error statuses and unreachable hosts. Other
    /// exceptions, such as UriFormatException from a malformed string, are not caught. Custom
    /// headers are not applied here, and only https locations get the Reload cache policy.
    /// </summary>
    protected override bool IsFileCached(string localFilename)
    {
        try
        {
            var uri = new Uri(localFilename);
            var request = WebRequest.Create(uri);
            if (localFilename.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
            {
                request.CachePolicy = new System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.Reload);
            }
            ApplyProps(request);

            if ((this.useDefaultCredentials) && ((uri.Scheme == Uri.UriSchemeHttp) || (uri.Scheme == Uri.UriSchemeHttps)))
            {
                request.UseDefaultCredentials = true;
            }
            else if (UserName.Length > 0)
            {
                request.Credentials = GetCredentials();
            }

            request.Proxy = webProxy;
            // The response is disposed at once, because only the fact that one arrived matters.
            using var response = request.GetResponse();
            return true;
        }
        catch (WebException)
        {
            return false;
        }
    }

    private void ApplyProps(WebRequest wr)
    {
        if (wr is HttpWebRequest httpReq)
        {
            httpReq.KeepAlive = keepAlive;
        }
        else if (wr is FtpWebRequest ftpReq)
        {
            ftpReq.KeepAlive = keepAlive;
        }
    }

    /// <summary>
    /// Returns the position reached in the destination: the start offset used plus the bytes
    /// copied. Returns 0 when the transfer is cancelled before it starts.
    /// </summary>
    protected override long CopyContent(string localFilename, Stream destinationStream, long initalOffset)
    {

        // Built once and shared by the size probe and the data request.
        ICredentials credentials = GetCredentials();

        Uri uri;
        try

        {
            uri = new Uri(localFilename);
        }
        catch (UriFormatException uriFormatException)
        {
            throw new DownloadException(LannoRex.Api.Properties.Resources.cxr, uriFormatException);
        }
        if (uri != null)
        {
            long length = -2L;
            try
            {
                // Most failures come back as -1, not as exceptions; only an HTTP 401 surfaces as
                // SecurityException, mapped to the same cxq message as later permission errors.
                length = maxLengthOfSubfile(uri, credentials);
            }
            catch (SecurityException uriPermissionException)
            {
                throw new DownloadException(LannoRex.Api.Properties.Resources.cxq, uriPermissionException);
            }
            catch (WebException webException)
            {
                throw new DownloadException(LannoRex.Api.Properties.Resources.cxt, webException);
            }
            // A cancellation noticed here skips the transfer, and 0 is returned.
            if (length > -2L && !IsCancelled)
            {
                long subfileData;
                try
                {
                    // Example: offset 1000 with length 5000 resumes at 1000. Offset 5000 or more,
                    // or length -1 (size unknown), fails the test and restarts from 0, so a stale
                    // offset never asks for bytes past the end.
                    if (initalOffset < length)
                    {
                        subfileData = getSubfileData(uri, credentials, destinationStream, initalOffset, length);
                    }
                    else
                    {
                        subfileData = getSubfileData(uri, credentials, destinationStream, 0, length);
                    }
                }
                catch (SecurityException wse)
                {
                    throw new DownloadException(LannoRex.Api.Properties.Resources.cxq, wse);
                }
                catch (Exception we)
                {
                    throw new DownloadException(LannoRex.Api.Properties.Resources.cxs, we);
                }
                return subfileData;
            }
        }
        return 0L;
    }
    /// <summary>
    /// WebHeaderCollection.IsRestricted(key, false) marks request headers that Headers.Add rejects.
    /// Those go through typed HttpWebRequest properties and are dropped for FTP and file requests;
    /// all other headers are added directly.
    /// </summary>
    private static void AddHeaders(WebRequest request, System.Net.WebHeaderCollection? headers)
    {
        if (headers == null) return;

        HttpWebRequest? http = request as HttpWebRequest;

        foreach (string key in headers.Keys)
        {
            if (WebHeaderCollection.IsRestricted(key, false))
            {
                if (http != null)
                {
                    SetRestrictedHeader(http, key, headers[key]);
                }

            }
            else
            {
                request.Headers.Add(key, headers[key]);
            }
        }
    }
    /// <summary>
    /// Keys are matched case-sensitively against lower-case names, so a key in other casing, or a
    /// restricted key not listed, is not applied. content-range, date, host and range throw
    /// InvalidOperationException with the daj message formatted around the key.
    /// </summary>
    private static void SetRestrictedHeader(HttpWebRequest http, string key, string value)
    {
        switch (key)
        {
            case "accept":
                http.Accept = value;
                break;

            case "connection":
                http.Connection = value;
                break;

            case "content-type":
                http.ContentType = value;
                break;

            case "content-range":
                throw new InvalidOperationException(string.Format(CultureInfo.CurrentCulture, LannoRex.Api.Properties.Resources.daj, key));

            case "date":
                throw new InvalidOperationException(string.Format(CultureInfo.CurrentCulture, LannoRex.Api.Properties.Resources.daj, key));

            case "expect":
                http.Expect = value;
                break;

            case "host":
                throw new InvalidOperationException(string.Format(CultureInfo.CurrentCulture, LannoRex.Api.Properties.Resources.daj, key));

            case "if-modified-since":
                DateTime dt;
                // TryParse uses the current culture; a value that does not parse is skipped and
                // the request goes ahead without it.
                if (DateTime.TryParse(value, out dt))
                {
                    http.IfModifiedSince = dt;
                }
                break;

            case "range":
                throw new InvalidOperationException(string.Format(CultureInfo.CurrentCulture, LannoRex.Api.Properties.Resources.daj, key));

            case "referer":
                http.Referer = value;
                break;

            case "transfer-encoding":
                http.TransferEncoding = value;
                break;

            case "user-agent":
                http.UserAgent = value;
                break;
        }
    }


    /// <summary>
    /// Returns the remote size in bytes. For HTTP(S) this is the ContentLength of a HEAD reply, for
    /// FTP without a proxy the ContentLength of a size query, and for file URIs that of the file
    /// response. ContentLength can itself be -1 when unreported. Every failure yields -1 except
    /// HTTP 401.
    /// </summary>
    private long maxLengthOfSubfile(Uri path, ICredentials? credentials)
    {
        try
        {
            WebRequest wr = WebRequest.Create(path);
            HttpWebRequest? httpWebRequest = wr as HttpWebRequest;
            FtpWebRequest? ftpWebRequest = wr as FtpWebRequest;
            FileWebRequest? fileWebRequest = wr as FileWebRequest;

            ApplyProps(wr);
            AddHeaders(wr, webHeaderCollection);

            // Reload bypasses any local cache, so the size comes from the server.
            if ((path.Scheme == Uri.UriSchemeHttp) || (path.Scheme == Uri.UriSchemeHttps))
            {
                wr.CachePolicy = new System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.Reload);
            }

            // Same credential order as getSubfileData, so the size request and the data request
            // authenticate alike.
            if ((this.useDefaultCredentials) && ((path.Scheme == Uri.UriSchemeHttp) || (path.Scheme == Uri.UriSchemeHttps)))
            {
                wr.UseDefaultCredentials = true;
            }
            else if (credentials != null)
            {
                wr.Credentials = credentials;
            }

            wr.Proxy = webProxy;

            if (httpWebRequest != null)
            {
                httpWebRequest.Method = "HEAD";
            }
            else if (ftpWebRequest != null)
            {

                // With a proxy set, the size is read from a directory listing instead.
                if (webProxy == null)
                {
                    ftpWebRequest.Method = WebRequestMethods.Ftp.GetFileSize;
                }
                else
                {


                    ftpWebRequest.Method = WebRequestMethods.Ftp.ListDirectoryDetails;
                    using (var ftpResponse = ftpWebRequest.GetResponse())
                    using (var ftpStreamReader = new StreamReader(ftpResponse.GetResponseStream()))
                    {
                        while (!ftpStreamReader.EndOfStream)
                        {
                            string? line = ftpStreamReader.ReadLine();
                            // Lines ManifestParser cannot parse are skipped. The first record of
                            // kind ErrorSeverity.File supplies the size, and -1 is returned if
                            // none does.
                            if (ManifestParser.TryParse(line, out DataRecord serverListing))
                            {
                                if (serverListing.kind == ErrorSeverity.File)
                                    return serverListing.size;
                            }
                        }
                        return -1; // not found
                    }
                }
            }
            else if (fileWebRequest != null)
            {
                fileWebRequest.Method = WebRequestMethods.File.DownloadFile;
            }

            using (WebResponse response = wr.GetResponse())
            {
                return response.ContentLength;
            }
        }
        catch (WebException we)
        {
            if (we.Response is HttpWebResponse httpResponse)
            {
                if (httpResponse != null && httpResponse.StatusCode == HttpStatusCode.Unauthorized)
                {
                    // Thrown from inside this catch, so the catch (Exception) below does not
                    // intercept it; CopyContent maps it to cxq.
                    throw new SecurityException(LannoRex.Api.Properties.Resources.cxq, we);
                }
            }

            return -1L;
        }
        catch (Exception)
        {
            return -1L;
        }

    }

    /// <summary>
    /// Streams the body into destinationStream and returns a running total that starts at
    /// initialOffset. Throws NotSupportedException whenever a resume at initialOffset cannot be
    /// honoured, including every file URI with a nonzero offset.
    /// </summary>
    private long getSubfileData(Uri path, ICredentials credentials, Stream destinationStream, long initialOffset, long expectedLength)
    {

        WebRequest wr = WebRequest.Create(path);

        ApplyProps(wr);
        AddHeaders(wr, webHeaderCollection);

        if ((path.Scheme == Uri.UriSchemeHttp) || (path.Scheme == Uri.UriSchemeHttps))
        {
            wr.CachePolicy = new System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.Reload);
        }

        if ((this.useDefaultCredentials) && ((path.Scheme == Uri.UriSchemeHttp) || (path.Scheme == Uri.UriSchemeHttps)))
        {
            wr.UseDefaultCredentials = true;
        }
        else if (credentials != null)
        {
            wr.Credentials = credentials;
        }


        wr.Proxy = webProxy;



        if (initialOffset > 0)
        {
            if (wr is HttpWebRequest httpReq)
            {
                // Requests the bytes from the offset to the end of the file.
                httpReq.AddRange(initialOffset);
            }
            else if (wr is FtpWebRequest ftpReq)
            {
                // Makes the FTP transfer start at that byte.
                ftpReq.ContentOffset = initialOffset;
            }
            else
            {
                throw new NotSupportedException();
            }
        }


        long actualLength = 0L;

        WebResponse? response = null;
        try
        {

            try
            {
                response = wr.GetResponse();
            }
            catch (WebException wex)
            {
                HttpWebResponse? httpResponse = wex.Response as HttpWebResponse;
                if (httpResponse != null)
                {
                    // 416 means the server cannot serve the requested range.
                    if (httpResponse.StatusCode == HttpStatusCode.RequestedRangeNotSatisfiable)
                    {
                        throw new NotSupportedException();
                    }
                }

                // FTP doesn't return a RequestedRangeNotSatisfiable status code like HTTP.
                // Instead it returns the ActionNotTakenFileUnavailable.  Obviously this check
                // will have a false positive if the remote file is missing, but this is checked for
                // earlier.
                FtpWebResponse? ftpResponse = wex.Response as FtpWebResponse;
                if (ftpResponse != null)
                {
                    if (ftpResponse.StatusCode == FtpStatusCode.ActionNotTakenFileUnavailable)
                    {
                        if (initialOffset > 0)
                        {
                            throw new NotSupportedException();
                        }
                    }
                }

                // Any other failure is rethrown unchanged for CopyContent to wrap.
                throw;
            }
            if (initialOffset > 0)
            {
                HttpWebResponse? httpWebResponse = response as HttpWebResponse;
                if (httpWebResponse != null)
                {
                    // A 200 reply carries the body from byte 0, which does not line up with the
                    // requested offset, so anything but 206 Partial Content is refused. Non-HTTP
                    // responses are not checked here.
                    if (httpWebResponse.StatusCode != HttpStatusCode.PartialContent)
                    {
                        throw new NotSupportedException();
                    }
                }
            }

            using (Stream responseStream = response.GetResponseStream())
            {
                const int bufferSize = 4096;
                byte[] buffer = new byte[bufferSize];
                // Starting at the offset makes progress and the return value totals: offset 1000
                // plus one 4096-byte read reports 5096 against expectedLength.
                actualLength = initialOffset;
                int bytesRead;
                do
                {
                    // Checked before every read. A cancel returns the partial total and leaves the
                    // data already written in the stream.
                    if (IsCancelled) break;

                    // The last read returns 0, writes nothing, raises progress once more with the
                    // same total, and ends the loop.
                    bytesRead = responseStream.Read(buffer, 0, bufferSize);
                    destinationStream.Write(buffer, 0, bytesRead);
                    actualLength += bytesRead;

                    RaiseProgress(actualLength, expectedLength);
                }
                while (bytesRead > 0);
            }
        }
        finally
        {
            // Runs on success, cancel or exception, so the connection is released in every case.
            if (response != null)
            {
                response.Close();
            }
        }
        return actualLength;
    }

    /// <summary>
    /// HTTP 404 and 410, and FTP ActionNotTakenFileUnavailable or
    /// ActionNotTakenFileUnavailableOrBusy, are fatal. Any other HTTP or FTP status returns false
    /// here without consulting the base. WebExceptions without such a response, and all other
    /// exceptions, go to base.IsFatalException.
    /// </summary>
    protected override bool IsFatalException(Exception exception)
    {
        if ((exception is WebException we))
        {
            if (we.Response is HttpWebResponse httpResponse)
            {
                return httpResponse.StatusCode == HttpStatusCode.NotFound || httpResponse.StatusCode == HttpStatusCode.Gone;
            }
            else if (we.Response is FtpWebResponse ftpWebResponse)
            {
                if ((ftpWebResponse.StatusCode == FtpStatusCode.ActionNotTakenFileUnavailable))
                {
                    return true;
                }
                return (ftpWebResponse.StatusCode == FtpStatusCode.ActionNotTakenFileUnavailableOrBusy);
            }
        }
        return base.IsFatalException(exception);
    }
}
