/*
 * Drives Updater and Installationsrueckmeldung inside the test process, against the update server
 * and mailbox that StandIns empties before each test, with the per-test install folder as the
 * current directory. A test publishes an UpdateInfo.dat, runs CheckForUpdates under Answering so
 * that the prompt and any error box get clicked, and then checks the folder, frmUpdater.status()
 * or the mail.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Security.Cryptography;
using System.Linq;
using System.Text;
using updatelibrary;
using updatelibrary.UI;
using Xunit;

public class UpdaterTests : StandIns
{
    /// <summary>
    /// [InstallDir] is the current directory.
    /// </summary>
    public UpdaterTests()
    {
        // Dispose sets the starting directory back, so this holds for one test only.
        Environment.CurrentDirectory = dir;
    }

    static Updater ForTool(string processName) => new Updater
    {
        AppVersion = new Version(1, 46, 0, 0),
        PackageVersion = new Version(1, 46, 0, 0),
        ProcessName = processName,
        UpdateInfoPath = "ftp://www.updates.example/ConfigTool/Update/UpdateInfo.dat",
    };

    [Fact]
    public void NewerUpdateIsInstalledPromptedAndMailed()
    {
        File.WriteAllText(Installed("tool.txt"), "old");
        File.WriteAllText(Installed("gone.txt"), "old");
        Directory.CreateDirectory(Installed("olddir/sub"));
        Publish("UpdateInfo.dat", "1.47.0.0", Item("tool.txt", "copy", "new"), Item("gone.txt", "delete file"), Item("olddir", "delete directory"));

        // Yes answers the restart prompt, and status() is then expected to report true.
        Answering("Yes", ForTool("Update").CheckForUpdates);

        Assert.Equal("new", File.ReadAllText(Installed("tool.txt")));
        Assert.False(File.Exists(Installed("gone.txt")));
        Assert.False(Directory.Exists(Installed("olddir")));
        Assert.True(frmUpdater.status());
        string mail = WaitForMail("Update");
        Assert.Contains("[Update Info]\nVersion=1.47.0.0\nPackageVersion=1.47.0.0", mail);
        Assert.Contains("Updater Version=" + typeof(Updater).Assembly.GetName().Version, mail);
    }

    [Fact]
    public void FailedDownloadKeepsTheInstalledFile()
    {
        File.WriteAllText(Installed("tool.txt"), "old");
        Publish("UpdateInfo.dat", "1.47.0.0", Item("tool.txt", "copy", "new"));
        // Mode 0 makes the server copy unreadable, so its download fails and the old content has
        // to stay.
        Process.Start("chmod", "0 " + Path.Combine(FilesDir, "tool.txt")).WaitForExit();

        Answering("No", ForTool("Failed").CheckForUpdates);

        Assert.Equal("old", File.ReadAllText(Installed("tool.txt")));
    }

    [Fact]
    public void UpdateOfTheRunningVersionShowsNothing()
    {
        Publish("UpdateInfo.dat", "1.46.0.0", Item("tool.txt", "copy", "new"));

        Answering("No", ForTool("Equal").CheckForUpdates);

        Assert.False(File.Exists(Installed("tool.txt")));
    }

    [Fact]
    public void HistoryPdfIsLeftOutWithoutUnlockFile()
    {
        Publish("UpdateInfo.dat", "1.47.0.0", Item("history.pdf", "copy", "pdf"), Item("tool.txt", "copy", "new"));
        Updater updater = ForTool("Pdf");
        updater.UpdateHistoryPDFName = "history.pdf";
        // This key file is never created, so history.pdf must be left out while tool.txt is still
        // installed.
        updater.Freischaltpfad = Installed("missing.key");

        Answering("No", updater.CheckForUpdates);

        Assert.False(File.Exists(Installed("history.pdf")));
        Assert.True(File.Exists(Installed("tool.txt")));
    }

    /// <summary>
    /// One line of the encrypted config file: base64 of the IV and the AES text, keyed by the MD5 of secure_key.
    /// </summary>
    static string Encrypt(string text, string key)
    {
        // The MD5 hash gives a 16-byte key (AES-128); RijndaelManaged otherwise keeps its
        // defaults, a 16-byte block and a random IV.
        using (var aes = new RijndaelManaged { Key = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(key)) })
        {
            byte[] plain = Encoding.UTF8.GetBytes(text);
            // The 16 IV bytes come before the ciphertext, and both are encoded together as one
            // base64 line.
            return Convert.ToBase64String(aes.IV.Concat(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).ToArray());
        }
    }

    [Fact]
    public void InstallationMailCarriesTheUserFromTheConfigFile()
    {
        string[] user = { "Firma", "Strasse", "Ort", "Herr", "Mustermann", "Max", "Telefon", "Fax", "Web", "max@customer.example" };
        File.WriteAllLines(Installed("config.dat"), user.Select(line => Encrypt(line, "secret")));

        // Version(1, 46, 1) has three parts, so it shows in the mail as "1.46.1".
        new Installationsrueckmeldung { secure_key = "secret", Configpfad = Installed("config.dat") }
            .sendInfoMail("Installation", "Installation", new Version(1, 46), new Version(1, 46, 1), new Version(1, 0), new Version(1, 0, 1));

        string mail = WaitForMail("Installation");
        Assert.Contains("From: max@customer.example", mail);
        Assert.Contains("Benutzers Max Mustermann", mail);
        Assert.Contains("Mustermann Max 1.46.1 max@customer.example.info", mail);
        Assert.Contains("Firma\nStrasse\nOrt\nHerr\nMustermann\nMax", mail);
    }
}
