// Stand-in for the Task Scheduler 2.0 COM interop library (namespace TaskScheduler, taskschd.dll): only the members
// that Updater/src/modUpdater.vb (CreateTaskSchedule) calls. Registering a task writes its definition as a
// Task Scheduler XML file, as Windows keeps it under System32\Tasks: <folder>/<task name>, where <folder> is
// $TASKSCHEDULER_DIR or <CommonApplicationData>/TaskScheduler/Tasks.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace TaskScheduler
{
    public enum _TASK_RUNLEVEL { TASK_RUNLEVEL_LUA = 0, TASK_RUNLEVEL_HIGHEST = 1 }
    public enum _TASK_INSTANCES_POLICY { TASK_INSTANCES_IGNORE_NEW = 2 }
    public enum _TASK_TRIGGER_TYPE2 { TASK_TRIGGER_REGISTRATION = 7, TASK_TRIGGER_BOOT = 8 }
    public enum _TASK_ACTION_TYPE { TASK_ACTION_EXEC = 0 }
    public enum _TASK_CREATION { TASK_VALIDATE_ONLY = 1, TASK_CREATE = 2, TASK_UPDATE = 4, TASK_CREATE_OR_UPDATE = 6 }
    public enum _TASK_LOGON_TYPE { TASK_LOGON_GROUP = 4 }

    public interface ITaskService
    {
        void Connect(object serverName = null, object user = null, object domain = null, object password = null);
        ITaskFolder GetFolder(string Path);
        ITaskDefinition NewTask(uint flags);
    }

    public interface ITaskFolder
    {
        IRegisteredTask RegisterTaskDefinition(string Path, ITaskDefinition pDefinition, int flags, object UserId, object password, _TASK_LOGON_TYPE LogonType, object sddl = null);
    }

    public interface IRegisteredTask
    {
        string Path { get; }
        string Xml { get; }
    }

    public interface ITaskDefinition
    {
        IPrincipal Principal { get; }
        IRegistrationInfo RegistrationInfo { get; }
        ITaskSettings Settings { get; }
        ITriggerCollection Triggers { get; }
        IActionCollection Actions { get; }
    }

    public interface IPrincipal
    {
        string Id { get; set; }
        string GroupId { get; set; }
        _TASK_RUNLEVEL RunLevel { get; set; }
    }

    public interface IRegistrationInfo
    {
        string Description { get; set; }
    }

    public interface IIdleSettings
    {
        bool RestartOnIdle { get; set; }
        bool StopOnIdleEnd { get; set; }
    }

    public interface ITaskSettings
    {
        bool DisallowStartIfOnBatteries { get; set; }
        bool StopIfGoingOnBatteries { get; set; }
        bool AllowHardTerminate { get; set; }
        bool RunOnlyIfNetworkAvailable { get; set; }
        IIdleSettings IdleSettings { get; }
        bool Enabled { get; set; }
        bool Hidden { get; set; }
        bool RunOnlyIfIdle { get; set; }
        bool WakeToRun { get; set; }
        string ExecutionTimeLimit { get; set; }
        int Priority { get; set; }
        bool AllowDemandStart { get; set; }
        bool StartWhenAvailable { get; set; }
        int RestartCount { get; set; }
        string RestartInterval { get; set; }
        _TASK_INSTANCES_POLICY MultipleInstances { get; set; }
    }

    public interface IRepetitionPattern
    {
        string Interval { get; set; }
        bool StopAtDurationEnd { get; set; }
    }

    public interface ITrigger
    {
        bool Enabled { get; set; }
        IRepetitionPattern Repetition { get; }
    }

    public interface IRegistrationTrigger : ITrigger { }

    public interface IBootTrigger : ITrigger
    {
        string Delay { get; set; }
    }

    public interface ITriggerCollection
    {
        ITrigger Create(_TASK_TRIGGER_TYPE2 Type);
    }

    public interface IAction { }

    public interface IExecAction : IAction
    {
        string Path { get; set; }
    }

    public interface IActionCollection
    {
        IAction Create(_TASK_ACTION_TYPE Type);
    }

    /// <summary>The Task Scheduler service (coclass TaskScheduler).</summary>
    public class TaskScheduler : ITaskService
    {
        private bool Connected;

        public static string TasksDirectory
        {
            get
            {
                string dir = Environment.GetEnvironmentVariable("TASKSCHEDULER_DIR");
                return string.IsNullOrEmpty(dir) ? System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TaskScheduler", "Tasks") : dir;
            }
        }

        public void Connect(object serverName = null, object user = null, object domain = null, object password = null)
        {
            Directory.CreateDirectory(TasksDirectory);
            Connected = true;
        }

        public ITaskFolder GetFolder(string Path)
        {
            if (!Connected) throw new InvalidOperationException("The Task Scheduler service is not connected.");
            string dir = System.IO.Path.Combine(TasksDirectory, Path.Trim('\\').Replace('\\', System.IO.Path.DirectorySeparatorChar));
            if (!Directory.Exists(dir)) throw new FileNotFoundException("The system cannot find the folder specified: " + Path);
            return new Folder(Path, dir);
        }

        public ITaskDefinition NewTask(uint flags)
        {
            if (!Connected) throw new InvalidOperationException("The Task Scheduler service is not connected.");
            return new Definition();
        }
    }

    internal class Folder : ITaskFolder
    {
        private readonly string TaskPath, Dir;
        public Folder(string taskPath, string dir) { TaskPath = taskPath; Dir = dir; }

        public IRegisteredTask RegisterTaskDefinition(string Path, ITaskDefinition pDefinition, int flags, object UserId, object password, _TASK_LOGON_TYPE LogonType, object sddl = null)
        {
            string file = System.IO.Path.Combine(Dir, Path);
            string uri = TaskPath.TrimEnd('\\') + "\\" + Path;
            bool exists = File.Exists(file);
            if (exists && (flags & (int)_TASK_CREATION.TASK_UPDATE) == 0) throw new IOException("Cannot create a file when that file already exists: " + uri);
            if (!exists && (flags & (int)_TASK_CREATION.TASK_CREATE) == 0) throw new FileNotFoundException("The system cannot find the file specified: " + uri);
            var d = (Definition)pDefinition;
            if (LogonType == _TASK_LOGON_TYPE.TASK_LOGON_GROUP && UserId != null) d.Principal.GroupId = UserId.ToString();
            string xml = d.ToXml(uri).ToString();
            if ((flags & (int)_TASK_CREATION.TASK_VALIDATE_ONLY) == 0) File.WriteAllText(file, xml, System.Text.Encoding.Unicode);
            return new Registered { Path = uri, Xml = xml };
        }
    }

    internal class Registered : IRegisteredTask
    {
        public string Path { get; set; }
        public string Xml { get; set; }
    }

    internal class Definition : ITaskDefinition
    {
        private static readonly XNamespace NS = "http://schemas.microsoft.com/windows/2004/02/mit/task";
        private readonly PrincipalImpl principal = new PrincipalImpl();
        private readonly RegistrationInfoImpl registration = new RegistrationInfoImpl();
        private readonly SettingsImpl settings = new SettingsImpl();
        private readonly Triggers triggers = new Triggers();
        private readonly Actions actions = new Actions();

        public IPrincipal Principal => principal;
        public IRegistrationInfo RegistrationInfo => registration;
        public ITaskSettings Settings => settings;
        public ITriggerCollection Triggers => triggers;
        public IActionCollection Actions => actions;

        private static string B(bool v) => v ? "true" : "false";

        private static XElement E(string name, params object[] content) => new XElement(NS + name, content.Where(c => c != null).ToArray());

        private static XElement Repetition(TriggerImpl t) =>
            t.Repetition.Interval == null ? null : E("Repetition", E("Interval", t.Repetition.Interval), E("StopAtDurationEnd", B(t.Repetition.StopAtDurationEnd)));

        public XDocument ToXml(string uri)
        {
            var s = settings;
            return new XDocument(
                E("Task", new XAttribute("version", "1.2"),
                    E("RegistrationInfo", registration.Description == null ? null : E("Description", registration.Description), E("URI", uri)),
                    E("Triggers", triggers.List.Select(t => E(t is BootTriggerImpl ? "BootTrigger" : "RegistrationTrigger",
                        Repetition(t), E("Enabled", B(t.Enabled)), t.Delay == null ? null : E("Delay", t.Delay)))),
                    E("Principals", E("Principal", new XAttribute("id", principal.Id ?? "Author"),
                        principal.GroupId == null ? null : E("GroupId", principal.GroupId),
                        E("RunLevel", principal.RunLevel == _TASK_RUNLEVEL.TASK_RUNLEVEL_HIGHEST ? "HighestAvailable" : "LeastPrivilege"))),
                    E("Settings",
                        E("MultipleInstancesPolicy", s.MultipleInstances == _TASK_INSTANCES_POLICY.TASK_INSTANCES_IGNORE_NEW ? "IgnoreNew" : s.MultipleInstances.ToString()),
                        E("DisallowStartIfOnBatteries", B(s.DisallowStartIfOnBatteries)),
                        E("StopIfGoingOnBatteries", B(s.StopIfGoingOnBatteries)),
                        E("AllowHardTerminate", B(s.AllowHardTerminate)),
                        E("StartWhenAvailable", B(s.StartWhenAvailable)),
                        E("RunOnlyIfNetworkAvailable", B(s.RunOnlyIfNetworkAvailable)),
                        E("IdleSettings", E("StopOnIdleEnd", B(s.IdleSettings.StopOnIdleEnd)), E("RestartOnIdle", B(s.IdleSettings.RestartOnIdle))),
                        E("AllowStartOnDemand", B(s.AllowDemandStart)),
                        E("Enabled", B(s.Enabled)),
                        E("Hidden", B(s.Hidden)),
                        E("RunOnlyIfIdle", B(s.RunOnlyIfIdle)),
                        E("WakeToRun", B(s.WakeToRun)),
                        E("ExecutionTimeLimit", s.ExecutionTimeLimit),
                        E("Priority", s.Priority),
                        s.RestartCount > 0 ? E("RestartOnFailure", E("Interval", s.RestartInterval), E("Count", s.RestartCount)) : null),
                    E("Actions", new XAttribute("Context", principal.Id ?? "Author"),
                        actions.List.Select(a => E("Exec", E("Command", a.Path))))));
        }
    }

    internal class PrincipalImpl : IPrincipal
    {
        public string Id { get; set; }
        public string GroupId { get; set; }
        public _TASK_RUNLEVEL RunLevel { get; set; }
    }

    internal class RegistrationInfoImpl : IRegistrationInfo
    {
        public string Description { get; set; }
    }

    internal class IdleSettingsImpl : IIdleSettings
    {
        public bool RestartOnIdle { get; set; }
        public bool StopOnIdleEnd { get; set; } = true;
    }

    internal class SettingsImpl : ITaskSettings
    {
        // Defaults are those of a new task definition.
        public bool DisallowStartIfOnBatteries { get; set; } = true;
        public bool StopIfGoingOnBatteries { get; set; } = true;
        public bool AllowHardTerminate { get; set; } = true;
        public bool RunOnlyIfNetworkAvailable { get; set; }
        public IIdleSettings IdleSettings { get; } = new IdleSettingsImpl();
        public bool Enabled { get; set; } = true;
        public bool Hidden { get; set; }
        public bool RunOnlyIfIdle { get; set; }
        public bool WakeToRun { get; set; }
        public string ExecutionTimeLimit { get; set; } = "PT72H";
        public int Priority { get; set; } = 7;
        public bool AllowDemandStart { get; set; } = true;
        public bool StartWhenAvailable { get; set; }
        public int RestartCount { get; set; }
        public string RestartInterval { get; set; }
        public _TASK_INSTANCES_POLICY MultipleInstances { get; set; } = _TASK_INSTANCES_POLICY.TASK_INSTANCES_IGNORE_NEW;
    }

    internal class RepetitionImpl : IRepetitionPattern
    {
        public string Interval { get; set; }
        public bool StopAtDurationEnd { get; set; }
    }

    internal class TriggerImpl : IRegistrationTrigger
    {
        public bool Enabled { get; set; } = true;
        public IRepetitionPattern Repetition { get; } = new RepetitionImpl();
        public string Delay { get; set; }
    }

    internal class BootTriggerImpl : TriggerImpl, IBootTrigger { }

    internal class Triggers : ITriggerCollection
    {
        public readonly List<TriggerImpl> List = new List<TriggerImpl>();

        public ITrigger Create(_TASK_TRIGGER_TYPE2 Type)
        {
            TriggerImpl t;
            switch (Type)
            {
                case _TASK_TRIGGER_TYPE2.TASK_TRIGGER_BOOT: t = new BootTriggerImpl(); break;
                case _TASK_TRIGGER_TYPE2.TASK_TRIGGER_REGISTRATION: t = new TriggerImpl(); break;
                default: throw new NotSupportedException("Trigger type " + Type);
            }
            List.Add(t);
            return t;
        }
    }

    internal class ExecActionImpl : IExecAction
    {
        public string Path { get; set; }
    }

    internal class Actions : IActionCollection
    {
        public readonly List<ExecActionImpl> List = new List<ExecActionImpl>();

        public IAction Create(_TASK_ACTION_TYPE Type)
        {
            if (Type != _TASK_ACTION_TYPE.TASK_ACTION_EXEC) throw new NotSupportedException("Action type " + Type);
            var a = new ExecActionImpl();
            List.Add(a);
            return a;
        }
    }
}
