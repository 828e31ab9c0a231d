// Stand-in for the TaskScheduler package (Microsoft.Win32.TaskScheduler), whose TaskService talks to
// the Windows Task Scheduler, a host that does not exist here (it throws "library version cannot
// be determined" on Linux). It has the members IXVINOR calls. Each registered task is kept as an
// XML file, <name>.xml, in the folder named by the TASKSCHEDULER_DIR environment variable, or else
// Tasks beside the program. Nothing runs the tasks.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Win32.TaskScheduler
{
    [Flags]
    public enum DaysOfTheWeek : short
    {
        Sunday = 1, Monday = 2, Tuesday = 4, Wednesday = 8, Thursday = 16, Friday = 32, Saturday = 64, AllDays = 127
    }

    public enum TaskLogonType { None = 0, Password = 1, S4U = 2, InteractiveToken = 3, Group = 4, ServiceAccount = 5, InteractiveTokenOrPassword = 6 }
    public enum TaskRunLevel { LUA = 0, Highest = 1 }
    public enum TaskCompatibility { AT = 0, V1 = 1, V2 = 2 }
    public enum TaskCreation { Create = 2, Update = 4, CreateOrUpdate = 6, Disable = 8, DontAddPrincipalAce = 16, IgnoreRegistrationTriggers = 32 }

    public abstract class Trigger
    {
        public DateTime StartBoundary { get; set; } = DateTime.Now;
        internal abstract XElement ToXml();
        internal static Trigger FromXml(XElement x)
        {
            Trigger t;
            if (x.Name == "Daily")
                t = new DailyTrigger((short)(int)x.Attribute("DaysInterval"));
            else if (x.Name == "Weekly")
                t = new WeeklyTrigger((DaysOfTheWeek)(int)x.Attribute("DaysOfWeek"), (short)(int)x.Attribute("WeeksInterval"));
            else
                t = new TimeTrigger();
            t.StartBoundary = (DateTime)x.Attribute("StartBoundary");
            return t;
        }
    }

    public class TimeTrigger : Trigger
    {
        internal override XElement ToXml() => new XElement("Time", new XAttribute("StartBoundary", StartBoundary));
    }

    public class DailyTrigger : Trigger
    {
        public DailyTrigger(short daysInterval = 1) { DaysInterval = daysInterval; }
        public short DaysInterval { get; set; }
        internal override XElement ToXml() => new XElement("Daily", new XAttribute("StartBoundary", StartBoundary), new XAttribute("DaysInterval", DaysInterval));
    }

    public class WeeklyTrigger : Trigger
    {
        public WeeklyTrigger(DaysOfTheWeek daysOfWeek = DaysOfTheWeek.Sunday, short weeksInterval = 1) { DaysOfWeek = daysOfWeek; WeeksInterval = weeksInterval; }
        public DaysOfTheWeek DaysOfWeek { get; set; }
        public short WeeksInterval { get; set; }
        internal override XElement ToXml() => new XElement("Weekly", new XAttribute("StartBoundary", StartBoundary), new XAttribute("DaysOfWeek", (int)DaysOfWeek), new XAttribute("WeeksInterval", WeeksInterval));
    }

    public class TriggerCollection : List<Trigger>
    {
        public new TTrigger Add<TTrigger>(TTrigger trigger) where TTrigger : Trigger { base.Add(trigger); return trigger; }
    }

    public class ExecAction
    {
        public ExecAction(string path, string arguments = null, string workingDirectory = null) { Path = path; Arguments = arguments; WorkingDirectory = workingDirectory; }
        public string Path { get; set; }
        public string Arguments { get; set; }
        public string WorkingDirectory { get; set; }
    }

    public class ActionCollection : List<ExecAction> { }

    public class TaskPrincipal
    {
        public TaskLogonType LogonType { get; set; } = TaskLogonType.InteractiveToken;
        public string UserId { get; set; }
        public TaskRunLevel RunLevel { get; set; }
    }

    public class TaskSettings { public TaskCompatibility Compatibility { get; set; } = TaskCompatibility.V2; }
    public class TaskRegistrationInfo { public string Description { get; set; } }

    public class TaskDefinition
    {
        public TriggerCollection Triggers { get; } = new TriggerCollection();
        public ActionCollection Actions { get; } = new ActionCollection();
        public TaskPrincipal Principal { get; } = new TaskPrincipal();
        public TaskSettings Settings { get; } = new TaskSettings();
        public TaskRegistrationInfo RegistrationInfo { get; } = new TaskRegistrationInfo();

        internal XElement ToXml(string name) =>
            new XElement("Task", new XAttribute("Name", name),
                new XElement("Description", RegistrationInfo.Description ?? ""),
                new XElement("Principal", new XAttribute("LogonType", Principal.LogonType), new XAttribute("UserId", Principal.UserId ?? ""), new XAttribute("RunLevel", Principal.RunLevel)),
                new XElement("Compatibility", Settings.Compatibility),
                new XElement("Triggers", Triggers.Select(t => t.ToXml())),
                new XElement("Actions", Actions.Select(a => new XElement("Exec", new XAttribute("Path", a.Path ?? ""), new XAttribute("Arguments", a.Arguments ?? ""), new XAttribute("WorkingDirectory", a.WorkingDirectory ?? "")))));

        internal static TaskDefinition FromXml(XElement x)
        {
            var d = new TaskDefinition();
            d.RegistrationInfo.Description = (string)x.Element("Description");
            var p = x.Element("Principal");
            d.Principal.LogonType = (TaskLogonType)Enum.Parse(typeof(TaskLogonType), (string)p.Attribute("LogonType"));
            d.Principal.UserId = (string)p.Attribute("UserId");
            d.Principal.RunLevel = (TaskRunLevel)Enum.Parse(typeof(TaskRunLevel), (string)p.Attribute("RunLevel"));
            d.Settings.Compatibility = (TaskCompatibility)Enum.Parse(typeof(TaskCompatibility), (string)x.Element("Compatibility"));
            foreach (var t in x.Element("Triggers").Elements()) d.Triggers.Add(Trigger.FromXml(t));
            foreach (var a in x.Element("Actions").Elements())
                d.Actions.Add(new ExecAction((string)a.Attribute("Path"), (string)a.Attribute("Arguments"), (string)a.Attribute("WorkingDirectory")));
            return d;
        }
    }

    public class Task
    {
        internal Task(string name, TaskDefinition definition) { Name = name; Definition = definition; }
        public string Name { get; }
        public TaskDefinition Definition { get; }
    }

    public class TaskFolder
    {
        internal TaskFolder(string dir) { Dir = dir; }
        internal string Dir { get; }
        string FileOf(string name) => System.IO.Path.Combine(Dir, name.TrimStart('\\') + ".xml");

        public IEnumerable<Task> Tasks =>
            Directory.Exists(Dir) ? Directory.GetFiles(Dir, "*.xml").OrderBy(f => f).Select(f => Load(f)).ToList() : new List<Task>();

        internal Task Load(string file)
        {
            var x = XElement.Load(file);
            return new Task((string)x.Attribute("Name"), TaskDefinition.FromXml(x));
        }

        internal Task Find(string name) => File.Exists(FileOf(name)) ? Load(FileOf(name)) : null;

        public void DeleteTask(string name, bool exceptionOnNotExists = true)
        {
            if (File.Exists(FileOf(name)))
                File.Delete(FileOf(name));
            else if (exceptionOnNotExists)
                throw new FileNotFoundException("The task " + name + " does not exist.");
        }

        /// <summary>
        /// Only saves the definition to a file. password and sddl are ignored, and nothing is
        /// scheduled, whereas the real TaskService registers the task with the Windows Task
        /// Scheduler.
        /// </summary>
        public Task RegisterTaskDefinition(string path, TaskDefinition definition, TaskCreation createType, string userId,
                                           string password = null, TaskLogonType logonType = TaskLogonType.S4U, string sddl = null)
        {
            bool exists = File.Exists(FileOf(path));
            if (exists && (createType & TaskCreation.Update) == 0)
                throw new InvalidOperationException("The task " + path + " already exists.");
            if (!exists && (createType & TaskCreation.Create) == 0)
                throw new FileNotFoundException("The task " + path + " does not exist.");
            if (!string.IsNullOrEmpty(userId))
                definition.Principal.UserId = userId;
            definition.Principal.LogonType = logonType;
            Directory.CreateDirectory(Dir);
            definition.ToXml(path.TrimStart('\\')).Save(FileOf(path));
            return Find(path);
        }
    }

    public class TaskService : IDisposable
    {
        readonly TaskFolder root;

        public TaskService()
        {
            string dir = Environment.GetEnvironmentVariable("TASKSCHEDULER_DIR");
            root = new TaskFolder(string.IsNullOrEmpty(dir) ? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tasks") : dir);
        }

        public TaskFolder RootFolder => root;
        public TaskDefinition NewTask() => new TaskDefinition();
        public Task GetTask(string taskPath) => root.Find(taskPath);

        public TaskFolder GetFolder(string folderName)
        {
            if (folderName == "\\" || string.IsNullOrEmpty(folderName))
                return root;
            return new TaskFolder(Path.Combine(root.Dir, folderName.Trim('\\')));
        }

        /// <summary>
        /// Does nothing here; the real TaskService releases its connection to the scheduler.
        /// </summary>
        public void Dispose() { }
    }
}
