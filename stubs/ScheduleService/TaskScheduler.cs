// Stand-in for the Windows Task Scheduler's scripting object (ProgId "Schedule.Service", taskschd.dll), which Mono
// cannot create: Visual Basic's CreateObject on Mono makes the class whose ProgId fits from the assemblies beside the
// program. A registered task is kept as Windows keeps it, as an XML file %windir%\system32\Tasks\<name>; deleting a
// task deletes that file. Only the members the suite calls.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace ScheduleService
{
    [ProgId("Schedule.Service")]
    public class TaskScheduler
    {
        public void Connect() { }
        public TaskDefinition NewTask(int flags) { return new TaskDefinition(); }
        public TaskFolder GetFolder(string path) { return new TaskFolder(); }
    }

    public class TaskFolder
    {
        static string TaskFile(string name)
        {
            return Path.Combine(Environment.GetEnvironmentVariable("windir") ?? "", "system32", "Tasks", name);
        }

        public object RegisterTaskDefinition(string path, TaskDefinition definition, int flags, object userId, object password, int logonType)
        {
            XElement task = new XElement("Task",
                new XElement("RegistrationInfo", new XElement("Description", definition.RegistrationInfo.Description)),
                new XElement("Triggers", definition.Triggers.Items.Select(t => new XElement(t.Type == 9 ? "LogonTrigger" : "TimeTrigger",
                    new XElement("StartBoundary", t.StartBoundary)))),
                new XElement("Settings",
                    new XElement("DisallowStartIfOnBatteries", definition.Settings.DisallowStartIfOnBatteries),
                    new XElement("StopIfGoingOnBatteries", definition.Settings.StopIfGoingOnBatteries),
                    new XElement("IdleSettings", new XElement("StopOnIdleEnd", definition.Settings.IdleSettings.StopOnIdleEnd))),
                new XElement("Actions", definition.Actions.Items.Select(a => new XElement("Exec",
                    new XElement("Command", a.Path), new XElement("Arguments", a.Arguments)))));
            Directory.CreateDirectory(Path.GetDirectoryName(TaskFile(path)));
            task.Save(TaskFile(path));
            return definition;
        }

        public void DeleteTask(string name, int flags)
        {
            if (!File.Exists(TaskFile(name)))
                throw new FileNotFoundException("The system cannot find the file specified.", name);
            File.Delete(TaskFile(name));
        }
    }

    public class TaskDefinition
    {
        public RegistrationInfo RegistrationInfo { get; } = new RegistrationInfo();
        public TaskSettings Settings { get; } = new TaskSettings();
        public TriggerCollection Triggers { get; } = new TriggerCollection();
        public ActionCollection Actions { get; } = new ActionCollection();
    }

    public class RegistrationInfo
    {
        public string Description { get; set; }
    }

    public class TaskSettings
    {
        public bool DisallowStartIfOnBatteries { get; set; } = true;
        public bool StopIfGoingOnBatteries { get; set; } = true;
        public IdleSettings IdleSettings { get; } = new IdleSettings();
    }

    public class IdleSettings
    {
        public bool StopOnIdleEnd { get; set; } = true;
    }

    public class TriggerCollection
    {
        internal List<Trigger> Items = new List<Trigger>();
        public Trigger Create(int type) { Trigger t = new Trigger { Type = type }; Items.Add(t); return t; }
    }

    public class Trigger
    {
        public int Type { get; set; }
        public string StartBoundary { get; set; }
    }

    public class ActionCollection
    {
        internal List<ExecAction> Items = new List<ExecAction>();
        public ExecAction Create(int type) { ExecAction a = new ExecAction(); Items.Add(a); return a; }
    }

    public class ExecAction
    {
        public string Path { get; set; }
        public string Arguments { get; set; }
    }
}
