/*
 * Fetches a contribution's archive into the indexer's staging folder and records the resulting
 * file on the contribution. The contribution overload builds the target path, reuses an existing
 * file that is large enough, and otherwise calls the Uri overload. That overload copies local file
 * URLs directly and streams HTTP responses to disk, decoding Brotli when the server reports it. It
 * also stores the progress control in a field that the progress callbacks read. Each layer wraps
 * failures in a new exception whose message includes the URL.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Threading;
using System.Windows.Forms;
using BrotliSharpLib;
using Visual.Micro.ContentAPI.contributions.ui;
using Visual.Micro.TorneZaAPI;
using Application = System.Windows.Forms.Application;

namespace Visual.Micro.ContentAPI.contributions.packages
{
    public class DownloadableContributionsDownloader
    {
        /// <summary>
        /// Source of the staging folder and application object exposed below; set once in the
        /// constructor.
        /// </summary>
        private MicroComponentsIndexerBase _indexer;
        public MCUApplication mcuApp { get { return _indexer.mcuApp; } }
        public DirectoryInfo stagingFolder { get { return _indexer.stagingFolder; } }

        /// <summary>
        /// Shared state: set by the Uri download overload and read by both progress callbacks,
        /// which do nothing while it is null.
        /// </summary>
        private DownloadManagerUIListItem oProgressControl = null;

        public DownloadableContributionsDownloader(MicroComponentsIndexerBase indexer)
        {
            _indexer = indexer;
        }

        public FileInfo download(DownloadableContribution contribution, object progress, string statusText)
        {
            try
            {
                
                var url = new Uri(contribution.url);
                // The archive lands directly in the staging folder under the contribution's
                // archive name, so a second call for the same contribution targets the same file.
                var tmpFile = new FileInfo(stagingFolder.FullName + System.IO.Path.DirectorySeparatorChar + contribution.GetArchiveName());
                if (!Directory.Exists(stagingFolder.FullName))
                    Directory.CreateDirectory(stagingFolder.FullName);

                // A complete earlier download is reused. For example, with iSize 1000, a 600-byte
                // file is fetched again, while a 1000-byte file is kept as it is.
                if (!tmpFile.Exists || tmpFile.Length < contribution.iSize)
                {
                    try
                    {
                        download(url, tmpFile, progress, statusText);
                    }
                    catch (Exception ex)
                    {
                        // Adds the URL to the message. The outer catch below prefixes the URL once
                        // more.
                        throw new Exception(url +Environment.NewLine + ex.Message, ex);
                    }
                }
                // Runs whether the file was just fetched or reused, so the contribution always
                // points at the staged file on success.
                contribution.setDownloaded(true);
                contribution.setDownloadedFile(tmpFile);

                return tmpFile;
            }
            catch (Exception ex)
            {
                // Falls back to placeholder text so the message still has a first line when the
                // url is null or empty.
                string url = contribution.url;
                if(string.IsNullOrEmpty(url))
                    url = "Undefined or empty url";
                throw new Exception(url + Environment.NewLine + ex.Message, ex);
            }
        }

        public void download(Uri url, FileInfo tmpFile, object progress, string statusText)
        {
            try
            {
                // A null progress casts to null. Any other non-matching type throws, the exception
                // is ignored, and the field keeps whatever value it held before.
                oProgressControl = (DownloadManagerUIListItem) progress;
            }
            catch
            {
            }
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                // Pumps pending window messages so the wait cursor shows before the blocking
                // transfer starts.
                Application.DoEvents();
                
                // file: URLs skip HTTP entirely, and any existing target file is overwritten.
                if (url.IsFile)
                {
                    File.Copy(url.LocalPath, tmpFile.FullName, true);
                }
                else
                {
                    var webRequest =
                        (HttpWebRequest) WebRequest.Create(url);
                    // ReadWriteTimeout is in milliseconds, so 18,000,000 allows five hours per
                    // read or write on the response stream.
                    webRequest.ReadWriteTimeout = 18000000;
                    try
                    {
                        using (var remoteStream = (HttpWebResponse)webRequest.GetResponse())
                        {
                            using (var responseStream = remoteStream.GetResponseStream())
                            {
                                 // FileMode.Create truncates a partial file left by an earlier
                                 // attempt.
                                 using(var localFileStream =new FileStream(tmpFile.FullName, FileMode.Create)) 
                                {
                                    // With a "br" Content-Encoding, the body is decompressed as it
                                    // is written. Any other encoding is written to disk as
                                    // received.
                                    if(remoteStream.ContentEncoding == "br")
                                    {
                                        using (MemoryStream _tmpStreamForGzip = new MemoryStream())
                                        {
                                            using (var brotli = new BrotliStream(responseStream, System.IO.Compression.CompressionMode.Decompress)) brotli.CopyTo(localFileStream);
                                        }
                                    }
                                    else
                                    {
                                        responseStream.CopyTo(localFileStream);
                                    }                          
                                }
                            }
                        }
                    }
                    catch (WebException wex)
                    {
                        // Timeouts get their own message. Other web errors keep the exception text
                        // followed by the URL.
                        if (wex.Status == WebExceptionStatus.Timeout)
                        {
                            throw new Exception(string.Format("Request timed out. {0}",url), wex);
                        }
                        else
                        {
                            throw new Exception(string.Format("Error: {0}: {1}",
                                wex.Message,
                                url), wex);
                        }

                    }

                }
            }
            catch (Exception ex)
            {
                throw new Exception("Error downloading from " + url + "\r\n" + ex.Message);
            }
            finally
            {
            }
        }

        public void HandleDownloadComplete(object sender, AsyncCompletedEventArgs args)
        {
            // UserState must be a non-null object that a waiting thread holds with Monitor.Wait.
            // Pulse wakes one such waiter once the async transfer completes.
            lock (args.UserState)
            {
                Monitor.Pulse(args.UserState);
            }
        }


        private void UploadProgressCallback(object sender, UploadProgressChangedEventArgs e)
        {
            try
            {
                if (oProgressControl != null)
                {
                    // UserState is expected to be a string label, and the cast fails for any other
                    // type. Exceptions here are swallowed, so progress display never interrupts a
                    // transfer.
                    string status = string.Format("{0}    uploaded {1} of {2} bytes. {3} % complete...",
                        (string)e.UserState,
                        e.BytesSent,
                        e.TotalBytesToSend,
                        e.ProgressPercentage);
                    oProgressControl.ShowProgress(e.ProgressPercentage, status);
                }
            }
            catch
            {
            }
        }
        
        private void DownloadProgressCallback(object sender, DownloadProgressChangedEventArgs e)
        {
            try
            {
                if (oProgressControl != null)
                {

                    // Same as the upload callback, but reports received bytes out of the total
                    // expected.
                    string status = string.Format("{0}    downloaded{1} of {2} bytes. {3} % complete...",
                        (string)e.UserState,
                        e.BytesReceived,
                        e.TotalBytesToReceive,
                        e.ProgressPercentage);
                    oProgressControl.ShowProgress(e.ProgressPercentage, status);

                }
            }
            catch
            {
            }
        }


        protected void onProgress(ProgressBar progress)
        {
        }
    }

}
