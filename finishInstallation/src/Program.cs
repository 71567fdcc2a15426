using System;
using Microsoft.Win32.TaskScheduler;
using Microsoft.Win32;

namespace finishInstallation
{
    class Program
    {
        static void Main(string[] args)
        {
            Random generator = new Random();
            string InstallationID;
            DateTime now;
            now = DateTime.Now;

            Console.WriteLine("Finishing installation...");
            RegistryKey rkey;
            RegistryKey rsubkey;
            rkey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64);
            rsubkey = rkey.OpenSubKey(@"SOFTWARE\Microsoft\Cryptography\Calais", true);
            rsubkey.SetValue("TransactionTimeoutDelay", 180, RegistryValueKind.DWord);
            rsubkey.Close();

            InstallationID = generator.Next(System.Int32.MaxValue).ToString() + now.ToString("ddMMyyyyHHmmss");
            rkey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64);
            rsubkey = rkey.OpenSubKey(@"Software\Garverel Design\VeldelixHost\Startup", true);
            if (rsubkey == null)
            {
                rsubkey = rkey.OpenSubKey(@"Software", true);
                rsubkey.CreateSubKey(@"Garverel Design\VeldelixHost\Startup");
                rsubkey = rkey.OpenSubKey(@"Software\Garverel Design\VeldelixHost\Startup", true);
                rsubkey.SetValue("InstallationID", InstallationID, RegistryValueKind.String);
            }
            rsubkey.Close();

            Console.WriteLine("Starting veldelixHost...");
            string appDir = AppDomain.CurrentDomain.BaseDirectory;
            using (TaskService ts = new TaskService())
            {
                TaskDefinition td = ts.NewTask();
                BootTrigger bt = new BootTrigger();
                bt.StartBoundary = DateTime.Now;
                td.Triggers.Add(bt);
                td.Principal.RunLevel = TaskRunLevel.Highest;
                td.Principal.LogonType = TaskLogonType.ServiceAccount;
                td.Settings.ExecutionTimeLimit = TimeSpan.FromSeconds(0);
                td.Actions.Add(new ExecAction(appDir + "galveTo.exe", null, null));
                ts.RootFolder.RegisterTaskDefinition(@"Run VeldelixHost", td, TaskCreation.CreateOrUpdate, "System", null, TaskLogonType.S4U);
            }

            using (TaskService ts = new TaskService())
            {
                TaskDefinition td = ts.NewTask();
                DailyTrigger dt = new DailyTrigger(1);
                dt.StartBoundary = DateTime.Now;
                dt.Repetition.Interval = TimeSpan.FromSeconds(600);
                td.Triggers.Add(dt);
                td.Principal.RunLevel = TaskRunLevel.Highest;
                td.Principal.LogonType = TaskLogonType.ServiceAccount;
                td.Settings.ExecutionTimeLimit = TimeSpan.FromSeconds(0);
                td.Actions.Add(new ExecAction(appDir + "galveTo.exe", null, null));
                ts.RootFolder.RegisterTaskDefinition(@"Run VeldelixHost Daily", td, TaskCreation.CreateOrUpdate, "System", null, TaskLogonType.S4U);
            }

            System.Diagnostics.Process.Start(appDir + "\\galveTo.exe");
        }
    }
}
