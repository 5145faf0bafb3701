// Stand-in for the Windows installutil host, which Mono lacks in full: it runs the RunInstaller classes of an
// assembly with the command line's /name=value parameters in their Context, Install then Commit (or Uninstall
// with /u), and keeps the saved state in <assembly>.InstallState as installutil does (SoapFormatter, one
// nested state per installer under "_reserved_nestedSavedStates").
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration.Install;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization.Formatters.Soap;

static class InstallUtilHost
{
    static int Main(string[] args)
    {
        bool uninstall = false;
        var parameters = new List<string>();
        string assemblyPath = null;
        // Unlike installutil.exe, which handles every assembly named on its command line, this
        // host keeps only the last path given.
        foreach (string arg in args)
        {
            if (arg == "/u" || arg == "/uninstall" || arg == "-u") uninstall = true;
            else if (arg.StartsWith("/") || arg.StartsWith("-")) parameters.Add(arg.Substring(1));
            else assemblyPath = Path.GetFullPath(arg);
        }
        if (assemblyPath == null) { Console.WriteLine("Usage: InstallUtil.exe [/u] [/name=value ...] assembly"); return 1; }

        var installers = new List<Installer>();
        foreach (Type type in Assembly.LoadFrom(assemblyPath).GetTypes())
        {
            var attribute = (RunInstallerAttribute)Attribute.GetCustomAttribute(type, typeof(RunInstallerAttribute));
            if (attribute != null && attribute.RunInstaller && typeof(Installer).IsAssignableFrom(type))
                installers.Add((Installer)Activator.CreateInstance(type));
        }
        var context = new InstallContext(null, parameters.ToArray());
        // Mono's InstallContext lower-cases each whole argument; the Windows host keeps the values as given.
        foreach (string p in parameters)
            if (p.IndexOf('=') > 0) context.Parameters[p.Substring(0, p.IndexOf('='))] = p.Substring(p.IndexOf('=') + 1);
        string statePath = Path.ChangeExtension(assemblyPath, ".InstallState");
        var formatter = new SoapFormatter();

        if (uninstall)
        {
            IDictionary[] states = null;
            if (File.Exists(statePath))
                using (var stream = File.OpenRead(statePath))
                    states = (IDictionary[])((Hashtable)formatter.Deserialize(stream))["_reserved_nestedSavedStates"];
            for (int i = 0; i < installers.Count; i++)
            {
                installers[i].Context = context;
                installers[i].Uninstall(states != null && i < states.Length ? states[i] : new Hashtable());
            }
            File.Delete(statePath);
            Console.WriteLine("The uninstall has completed.");
            return 0;
        }

        var nested = new IDictionary[installers.Count];
        try
        {
            for (int i = 0; i < installers.Count; i++)
            {
                installers[i].Context = context;
                nested[i] = new Hashtable();
                installers[i].Install(nested[i]);
            }
        }
        catch (Exception e)
        {
            // Unlike installutil.exe, which writes InstallLog files, this host reports progress
            // only on the console.
            Console.WriteLine("An exception occurred during the Install phase: " + e.Message);
            for (int i = 0; i < installers.Count; i++)
                if (nested[i] != null) try { installers[i].Rollback(nested[i]); } catch (Exception) { }
            Console.WriteLine("The Rollback phase completed. The install failed.");
            return 1;
        }
        var saved = new Hashtable();
        saved["_reserved_nestedSavedStates"] = nested;
        saved["_reserved_lastInstallerAttempted"] = installers.Count - 1;
        using (var stream = File.Create(statePath)) formatter.Serialize(stream, saved);

        for (int i = 0; i < installers.Count; i++)
        {
            try { installers[i].Commit(nested[i]); }
            catch (Exception e)
            {
                Console.WriteLine("An exception occurred during the Commit phase: " + e.Message);
                Console.WriteLine("This exception is ignored and the installation goes on; the application might not work in full.");
            }
        }
        Console.WriteLine("The transacted install has completed.");
        return 0;
    }
}
