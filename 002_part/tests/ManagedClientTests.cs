/*
 * Runs ManagedClient.exe under mono and checks for exit code 0 and the expected output: both
 * arguments prefixed by the server, and a value changed from 10 to 20 and then read back.
 */
using System;
using System.Diagnostics;
using Xunit;

public class ManagedClientTests
{
    [Fact]
    public void ServerWritesBackAndNativeSideReadsTheManagedValue()
    {
        var start = new ProcessStartInfo("mono", "ManagedClient.exe")
        {
            WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
            RedirectStandardOutput = true,
            UseShellExecute = false
        };
        using (var client = Process.Start(start))
        {
            // Reading to the end before WaitForExit keeps a full output pipe from blocking the
            // child.
            string output = client.StandardOutput.ReadToEnd();
            client.WaitForExit();
            Assert.Equal(0, client.ExitCode);
            Assert.Contains("Param1: Changed by the server: Original String from Managed Client " +
                "Param2: Changed by the server: Original Structure from Managed Client", output);
            Assert.Contains("ManagedMethod: 10", output);
            Assert.Contains("changed to: 20", output);
            Assert.Contains("MyNonCOMMethod: read back 20", output);
        }
    }
}
