using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

/// <summary>
/// The built launcher, started as its users start it, in a copy of its install folder.
/// </summary>
public class LauncherTests : StandIns
{
    public LauncherTests()
    {
        foreach (Process tool in Tools()) tool.Kill();
        foreach (string file in Directory.GetFiles(Environment.GetEnvironmentVariable("INSTALL_DIR")))
            File.Copy(file, Path.Combine(dir, Path.GetFileName(file)));
    }

    void RunLauncher()
    {
        using (Process launcher = Process.Start(new ProcessStartInfo("mono", "Launcher.exe") { WorkingDirectory = dir, UseShellExecute = false }))
        {
            Assert.True(launcher.WaitForExit(60000));
        }
    }

    [Fact]
    public void LauncherStartsTheToolOnceAndDeletesOldFiles()
    {
        File.WriteAllText(Installed("appinfo.dll.old"), "old");

        RunLauncher();
        Assert.False(File.Exists(Installed("appinfo.dll.old")));
        Assert.Single(Tools());

        RunLauncher();
        Assert.Single(Tools());
    }

    /// <summary>
    /// The update of the updater takes itself off the server; the restarted launcher then meets a
    /// tool update whose second file is missing on the server.
    /// </summary>
    [Fact]
    public void UpdaterUpdateRestartsLauncherWhichRefusesUpdateWithMissingFile()
    {
        Publish("UpdaterInfo.dat", "99.0.0.0", Item("updater.txt", "copy", "new"), new updatelibrary.Data.UpdateFileInfo("UpdaterInfo.dat", "", UpdateDir, "delete file", "", ""));
        Publish("UpdateInfo.dat", "1.47.0.0", Item("tool.txt", "copy", "new"), Item("missing.txt", "copy"));

        RunLauncher();
        Assert.True(File.Exists(Installed("updater.txt")));
        Assert.False(File.Exists(Path.Combine(UpdateDir, "UpdaterInfo.dat")));

        Assert.Contains("Update Fehler", WaitForMail("ConfigTool"));
        Assert.False(File.Exists(Installed("tool.txt")));
    }

    /// <summary>
    /// The tool runs before the launcher starts. Yes on the restart prompt, pressed through xdotool,
    /// still restarts the launcher, which deletes the .old file that the update put in its folder.
    /// </summary>
    [Fact]
    public void YesRestartsTheLauncherWhenTheToolWasAlreadyRunning()
    {
        RunLauncher();
        Publish("UpdateInfo.dat", "1.47.0.0", Item("marker.old", "copy", "new"), new updatelibrary.Data.UpdateFileInfo("UpdateInfo.dat", "", UpdateDir, "delete file", "", ""));

        using (Process yes = Process.Start("xdotool", "search --sync --onlyvisible --name \"^The updates were successfully installed$\" sleep 1 windowfocus key Return"))
        {
            RunLauncher();
            Assert.True(yes.WaitForExit(10000));
        }
        for (int i = 0; i < 300 && File.Exists(Installed("marker.old")); i++) Thread.Sleep(100);
        Assert.False(File.Exists(Installed("marker.old")));
    }
}
