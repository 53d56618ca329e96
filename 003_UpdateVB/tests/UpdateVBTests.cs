/*
 * Exercises the UpdateVB checks, download and run against a local HTTP server that is started for
 * each test instance. The constructor picks a free loopback port, serves a fixed version text and
 * a fake update program, and deletes files left by earlier runs. The download tests poll with
 * WaitFor because they read the success flag after the call returns. The failure test catches the
 * expected error message box with a WinForms timer and reads its text by reflection.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Xunit;

public class UpdateVBTests : IDisposable
{
    static readonly string Folder = AppDomain.CurrentDomain.BaseDirectory;
    readonly HttpListener listener = new HttpListener();
    readonly string url;
    readonly UpdateVB.UpdateVB updater = new UpdateVB.UpdateVB();

    // A web server on 127.0.0.1 serving version.txt ("2.0") and update.exe (FakeUpdate.exe, which leaves update.ran beside itself).
    public UpdateVBTests()
    {
        // Port 0 makes the OS assign a free port, which is read and then released so HttpListener
        // can bind it.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        url = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
        probe.Stop();
        listener.Prefixes.Add(url);
        listener.Start();
        // Handles requests one at a time on a pool thread while the listener is open; Dispose
        // closes the listener.
        Task.Run(() =>
        {
            while (listener.IsListening)
            {
                var context = listener.GetContext();
                var path = context.Request.Url.AbsolutePath;
                // Any other path gets a 404 with an empty body.
                var body = path == "/version.txt" ? Encoding.UTF8.GetBytes("2.0")
                    : path == "/update.exe" ? File.ReadAllBytes(Path.Combine(Folder, "FakeUpdate.exe")) : null;
                if (body == null)
                    context.Response.StatusCode = 404;
                else
                    context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            }
        });
        // Clears the outputs of earlier runs so the assertions see only this test's files;
        // File.Delete does nothing when a file is absent.
        File.Delete(Path.Combine(Folder, "update.exe"));
        File.Delete(Path.Combine(Folder, "update.ran"));
    }

    public void Dispose() => listener.Close();

    static bool WaitFor(Func<bool> condition)
    {
        // Checks up to 200 times, 100 ms apart (about 20 s), and returns a final check so a
        // condition that became true on the last sleep still passes.
        for (int waited = 0; waited < 200 && !condition(); waited++)
            Thread.Sleep(100);
        return condition();
    }

    [Fact]
    public void CheckInternetFollowsNetworkAvailability()
    {
        updater.checkinternet();
        Assert.Equal(new Microsoft.VisualBasic.Devices.Network().IsAvailable, updater.internet);
    }

    [Fact]
    public void CheckVersionComparesWithVersionText()
    {
        // The server answers "2.0", so "1.0" counts as older and "2.0" as current.
        updater.checkversion(url + "version.txt", "1.0");
        Assert.True(updater.updateavailable);
        updater.checkversion(url + "version.txt", "2.0");
        Assert.False(updater.updateavailable);
    }

    [Fact]
    public void CheckVersionLeavesUpdateAvailableForEmptyVersionOrUnreachableFile()
    {
        updater.checkversion(url + "version.txt", "1.0");
        // The earlier true result must survive both an empty current version and a 404 version
        // file.
        updater.checkversion(url + "version.txt", "");
        Assert.True(updater.updateavailable);
        updater.checkversion(url + "missing.txt", "2.0");
        Assert.True(updater.updateavailable);
    }

    [Fact]
    public void DownloadUpdateSucceedsAndRunUpdateRunsIt()
    {
        updater.downloadupdate(url + "update.exe");
        Assert.True(WaitFor(() => updater.downloadsuccess));
        updater.runupdate();
        Assert.True(WaitFor(() => File.Exists(Path.Combine(Folder, "update.ran"))));
    }

    [Fact]
    public void FailedDownloadIsNoSuccessAndRunUpdateReportsIt()
    {
        updater.downloadupdate(url + "missing.exe");
        // A fixed wait, since a failed download gives no flag change to poll for.
        Thread.Sleep(7000);
        Assert.False(updater.downloadsuccess);
        string text = null;
        // The timer ticks while runupdate shows its message box, copies the private msgbox_text
        // field and closes the box so runupdate can return.
        var closer = new System.Windows.Forms.Timer { Interval = 100 };
        closer.Tick += (sender, e) =>
        {
            foreach (var box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
            {
                text = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
                box.Close();
            }
        };
        closer.Start();
        updater.runupdate();
        closer.Dispose();
        Assert.Equal("Error downloading the file - make sure administrative priveleges are given!", text);
    }
}
