/*
 * Checks network availability, compares a local version string with one downloaded to version.txt
 * beside the application, and downloads and launches update.exe from the same directory. Results
 * are reported only through the three public flags, so callers read them after each call.
 * downloadupdate returns before the transfer ends and downloadsuccess is set later from the
 * completion callback, so runupdate finds update.exe only once that callback has run.
 */
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Runtime.CompilerServices;
using System.Threading;
using Microsoft.VisualBasic;
using global::UpdateVB.My;

namespace UpdateVB
{
    public class UpdateVB
    {
        /// <summary>
        /// Set only by checkinternet; it is not consulted by the other methods.
        /// </summary>
        public bool internet;
        /// <summary>
        /// Left unchanged when the version argument is empty, when version.txt is missing or when
        /// an exception is swallowed.
        /// </summary>
        public bool updateavailable;
        public bool downloadsuccess;

        public UpdateVB()
        {
            internet = false;
            updateavailable = false;
            downloadsuccess = false;
        }

        public void checkinternet()
        {
            if (My.MyProject.Computer.Network.IsAvailable)
                internet = true;
            else
                internet = false;
        }

        /// <summary>
        /// An existing version.txt is deleted and the method re-enters itself, so the download
        /// always writes a fresh file; the outer call then returns so the comparison runs only
        /// once.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoOptimization | MethodImplOptions.NoInlining)]
        public void checkversion(string location, string version)
        {
            try
            {
                if (My.MyProject.Computer.FileSystem.FileExists(My.MyProject.Application.Info.DirectoryPath + "/version.txt"))
                {
                    My.MyProject.Computer.FileSystem.DeleteFile(My.MyProject.Application.Info.DirectoryPath + "/version.txt");
                    this.checkversion(location, version);
                    return;
                }
                else
                {
                    My.MyProject.Computer.Network.DownloadFile(location, My.MyProject.Application.Info.DirectoryPath + "/version.txt");
                }
                // An empty version skips the comparison.
                if (Operators.CompareString(version, "", false) == 0)
                {
                }
                else if (My.MyProject.Computer.FileSystem.FileExists(My.MyProject.Application.Info.DirectoryPath + "/version.txt"))
                {
                    string text;
                    using (StreamReader r = new StreamReader(My.MyProject.Application.Info.DirectoryPath + "/version.txt"))
                    {
                        text = r.ReadToEnd();
                    }
                    // Whitespace is trimmed from the file text only, so a file holding "1.2" plus
                    // a line break matches version "1.2" and sets updateavailable to false.
                    if (Operators.CompareString(version, text.Trim(), false) == 0)
                        this.updateavailable = false;
                    else
                        this.updateavailable = true;
                }
                else
                {
                    Interaction.MsgBox("Version check not completed!;File not downloaded!", MsgBoxStyle.OkOnly, null);
                }
            }
            catch (Exception ex)
            {
                // Any download or file error is recorded and cleared at once, leaving every flag
                // as it was.
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }

        [MethodImpl(MethodImplOptions.NoOptimization | MethodImplOptions.NoInlining)]
        public void runupdate()
        {
            if (My.MyProject.Computer.FileSystem.FileExists(My.MyProject.Application.Info.DirectoryPath + "/update.exe"))
            {
                // Wait is false, so the call returns without waiting for update.exe to exit.
                Interaction.Shell(My.MyProject.Application.Info.DirectoryPath + "/update.exe", AppWinStyle.MinimizedFocus, false, -1);
            }
            else
            {
                Interaction.MsgBox("Error downloading the file - make sure administrative priveleges are given!", MsgBoxStyle.OkOnly, null);
            }
        }

        /// <summary>
        /// Deletes any old update.exe and re-enters itself, then starts an asynchronous download
        /// that returns at once.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoOptimization | MethodImplOptions.NoInlining)]
        public void downloadupdate(string location)
        {
            if (My.MyProject.Computer.FileSystem.FileExists(My.MyProject.Application.Info.DirectoryPath + "/update.exe"))
            {
                My.MyProject.Computer.FileSystem.DeleteFile(My.MyProject.Application.Info.DirectoryPath + "/update.exe");
                this.downloadupdate(location);
            }
            else
            {
                var Cli = new WebClient();
                Cli.DownloadProgressChanged += progress_change;
                Cli.DownloadFileCompleted += delegate (object sender, System.ComponentModel.AsyncCompletedEventArgs e)
                {
                    // A failed transfer removes the partial file, so progress_done finds nothing
                    // and reports failure.
                    if (e.Error != null)
                        File.Delete(My.MyProject.Application.Info.DirectoryPath + "/update.exe");
                    this.progress_done();
                };
                Cli.DownloadFileAsync(new Uri(location), My.MyProject.Application.Info.DirectoryPath + "/update.exe");
            }
        }

        public void progress_change(object sender, DownloadProgressChangedEventArgs e)
        {
            string progress;
            progress = Conversions.ToString(e.ProgressPercentage);
        }

        /// <summary>
        /// Runs from the download completion callback, waits five seconds and then sets
        /// downloadsuccess from whether update.exe exists.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoOptimization | MethodImplOptions.NoInlining)]
        public void progress_done()
        {
            var fileinfo = My.MyProject.Computer.FileSystem.GetFileInfo(My.MyProject.Application.Info.DirectoryPath + "/update.exe");
            Thread.Sleep(5000);
            if (fileinfo.Exists)
            {
                this.downloadsuccess = true;
            }
            else
            {
                this.downloadsuccess = false;
            }
        }
    } // end of class
} // end of namespace
