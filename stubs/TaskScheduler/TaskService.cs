// Stand-in for the Windows Task Scheduler (the TaskScheduler package's Microsoft.Win32.TaskScheduler),
// which Mono has no service for: only the members that finishInstallation calls. Each registered
// task is written to "<task name>.txt" in the folder that TASKSCHEDULER_STANDIN_DIR names (else
// "tasks" beside the program); registering a name again replaces its file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Microsoft.Win32.TaskScheduler
{
    public enum TaskRunLevel { LUA, Highest }

    public enum TaskLogonType { None, Password, S4U, InteractiveToken, Group, ServiceAccount }

    public enum TaskCreation { Create = 2, Update = 4, CreateOrUpdate = 6 }

    public class RepetitionPattern
    {
        public TimeSpan Interval { get; set; }
    }

    public abstract class Trigger
    {
        public DateTime StartBoundary { get; set; }
        public RepetitionPattern Repetition { get; } = new RepetitionPattern();
    }

    public class BootTrigger : Trigger
    {
        public override string ToString() => "at boot";
    }

    public class DailyTrigger : Trigger
    {
        public DailyTrigger(short daysInterval = 1) { DaysInterval = daysInterval; }
        public short DaysInterval { get; }
        public override string ToString() => "every " + DaysInterval + " day(s)";
    }

    public class ExecAction
    {
        public ExecAction(string path, string arguments, string workingDirectory) { Path = path; Arguments = arguments; }
        public string Path { get; }
        public string Arguments { get; }
    }

    public class TaskPrincipal
    {
        public TaskRunLevel RunLevel { get; set; }
        public TaskLogonType LogonType { get; set; }
    }

    public class TaskSettings
    {
        public TimeSpan ExecutionTimeLimit { get; set; }
    }

    public class TaskDefinition
    {
        public List<Trigger> Triggers { get; } = new List<Trigger>();
        public List<ExecAction> Actions { get; } = new List<ExecAction>();
        public TaskPrincipal Principal { get; } = new TaskPrincipal();
        public TaskSettings Settings { get; } = new TaskSettings();
    }

    public class TaskFolder
    {
        public void RegisterTaskDefinition(string path, TaskDefinition definition, TaskCreation createType, string userId, string password, TaskLogonType logonType)
        {
            string folder = Environment.GetEnvironmentVariable("TASKSCHEDULER_STANDIN_DIR") ?? System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tasks");
            var text = new StringBuilder();
            text.AppendLine("Task: " + path);
            foreach (Trigger trigger in definition.Triggers)
                text.AppendLine("Trigger: " + trigger + ", from " + trigger.StartBoundary.ToString("s") + ", repeating every " + trigger.Repetition.Interval);
            foreach (ExecAction action in definition.Actions)
                text.AppendLine("Action: " + action.Path + " " + action.Arguments);
            text.AppendLine("Run level: " + definition.Principal.RunLevel);
            text.AppendLine("Logon type: " + logonType);
            text.AppendLine("User: " + userId);
            text.AppendLine("Execution time limit: " + definition.Settings.ExecutionTimeLimit);
            Directory.CreateDirectory(folder);
            File.WriteAllText(System.IO.Path.Combine(folder, path + ".txt"), text.ToString());
        }
    }

    public class TaskService : IDisposable
    {
        public TaskFolder RootFolder { get; } = new TaskFolder();
        public TaskDefinition NewTask() => new TaskDefinition();
        public void Dispose() { }
    }
}
