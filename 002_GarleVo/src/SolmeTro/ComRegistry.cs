/*
 * Resolves a ProgId, a class full name or a CLSID to a public, concrete class and creates it with
 * its parameterless constructor, in place of a COM registry lookup. Every lookup goes through
 * Find, which first searches the assemblies already loaded in the process. Only when that fails
 * does it load the not yet loaded .dll and .exe files of the install, base, root and root bin
 * folders, then search just those. The set of examined files is static and shared, so each file is
 * considered at most once per process.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace SolmeTro
{
    /// <summary>
    /// What COM's registry does for the suite, without COM: finds the public class whose [ProgId] attribute or
    /// full name fits (or whose [Guid] fits a CLSID) in the loaded assemblies and the assemblies of the install
    /// folder (bin/) and of the root folder, and creates it.
    /// </summary>
    public static class ComRegistry
    {
        private static readonly object sync = new object();
        private static readonly HashSet<string> scannedFiles = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>CreateObject("ProgId"): a new instance of the class the ProgId names.</summary>
        public static object CreateObject(string progId)
        {
            Type t = GetTypeFromProgID(progId);
            if (t == null) throw new COMException("Cannot create ActiveX component '" + progId + "'.", unchecked((int)0x800401F3));
            return Activator.CreateInstance(t);
        }

        /// <summary>A new instance of the class that carries the CLSID as its [Guid].</summary>
        public static object CreateObjectFromCLSID(Guid clsid)
        {
            Type t = GetTypeFromCLSID(clsid);
            if (t == null) throw new COMException("Class not registered: " + clsid.ToString("B"), unchecked((int)0x80040154));
            return Activator.CreateInstance(t);
        }

        public static Type GetTypeFromProgID(string progId)
        {
            if (string.IsNullOrEmpty(progId)) return null;
            // The ProgId pass runs over all assemblies, folder scan included, before the full-name
            // pass, so a [ProgId] match anywhere wins over a class whose full name merely equals
            // the string.
            return Find(t => string.Equals(t.GetCustomAttribute<ProgIdAttribute>()?.Value, progId, StringComparison.OrdinalIgnoreCase))
                ?? Find(t => string.Equals(t.FullName, progId, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// The explicit GuidAttribute check is needed because Type.GUID also returns a generated
        /// value for classes without one.
        /// </summary>
        public static Type GetTypeFromCLSID(Guid clsid) =>
            Find(t => t.IsDefined(typeof(GuidAttribute), false) && t.GUID == clsid);

        private static Type Find(Func<Type, bool> fits)
        {
            // Assemblies loaded by earlier folder scans are already in the AppDomain, so this
            // first search covers them and the scan below only adds new files.
            Type found = Search(AppDomain.CurrentDomain.GetAssemblies(), fits);
            if (found != null) return found;
            lock (sync)
            {
                var loaded = new List<Assembly>();
                // Paths are made absolute and stripped of a trailing separator before Distinct, so
                // folders that coincide, such as the install and base folders, are scanned once.
                foreach (string dir in new[] { XPlmConfiguration.InstallDir, AppDomain.CurrentDomain.BaseDirectory, XPlmConfiguration.RootDir, Path.Combine(XPlmConfiguration.RootDir, "bin") }.Select(d => Path.GetFullPath(d).TrimEnd(Path.DirectorySeparatorChar)).Distinct())
                {
                    if (!Directory.Exists(dir)) continue;
                    foreach (string file in Directory.GetFiles(dir, "*.dll").Concat(Directory.GetFiles(dir, "*.exe")))
                    {
                        // The path is recorded before the load is tried, so a file that failed to
                        // load or was skipped is never tried again.
                        if (!scannedFiles.Add(Path.GetFullPath(file))) continue;
                        try
                        {
                            AssemblyName name = AssemblyName.GetAssemblyName(file);
                            // A file whose simple assembly name is already loaded is skipped, so
                            // the same assembly is not loaded a second time from another folder.
                            if (AppDomain.CurrentDomain.GetAssemblies().Any(a => a.GetName().Name == name.Name)) continue;
                            loaded.Add(Assembly.LoadFrom(file));
                        }
                        catch (Exception) { }
                    }
                }
                return Search(loaded, fits);
            }
        }

        private static Type Search(IEnumerable<Assembly> assemblies, Func<Type, bool> fits)
        {
            foreach (Assembly a in assemblies)
            {
                if (a.IsDynamic) continue;
                Type[] types;
                try { types = a.GetExportedTypes(); }
                catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null && t.IsPublic).ToArray(); }
                catch (Exception) { continue; }
                foreach (Type t in types)
                {
                    try
                    {
                        // A predicate that throws, e.g. on an attribute that cannot be read, just
                        // rejects that type; the first match in assembly order is returned.
                        if (t.IsClass && !t.IsAbstract && fits(t)) return t;
                    }
                    catch (Exception) { }
                }
            }
            return null;
        }
    }
}
