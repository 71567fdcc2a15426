using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class InstallTests
{
    static readonly string InstallFolder = AppDomain.CurrentDomain.BaseDirectory;
    static readonly string GalveToLog = Path.Combine(InstallFolder, "logs", "galveTo_" + DateTime.Today.ToString("yyyyMMdd") + ".log");
    readonly string folder = Path.Combine(Path.GetTempPath(), "finishInstallation-tests-" + Guid.NewGuid().ToString("N"));

    public InstallTests()
    {
        // The smart-card service's key, as a Windows machine with the service has it.
        Directory.CreateDirectory(Path.Combine(folder, "registry", "LocalMachine", "software", "microsoft", "cryptography", "calais"));
    }

    // Runs finishInstallation.exe from the install folder, with Mono's registry and the task
    // scheduler stand-in kept in this test's folder; galveTo, which it starts, is stopped again.
    void Install()
    {
        if (File.Exists(GalveToLog))
            File.Delete(GalveToLog);
        var start = new ProcessStartInfo("mono", Path.Combine(InstallFolder, "finishInstallation.exe")) { UseShellExecute = false };
        start.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(folder, "registry");
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        start.EnvironmentVariables["TASKSCHEDULER_STANDIN_DIR"] = Path.Combine(folder, "tasks");
        start.EnvironmentVariables["LD_LIBRARY_PATH"] = NativeStandIns();
        using (Process install = Process.Start(start))
            install.WaitForExit();
        for (int i = 0; i < 100 && !(File.Exists(GalveToLog) && File.ReadAllText(GalveToLog).Contains("galveTo starting")); i++)
            Thread.Sleep(100);
        foreach (string process in Directory.GetDirectories("/proc").Where(p => File.Exists(Path.Combine(p, "cmdline"))))
            if (File.ReadAllText(Path.Combine(process, "cmdline")).Contains("galveTo.exe"))
                Process.GetProcessById(int.Parse(Path.GetFileName(process))).Kill();
    }

    static string NativeStandIns()
    {
        string path = InstallFolder;
        while (!Directory.Exists(Path.Combine(path, "stubs", "native")))
            path = Path.GetDirectoryName(path.TrimEnd('/'));
        return Path.Combine(path, "stubs", "native");
    }

    string RegistryValue(string key, string name) =>
        XDocument.Load(Path.Combine(folder, "registry", "LocalMachine", key.ToLowerInvariant(), "values.xml"))
            .Root.Elements("value").Single(v => (string)v.Attribute("name") == name).Value;

    [Fact]
    public void InstallSetsTheTimeoutAndTheIdRegistersBothTasksAndStartsGalveTo()
    {
        Install();

        Assert.Equal("180", RegistryValue("software/microsoft/cryptography/calais", "TransactionTimeoutDelay"));
        Assert.Matches(@"^\d+" + DateTime.Now.ToString("ddMMyyyy") + @"\d{6}$", RegistryValue("software/garverel design/veldelixhost/startup", "InstallationID"));
        string boot = File.ReadAllText(Path.Combine(folder, "tasks", "Run VeldelixHost.txt"));
        string daily = File.ReadAllText(Path.Combine(folder, "tasks", "Run VeldelixHost Daily.txt"));
        Assert.Contains("Trigger: at boot", boot);
        Assert.Matches("Trigger: every 1 day.*repeating every 00:10:00", daily);
        foreach (string task in new[] { boot, daily })
        {
            Assert.Contains("Action: " + Path.Combine(InstallFolder, "galveTo.exe"), task);
            Assert.Contains("Run level: Highest", task);
        }
        Assert.Contains("galveTo starting", File.ReadAllText(GalveToLog));
    }

    [Fact]
    public void ASecondRunKeepsTheInstallationIdAndUpdatesTheTasks()
    {
        Install();
        string id = RegistryValue("software/garverel design/veldelixhost/startup", "InstallationID");

        Install();

        Assert.Equal(id, RegistryValue("software/garverel design/veldelixhost/startup", "InstallationID"));
        Assert.Equal(2, Directory.GetFiles(Path.Combine(folder, "tasks")).Length);
    }
}
