// Checks for an update, downloads and runs it: Example.exe VERSION_URL CURRENT_VERSION UPDATE_URL
using System;
using System.Threading;

class Program
{
    static void Main(string[] args)
    {
        var updater = new UpdateVB.UpdateVB();
        updater.checkinternet();
        // Reads the version URL and the current version from the first two arguments; fewer than
        // two arguments throws here.
        updater.checkversion(args[0], args[1]);
        Console.WriteLine("internet: " + updater.internet);
        Console.WriteLine("updateavailable: " + updater.updateavailable);
        if (!updater.updateavailable)
            return;
        updater.downloadupdate(args[2]);
        // Polls every 100 ms for at most 300 tries, about 30 s, and stops as soon as the flag
        // turns true.
        for (int waited = 0; waited < 300 && !updater.downloadsuccess; waited++)
            Thread.Sleep(100);
        Console.WriteLine("downloadsuccess: " + updater.downloadsuccess);
        // Runs even when the wait ended without success.
        updater.runupdate();
    }
}
