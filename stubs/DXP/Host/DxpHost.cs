// Stand-in for the PCB program's host: opens and focuses a project, loads a plug-in (its PluginFactory.InvokePluginFactory
// gives the server module) and runs one of the module's registered commands.
//   mono DxpHost.exe <project.PrjPcb> <command> ["parameters"]
// The plug-in is the assembly named by the environment variable DXP_PLUGIN (default evtetec.dll beside DxpHost.exe).
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using DXP;

namespace DxpHost
{
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: DxpHost.exe <project.PrjPcb> <command> [\"parameters\"]");
                return 2;
            }
            string projectPath = Path.GetFullPath(args[0]);
            var workspace = new EDP.Workspace();
            GlobalVars.DXPWorkSpace = workspace;
            GlobalVars.Client = new Client();
            var project = workspace.DM_OpenProject(projectPath, true);
            if (project == null)
            {
                Console.Error.WriteLine("Project not found: " + projectPath);
                return 2;
            }
            project.DM_SetAsCurrentProject();
            Console.WriteLine("Focused project " + project.DM_ProjectFullPath());

            string plugin = Environment.GetEnvironmentVariable("DXP_PLUGIN");
            if (string.IsNullOrWhiteSpace(plugin)) plugin = "evtetec.dll";
            if (!Path.IsPathRooted(plugin)) plugin = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, plugin);
            var assembly = Assembly.LoadFrom(plugin);
            var factoryType = assembly.GetTypes().FirstOrDefault(t => !t.IsInterface && !t.IsAbstract && t.GetMethod("InvokePluginFactory") != null);
            if (factoryType == null)
            {
                Console.Error.WriteLine("No plug-in factory in " + plugin);
                return 2;
            }
            var module = factoryType.GetMethod("InvokePluginFactory").Invoke(Activator.CreateInstance(factoryType), new object[] { GlobalVars.Client }) as ServerModule;
            if (module == null)
            {
                Console.Error.WriteLine("The plug-in factory gave no server module");
                return 2;
            }
            string parameters = args.Length > 2 ? args[2] : "";
            Console.WriteLine("Running " + module.ModuleName + ":" + args[1] + " " + parameters);
            // The command gets a null document view here, so a command that reads its view has
            // nothing to work on in this host.
            if (!module.CommandLauncher.LaunchCommand(args[1], null, ref parameters))
            {
                Console.Error.WriteLine("Command " + args[1] + " is not registered (registered: " + string.Join(", ", module.CommandLauncher.CommandNames) + ")");
                return 2;
            }
            Console.WriteLine("Command " + args[1] + " done");
            foreach (var prj in workspace.Projects.Where(p => p != project))
                Console.WriteLine("Opened project " + prj.FullPath + (prj == workspace.Focused ? " (focused)" : ""));
            return 0;
        }
    }
}
