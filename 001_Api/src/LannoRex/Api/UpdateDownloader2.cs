/*
 * Downloads either one source or a list of update packages, in one of three modes: into a
 * temporary file, into memory, or, for updates, into per-package files that must pass an RSA
 * signature check. Create reads the URI scheme of the first location and returns a derived
 * downloader for that transport. CopyContent, IsFileCached and IsFatalException are virtual hooks
 * whose base versions copy nothing and return 0 or false. Download drives the work; in update mode
 * it installs a per-package callback that turns each file's progress into overall progress before
 * RaiseProgress fires DownloadProgress. Failures are not thrown from Download but stored in Error;
 * callers then read Error, GetStream or each update's DownloadedFilePath.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Net;
using System.Security;
using LannoRex.Api.Properties;

namespace LannoRex.Api
{
     internal class UpdateDownloader2 
     {
          /// <summary>
          /// Set only by Cancel. DownloadFile checks it after copying, so a cancelled update
          /// download skips signature checks and leaves DownloadedFilePath unset.
          /// </summary>
          private bool cancelled;

          private string sourceLocation;

          /// <summary>
          /// Created lazily on the first File-mode download, then reused, so repeated downloads in
          /// File mode overwrite the same temporary file.
          /// </summary>
          private string tempFilePath;

          private Exception error;

          /// <summary>
          /// Holds the MemoryStream's underlying array, which can be longer than the data;
          /// bufferLength is the count of valid bytes.
          /// </summary>
          private byte[] buffer;

          private int bufferLength;

          private ScaleMode mode;

          private string userName;

          private string password;

          private string domain;

          private Guid applicationId;

          private string publicKey;

          /// <summary>
          /// Empty means the system temp path is used when building update file paths.
          /// </summary>
          private string tempDirectory = string.Empty;

          /// <summary>
          /// Non-null only in Update mode, as a copy of the caller's list. Several members use its
          /// nullness to tell Update mode from the other modes.
          /// </summary>
          private IList<UpdateInformation> updates;

          /// <summary>
          /// The ref parameters let the callback rewrite a single file's counts into overall counts
          /// before the event is raised.
          /// </summary>
          private delegate void ProgressCallback(ref long downloaded, ref long total);

          private ProgressCallback progressCallback;

          public event EventHandler<DownloadProgressEventArgs> DownloadProgress;

          /// <summary>
          /// Update mode needs an application id, a non-empty public key and a non-empty update
          /// list, or it throws. In Update mode sourceLocation is dropped, while in the other modes
          /// publicKey and updates are ignored. An application id, when given, is kept in every
          /// mode.
          /// </summary>
          protected UpdateDownloader2(string userName, string password, string domain, ScaleMode mode, Guid? applicationId, 
            string publicKey, string sourceLocation, IList<UpdateInformation> updates)
          {
               switch (mode)
               {
                    case ScaleMode.File:
                    case ScaleMode.Memory:
                    case ScaleMode.Update:
                         break;
                    default:
                         // Any ScaleMode value outside File, Memory and Update, such as an
                         // undefined cast integer, is rejected here.
                         throw new InvalidEnumArgumentException(ResourceStrings.GetString("", 60172), (int)mode, typeof(ScaleMode));
               }

               if (mode == ScaleMode.Update && 
                    (!applicationId.HasValue || string.IsNullOrEmpty(publicKey) || 
                     updates == null || updates.Count == 0))
               {
                    throw new InvalidOperationException(Resources.dah);
               }

               if (mode == ScaleMode.Update)
               {
                    this.publicKey = publicKey;
                    this.updates = new List<UpdateInformation>(updates);
               }
               else
               {
                    this.sourceLocation = sourceLocation;
               }
               if (applicationId.HasValue)
               {
                    this.applicationId = applicationId.Value;
               }
               this.userName = userName;
               this.password = password;
               this.domain = domain;
               this.mode = mode;
          }

          public Exception Error
          {
               get
               {
                    return error;
               }
          }

          /// <summary>
          /// Only valid outside Update mode; reading it when an update list is present throws.
          /// </summary>
          public string? SourceLocation
          {
               get
               {
                    if (updates != null)
                    {
                         throw new InvalidOperationException(Resources.dal);
                    }

                    return sourceLocation;
               }
          }

          public string UserName
          {
               get
               {
                    return userName;
               }
          }

          public string Password
          {
               get
               {
                    return password;
               }
          }

          public string Domain
          {
               get
               {
                    return domain;
               }
          }

          public Guid ApplicationId
          {
               get
               {
                    return applicationId;
               }
          }

          public ScaleMode Mode
          {
               get
               {
                    return mode;
               }
          }

          public bool IsCancelled
          {
               get
               {
                    return cancelled;
               }
          }

          /// <summary>
          /// True if Error, or any exception in its InnerException chain, is judged fatal by
          /// IsFatalException.
          /// </summary>
          public bool HasFatalError
          {
               get
               {
                    return ContainsFatalException(error);
               }
          }

          /// <summary>
          /// Null, or the same value, is ignored. Update paths are rebuilt from this field on every
          /// call, so it must be set before Download to take effect.
          /// </summary>
          internal string TempDirectory
          {
               set
               {
                    if (value == tempDirectory || value == null)
                    {
                         return;
                    }

                    tempDirectory = value;
               }
          }

          /// <summary>
          /// File mode returns the one lazy temp file. Update mode needs an update and derives a
          /// path from tempDirectory plus the update's id and version. Memory mode has no file and
          /// gets an empty string.
          /// </summary>
          private string GetTargetFilePath(UpdateInformation? update)
          {
               switch (mode)
               {
                    case ScaleMode.File:
                         if (tempFilePath == null)
                         {
                              tempFilePath = Path.GetTempFileName();
                         }

                         return tempFilePath;
                    case ScaleMode.Update:
                         if (update == null)
                         {
                              throw new ArgumentNullException(ResourceStrings.GetString("", 58488));
                         }
                         return BuildTempFilePath(tempDirectory, update.ApplicationId, update.Version);
                    case ScaleMode.Memory:
                         return string.Empty;
                    default:
                         return string.Empty;
               }
          }

          /// <summary>
          /// An empty directory falls back to Path.GetTempPath(). The file name is formatted with
          /// the invariant culture, so the same id and version always map to the same path, which
          /// lets a later run find and resume or reuse the file.
          /// </summary>
          internal static string BuildTempFilePath(string directory, Guid updateGuid, Version version)
          {
               return Path.Combine(
                    string.IsNullOrEmpty(directory) ? 
                         Path.GetTempPath() : directory, 
                         string.Format(
                              CultureInfo.InvariantCulture, 
                              ResourceStrings.GetString("", 60408), updateGuid, version));
          }

          /// <summary>
          /// Credentials exist only when a user name is set; a password or domain given without a
          /// user name is ignored.
          /// </summary>
          protected ICredentials? GetCredentials()
          {
               if (!string.IsNullOrEmpty(userName))
               {
                    return new NetworkCredential(userName, password, domain);
               }
               else
               {
                    return null;
               }
          }

          /// <summary>
          /// In Update mode, every package must be cached for true, and the first miss returns
          /// false. The constructor forbids an empty list here. Otherwise the single SourceLocation
          /// is checked.
          /// </summary>
          public bool AreFilesCached()
          {
               if (updates != null)
               {
                    foreach (UpdateInformation update in updates)
                    {
                         if (!IsFileCached(update.PackageLocation))
                         {
                              return false;
                         }
                    }
                    return true;
               }

               return IsFileCached(SourceLocation);
          }

          [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
          protected virtual bool IsFileCached(string location)
          {
               return false;
          }

          /// <summary>
          /// The overall total starts as the sum of the declared FileSize values. For example,
          /// packages of 100 and 200 give 300. If the first package's transport then reports a
          /// total of 120, totalSize becomes 320. A raw 50 bytes is shown as 50 of 320. After that
          /// file, bytesDone grows by 120, so a raw 10 bytes on the second package is shown as 130.
          /// </summary>
          public void Download()
          {
               if (updates != null)
               {
                    var totalSize = 0L;
                    foreach (UpdateInformation update in updates)
                    {
                         totalSize += update.FileSize;
                    }

                    var bytesDone = 0L;
                    // Shared across all packages: decided once, on the first callback of the whole
                    // call. If that callback reports -1, every later event for every package
                    // reports -1 as the total.
                    bool? sizeUnknown = null;

                    foreach (UpdateInformation update in updates)
                    {
                         var sizeReported = false;
                         try
                         {
                              var reportedSize = 0L;
                              // The closure captures this iteration's update, sizeReported and
                              // reportedSize, so each package corrects the total only once, on its
                              // own first callback.
                              progressCallback = delegate(ref long downloaded, ref long total)
                              {
                                   if (!sizeReported)
                                   {
                                        if (total > 0)
                                        {
                                             // Only a positive reported size replaces the declared
                                             // FileSize in the total. Still, reportedSize keeps
                                             // whatever was reported and is what bytesDone later
                                             // advances by.
                                             totalSize += total - update.FileSize;
                                        }
                                        sizeReported = true;
                                        reportedSize = total;
                                   }

                                   if (!sizeUnknown.HasValue)
                                   {
                                        if (total == -1L)
                                        {
                                             sizeUnknown = true;
                                        }
                                        else
                                        {
                                             sizeUnknown = false;
                                        }
                                   }
                                   if (sizeUnknown.Value)
                                   {
                                        total = -1L;
                                   }
                                   else
                                   {
                                        total = totalSize;
                                   }

                                   downloaded = bytesDone + downloaded;
                              };

                              DownloadFile(update.PackageLocation, update);

                              // DownloadFile stores failures in Error instead of throwing, so this
                              // check stops the remaining packages after the first failure.
                              if (Error != null)
                              {
                                   break;
                              }

                              if (sizeReported)
                              {
                                   bytesDone += reportedSize;
                              }
                              else
                              {
                                   // With no progress callback at all, the declared FileSize
                                   // stands in for the bytes done.
                                   bytesDone += update.FileSize;
                              }
                         }
                         finally
                         {
                              // Clearing the callback stops a later RaiseProgress call from being
                              // rewritten with this package's stale offsets.
                              progressCallback = null;
                         }
                    }
               }
               else
               {
                    // With no update list there is no callback, so the raw counts from
                    // RaiseProgress reach the event unchanged.
                    DownloadFile(SourceLocation, null);
               }
          }

          /// <summary>
          /// The callback, when set, may change both values before the event is built from them.
          /// </summary>
          protected void RaiseProgress(long bytesDownloaded, long totalBytes)
          {
               if (progressCallback != null)
               {
                    progressCallback(ref bytesDownloaded, ref totalBytes);
               }

               OnDownloadProgress(new DownloadProgressEventArgs(bytesDownloaded, totalBytes));
          }

          /// <summary>
          /// Any exception thrown here, including failed signature checks, is caught at the bottom
          /// and recorded through HandleError rather than propagated.
          /// </summary>
          private void DownloadFile(string location, UpdateInformation? update)
          {
               try
               {
                    Stream? stream = null;
                    long length = 0;
                    try
                    {
                         switch (mode)
                         {
                              case ScaleMode.File:
                                   stream = File.Open(
                                        GetTargetFilePath(null), FileMode.Create, 
                                        FileAccess.Write, FileShare.Read);
                                   break;
                              case ScaleMode.Memory:
                                   stream = new MemoryStream();
                                   break;
                              case ScaleMode.Update:
                                   // An existing file from an earlier run is first checked as it
                                   // stands. If its signature already verifies, it is used without
                                   // any transfer.
                                   if (File.Exists(GetTargetFilePath(update)))
                                   {
                                        Exception? verifyError;
                                        var verified = SignatureVerifier.TryVerifyFile(GetTargetFilePath(update), update!.Signature, publicKey, applicationId, out verifyError);
                                        if (verified)
                                        {
                                             update.DownloadedFilePath = GetTargetFilePath(update);
                                             return;
                                        }
                                        // XmlSyntaxException here comes from parsing the public
                                        // key XML, which no re-download can cure, so it becomes a
                                        // ValidationException instead of a retry.
                                        if (verifyError is XmlSyntaxException)
                                        {
                                             throw new ValidationException(
                                                  string.Format(
                                                       CultureInfo.CurrentCulture,
                                                       Resources.czj, verifyError));
                                        }
                                        var resumed = false;

                                        // Append mode puts the write position at the end, and the
                                        // current length is passed as the offset, so the transfer
                                        // asks only for the missing tail.
                                        using (var partialFile = File.Open(GetTargetFilePath(update), FileMode.Append, 
                                             FileAccess.Write, FileShare.Read))
                                        {
                                             try
                                             {
                                                  CopyContent(location, partialFile, 
                                                       partialFile.Length);
                                                  resumed = true;
                                             }
                                             catch (NotSupportedException)
                                             {
                                             }
                                        }

                                        if (IsCancelled)
                                        {
                                             return;
                                        }

                                        // A resumed file that still fails verification falls
                                        // through and is truncated and downloaded again from the
                                        // start.
                                        if (resumed && SignatureVerifier.VerifySignature(GetTargetFilePath(update), update.Signature, publicKey))
                                        {
                                             update.DownloadedFilePath = GetTargetFilePath(update);
                                             return;
                                        }

                                        // FileMode.Create truncates the partial file, so the full
                                        // download starts from an empty file.
                                        stream = File.Open(GetTargetFilePath(update), FileMode.Create, 
                                             FileAccess.Write, FileShare.Read);
                                   }
                                   else
                                   {
                                        stream = File.Open(GetTargetFilePath(update), FileMode.Create, 
                                             FileAccess.Write, FileShare.Read);
                                   }
                                   break;
                         }

                         // The base CopyContent writes nothing and returns 0, so a real transfer
                         // depends on a derived override.
                         length = CopyContent(location, stream, 0);

                         if (mode == ScaleMode.Update && update != null)
                         {
                              // The stream is closed before verification so all written bytes are
                              // on disk when the file is hashed. Closing it again in the finally
                              // below has no further effect.
                              stream.Close();

                              if (IsCancelled)
                              {
                                   return;
                              }

                              if (!SignatureVerifier.VerifySignature(GetTargetFilePath(update), update.Signature, publicKey))
                              {
                                   // Wrapped by HandleError into a DownloadException, so Error
                                   // reports the bad signature, and DownloadedFilePath stays
                                   // unset.
                                   throw new System.Security.Cryptography.CryptographicException();
                              }

                              update.DownloadedFilePath = GetTargetFilePath(update);
                         }
                    }
                    finally
                    {
                         if (stream != null)
                         {
                              if (mode == ScaleMode.Memory)
                              {
                                   // This runs even when the copy throws. In that case length is
                                   // still 0, so GetStream then gives an empty stream.
                                   buffer = ((MemoryStream)stream).GetBuffer();
                                   bufferLength = (int)length;
                              }

                              stream.Close();
                         }
                    }
               }
               catch (Exception ex)
               {
                    HandleError(ex);
               }
          }

          [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1")]
          protected virtual long CopyContent(
            string location, Stream target, long offset)
          {
               // Expected to return the number of bytes written, which Memory mode uses as the
               // valid buffer length.
               return 0;
          }

          /// <summary>
          /// Only raises the flag; an ongoing CopyContent is not interrupted by this base version.
          /// </summary>
          public virtual void Cancel()
          {
               cancelled = true;
          }

          /// <summary>
          /// Usable only in Memory mode after a download has stored a buffer. Each call returns a
          /// new stream over the first bufferLength bytes, positioned at the start.
          /// </summary>
          public Stream GetStream()
          {
               if (mode != ScaleMode.Memory)
               {
                    throw new InvalidOperationException(Resources.dao);
               }

               if (buffer == null)
               {
                    throw new InvalidOperationException(Resources.dan);
               }
               return new MemoryStream(buffer, 0, bufferLength);
          }

          [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
          [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "3")]
          public static UpdateDownloader2 Create(UpdateController controller, string userName, string password, string domain, 
            bool httpOption, ScaleMode mode, IWebProxy? proxy, string sourceLocation, 
            IList<UpdateInformation>? updates)
          {
               var scheme = GetScheme(mode, sourceLocation, updates);
               switch (scheme)
               {
                    case string protocol when !Uri.CheckSchemeName(protocol):
                         break;
                    case string protocol when protocol == Uri.UriSchemeHttp || protocol == Uri.UriSchemeFtp 
                            || protocol == Uri.UriSchemeHttps:
                         if (!controller.DisableLannoRexServerChecks && UrlProbeCache.TryProbeAndCache(
                              string.IsNullOrEmpty(sourceLocation) ? updates![0].PackageLocation : sourceLocation, proxy))
                         {
                              return new UpdateDownloader3(controller, userName, password, domain, mode, proxy, sourceLocation, updates);
                         }
                         else
                         {
                              return new HttpDownloader(controller, userName, password, domain, httpOption, mode, proxy, sourceLocation, updates);
                         }
                    case string protocol when protocol == Uri.UriSchemeFile:
                         return new UpdateDownloader(userName, password, domain, mode, controller.ApplicationId, 
                              controller.PublicKeyToken, sourceLocation, updates);
               }

               throw new ArgumentException(Resources.dad);
          }

          private static string GetScheme(ScaleMode mode, string sourceLocation, IList<UpdateInformation> updates)
          {
               // Only the first package is inspected, so all updates are assumed to share its
               // scheme. A null location becomes an empty string, which Uri rejects.
               var location = mode == ScaleMode.Update ? (updates != null && updates.Count > 0 ? updates[0].PackageLocation : null) : sourceLocation;

               try
               {
                    // Only absolute URIs parse. A local path such as C:\pkg.msi yields the file
                    // scheme, while a relative path throws and is reported as an
                    // ArgumentException.
                    var uri = new Uri(location ?? string.Empty);
                    return uri.Scheme;
               }
               catch (UriFormatException ex)
               {
                    throw new ArgumentException(Resources.dac, ex);
               }
          }

          private void OnDownloadProgress(DownloadProgressEventArgs args)
          {
               if (DownloadProgress != null)
               {
                    DownloadProgress(this, args);
               }
          }

          protected void HandleError(Exception exception)
          {
               SetError(exception, Resources.cxu);
          }

          /// <summary>
          /// An existing DownloadException is kept as is; anything else is wrapped with the given
          /// message. Each call replaces any earlier error.
          /// </summary>
          protected void SetError(Exception exception, string message)
          {
               if (exception is DownloadException)
               {
                    error = exception;
                    return;
               }
               else
               {
                    error = new DownloadException(message, exception);
               }
          }

          /// <summary>
          /// Checks the innermost exception first, then each outer one. For a DownloadException
          /// wrapping an IOException, IsFatalException sees the IOException, then the
          /// DownloadException, and any true makes the whole chain fatal.
          /// </summary>
          private bool ContainsFatalException(Exception exception)
          {
               if (exception == null)
               {
                    return false;
               }
               if (ContainsFatalException(exception.InnerException!))
               {
                    return true;
               }
               else
               {
                    return IsFatalException(exception);
               }
          }

          [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
          protected virtual bool IsFatalException(Exception exception)
          {
               return false;
          }
     }
}
