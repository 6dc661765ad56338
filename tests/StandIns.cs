using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using updatelibrary.Data;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// Each test gets an empty install folder, an empty update server and mailbox (the stand-ins that
/// stubs/run.sh starts), and ends the tool stand-ins that it left running.
/// </summary>
public abstract class StandIns : IDisposable
{
    protected static readonly string UpdateDir = Path.Combine(Environment.GetEnvironmentVariable("FTP_ROOT"), "ConfigTool", "Update");
    protected static readonly string FilesDir = Path.Combine(Environment.GetEnvironmentVariable("FTP_ROOT"), "ConfigTool", "Files");
    static readonly string MailDir = Path.Combine(Environment.GetEnvironmentVariable("MAIL_DIR"), "new");
    protected readonly string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
    readonly string startDir = Environment.CurrentDirectory;

    protected StandIns()
    {
        foreach (string d in new[] { UpdateDir, FilesDir })
        {
            if (Directory.Exists(d)) Directory.Delete(d, true);
            Directory.CreateDirectory(d);
        }
        foreach (string mail in Directory.GetFiles(MailDir)) File.Delete(mail);
        Directory.CreateDirectory(dir);
    }

    public void Dispose()
    {
        foreach (Process tool in Tools()) tool.Kill();
        Environment.CurrentDirectory = startDir;
        Directory.Delete(dir, true);
    }

    protected static Process[] Tools() => Process.GetProcessesByName("ConfigTool");

    protected string Installed(string name) => Path.Combine(dir, name);

    /// <summary>
    /// An item installed into [InstallDir]; with content, its file is put on the server.
    /// </summary>
    protected static UpdateFileInfo Item(string name, string action, string content = null)
    {
        if (content != null) File.WriteAllText(Path.Combine(FilesDir, name), content);
        return new UpdateFileInfo(name, "[InstallDir]", "", action, "ftp://www.updates.example/ConfigTool/Files/", "");
    }

    protected static void Publish(string name, string version, params UpdateFileInfo[] items)
    {
        UpdateSaveFile file = new UpdateSaveFile(version, version);
        file.UpdateFileCollection.AddRange(items);
        using (FileStream stream = File.Create(Path.Combine(UpdateDir, name)))
            new BinaryFormatter().Serialize(stream, file);
    }

    /// <summary>
    /// The first mail whose subject starts with processName, its base64 parts decoded; waits for it.
    /// </summary>
    protected static string WaitForMail(string processName)
    {
        for (int i = 0; i < 300; i++, Thread.Sleep(100))
        {
            foreach (string file in Directory.GetFiles(MailDir))
            {
                string raw = File.ReadAllText(file);
                if (!raw.Contains("Subject: " + processName + " ")) continue;
                foreach (Match part in Regex.Matches(raw, @"(?m)(^[A-Za-z0-9+/]+=*\r?\n)+"))
                    raw += Encoding.UTF8.GetString(Convert.FromBase64String(part.Value));
                return raw;
            }
        }
        throw new TimeoutException("no mail for " + processName);
    }

    /// <summary>
    /// Runs action while answering the restart prompt with the button named answer, and an error box with OK.
    /// </summary>
    protected static void Answering(string answer, Action action)
    {
        using (var timer = new System.Windows.Forms.Timer { Interval = 200 })
        {
            timer.Tick += (s, e) =>
            {
                foreach (Form form in Application.OpenForms.Cast<Form>().Where(f => f.Text == "The updates were successfully installed" || f.Text == "").ToList())
                    form.Controls.OfType<Button>().First(b => b.Text.Replace("&", "") == answer || b.Text == "OK").PerformClick();
            };
            timer.Start();
            action();
        }
    }
}
