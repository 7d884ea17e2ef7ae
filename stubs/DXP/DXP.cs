// Stand-in for the PCB program's DXP API (namespace DXP): the plug-in server module with its command launcher, the client,
// the global workspace/client variables and the helper functions that 001 and 002 call. The design-manager objects
// (namespace EDP) are in EDP.cs; both work on a project folder on disk (see EDP.cs for the file forms).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace DXP
{
    public interface IClient
    {
        void ShowDocument(IServerDocument document);
    }

    public interface IServerDocument
    {
        string FileName { get; }
        string Kind { get; }
    }

    public interface IServerDocumentView
    {
        IServerDocument OwnerDocument { get; }
    }

    /// <summary>The workspace as the DXP side sees it; EDP.IWorkspace extends it.</summary>
    public interface IDXPWorkSpace { }

    public delegate void CommandProc(IServerDocumentView view, ref string parameters);

    /// <summary>The commands a server module registered, by name (case-insensitive).</summary>
    public class CommandLauncher
    {
        private readonly Dictionary<string, CommandProc> commands = new Dictionary<string, CommandProc>(StringComparer.OrdinalIgnoreCase);

        public void RegisterCommand(string name, CommandProc proc, object reserved)
        {
            commands[name] = proc;
        }

        public IEnumerable<string> CommandNames => commands.Keys;

        /// <summary>Runs a registered command; false when no command of that name is registered.</summary>
        public bool LaunchCommand(string name, IServerDocumentView view, ref string parameters)
        {
            CommandProc proc;
            if (!commands.TryGetValue(name, out proc)) return false;
            proc(view, ref parameters);
            return true;
        }
    }

    /// <summary>Base of a plug-in's server module: registers its commands when it is created.</summary>
    public abstract class ServerModule
    {
        public IClient Client { get; }
        public string ModuleName { get; }
        public CommandLauncher CommandLauncher { get; } = new CommandLauncher();
        private readonly List<IServerDocument> documents = new List<IServerDocument>();

        protected ServerModule(IClient client, string moduleName)
        {
            Client = client;
            ModuleName = moduleName;
            InitializeCommands();
        }

        protected virtual void InitializeCommands() { }

        protected virtual IServerDocument NewDocumentInstance(string kind, string fileName) { return null; }

        /// <summary>Asks the module for a document of its own kind (what the host does when it opens such a file).</summary>
        public IServerDocument CreateDocument(string kind, string fileName)
        {
            var doc = NewDocumentInstance(kind, fileName);
            if (doc != null) documents.Add(doc);
            return doc;
        }
    }

    /// <summary>The host's client: keeps the documents it was asked to show.</summary>
    public class Client : IClient
    {
        public List<IServerDocument> ShownDocuments { get; } = new List<IServerDocument>();
        public void ShowDocument(IServerDocument document)
        {
            if (document != null && !ShownDocuments.Contains(document)) ShownDocuments.Add(document);
        }
    }

    public static class GlobalVars
    {
        public static IDXPWorkSpace DXPWorkSpace;
        public static IClient Client;
    }

    public static class IDXPWorkSpaceHelper
    {
        public static EDP.IProject DM_FocusedProject(IDXPWorkSpace workspace)
        {
            return (workspace as EDP.IWorkspace)?.DM_FocusedProject();
        }

        public static EDP.IProject DM_GetProjectFromPath(IDXPWorkSpace workspace, string path)
        {
            return (workspace as EDP.IWorkspace)?.DM_GetProjectFromPath(path);
        }
    }

    public static class IClientHelper
    {
        /// <summary>Opens a document file of the given kind; an output job (kind OUTPUTJOB) gives its output media.</summary>
        public static IServerDocument OpenDocument(IClient client, string kind, string path)
        {
            if (string.IsNullOrWhiteSpace(path) || !File.Exists(path)) return null;
            if (string.Equals(kind, "OUTPUTJOB", StringComparison.OrdinalIgnoreCase)) return new EDP.OutputJobDocument(path);
            return new EDP.ServerDocument(path, kind);
        }
    }

    public static class Utils
    {
        /// <summary>The process commands run against the workspace's focused project. Parameters: "Name=Value|Name=Value".</summary>
        public static void RunCommand(string process, string parameters)
        {
            var ws = GlobalVars.DXPWorkSpace as EDP.Workspace;
            if (ws == null) throw new InvalidOperationException("No workspace");
            var p = ParseParameters(parameters);
            string value;
            switch (process.ToUpperInvariant())
            {
                case "WORKSPACEMANAGER:SAVEOBJECT":
                    p.TryGetValue("ObjectKind", out value);
                    if (string.Equals(value, "All", StringComparison.OrdinalIgnoreCase))
                        foreach (var prj in ws.Projects) prj.Save();
                    else
                        (ws.DM_FocusedProject() as EDP.Project)?.Save();
                    break;
                case "WORKSPACEMANAGER:PRINT":
                case "WORKSPACEMANAGER:GENERATEREPORT":
                    var focused = ws.DM_FocusedProject() as EDP.Project;
                    if (focused == null) throw new InvalidOperationException("No focused project");
                    focused.Publish(process, p);
                    break;
                default:
                    throw new ArgumentException("Unknown process " + process);
            }
        }

        public static Dictionary<string, string> ParseParameters(string parameters)
        {
            var d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var part in (parameters ?? "").Split('|'))
            {
                int i = part.IndexOf('=');
                if (i > 0) d[part.Substring(0, i).Trim()] = part.Substring(i + 1).Trim();
            }
            return d;
        }
    }
}
