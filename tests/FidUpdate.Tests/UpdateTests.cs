/*
 * Checks the FidUpdate.exe updater by running it under Mono in a fresh temp folder, once per test.
 * The constructor creates the folder and copies the updater into it, and Dispose deletes it. Each
 * test writes small shell scripts with Script, runs the updater on one with RunUpdater, then
 * checks the files left behind and whether a started.txt mark appeared.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

namespace FidUpdate.Tests;

/// <summary>Runs the real FidUpdate.exe under Mono, in a folder laid out as the main program leaves it.</summary>
public class UpdateTests : IDisposable
{
    /// <summary>
    /// A new GUID per test instance gives each test its own folder, so no two tests share files.
    /// </summary>
    private readonly string dir = Path.Combine(Path.GetTempPath(), "fidupd-" + Guid.NewGuid().ToString("N"));

    public UpdateTests()
    {
        Directory.CreateDirectory(dir);
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FidUpdate.exe"), Path.Combine(dir, "FidUpdate.exe"));
    }

    public void Dispose() => Directory.Delete(dir, true);

    // A tiny program: a shell script that writes its mark into started.txt when it runs.
    private string Script(string name, string mark)
    {
        string path = Path.Combine(dir, name);
        // The script writes beside itself via dirname "$0", so the mark lands in this folder
        // whatever the working directory.
        File.WriteAllText(path, "#!/bin/sh\necho " + mark + " > \"$(dirname \"$0\")/started.txt\"\n");
        // Waiting for chmod means the script is executable before the updater tries to start it.
        Process.Start("chmod", "+x \"" + path + "\"")!.WaitForExit();
        return path;
    }

    private void RunUpdater(string programFile)
    {
        var psi = new ProcessStartInfo("mono", "FidUpdate.exe " + programFile) { WorkingDirectory = dir, UseShellExecute = false };
        psi.EnvironmentVariables["MONO_IOMAP"] = "all";
        using var p = Process.Start(psi)!;
        // The 60-second limit makes a hung updater fail the test instead of blocking the run.
        Assert.True(p.WaitForExit(60000), "FidUpdate did not end");
        Assert.Equal(0, p.ExitCode);
    }

    [Fact]
    public void UpdateReplacesProgramKeepsOldAndStartsNew()
    {
        string prog = Script("prog", "old");
        string oldText = File.ReadAllText(prog);
        string upd = Script("ifid.upd", "new");
        string updText = File.ReadAllText(upd);
        File.WriteAllText(Path.Combine(dir, "ifid.old"), "an older backup");

        RunUpdater("prog");

        // The earlier "an older backup" text must be overwritten by the replaced program.
        Assert.Equal(oldText, File.ReadAllText(Path.Combine(dir, "ifid.old")));
        Assert.Equal(updText, File.ReadAllText(prog));
        Assert.False(File.Exists(upd));
        string started = Path.Combine(dir, "started.txt");
        // The new program starts asynchronously, so this polls up to 100 × 100 ms = 10 s.
        for (int i = 0; i < 100 && !File.Exists(started); i++) Thread.Sleep(100);
        Assert.Equal("new", File.ReadAllText(started).Trim());
    }

    [Fact]
    public void WithoutUpdateNothingChanges()
    {
        string prog = Script("prog", "old");
        string oldText = File.ReadAllText(prog);

        RunUpdater("prog");

        Assert.Equal(oldText, File.ReadAllText(prog));
        Assert.False(File.Exists(Path.Combine(dir, "ifid.old")));
        // Half a second gives any program started by mistake time to write its mark.
        Thread.Sleep(500);
        Assert.False(File.Exists(Path.Combine(dir, "started.txt")));
    }
}
