// Stand-in for the .NET Framework's installutil.exe, the host program that runs the
// [RunInstaller(true)] installers of an assembly. Mono's installutil cannot stand in: it rejects
// /Name=value options, gives the installer no Context, keeps no saved state and runs Install for
// /u as well; Mono's InstallContext parser keeps the "/" in each name and lower-cases each value,
// and Mono's base Installer runs no nested installers. So this host parses the options itself and
// calls each installer directly.
// Usage: mono InstallUtil.exe [/u] [/Name=value ...] assembly.dll
// Install: Install then Commit (Rollback on failure), states saved to <assembly>.InstallState.
// /u: Uninstall with those saved states, then the state file is deleted.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization.Formatters.Binary;

static class InstallUtil
{
    static int Main(string[] args)
    {
        if (args.Length == 0)
        {
            Console.Error.WriteLine("usage: InstallUtil.exe [/u] [/Name=value ...] assembly.dll");
            return 2;
        }
        string file = Path.GetFullPath(args[args.Length - 1]);
        string[] options = args.Take(args.Length - 1).ToArray();
        bool uninstall = options.Any(o => o == "/u" || o == "-u" || o == "/uninstall" || o == "-uninstall");

        var context = new InstallContext();
        foreach (string option in options)
        {
            int eq = option.IndexOf('=');
            if (eq > 1)
                context.Parameters[option.Substring(1, eq - 1)] = option.Substring(eq + 1);
        }
        var installers = new List<Installer>();
        foreach (Type type in Assembly.LoadFrom(file).GetTypes())
        {
            var run = (RunInstallerAttribute)Attribute.GetCustomAttribute(type, typeof(RunInstallerAttribute));
            if (run != null && run.RunInstaller && typeof(Installer).IsAssignableFrom(type) && !type.IsAbstract)
            {
                var installer = (Installer)Activator.CreateInstance(type);
                installer.Context = context;
                installers.Add(installer);
            }
        }
        string statePath = Path.ChangeExtension(file, ".InstallState");
        var formatter = new BinaryFormatter();
        if (uninstall)
        {
            Hashtable savedStates;
            using (var stream = File.OpenRead(statePath))
                savedStates = (Hashtable)formatter.Deserialize(stream);
            foreach (var installer in installers)
                installer.Uninstall((IDictionary)savedStates[installer.GetType().FullName]);
            File.Delete(statePath);
            Console.WriteLine("Uninstalled " + file);
            return 0;
        }
        var states = new Hashtable();
        try
        {
            foreach (var installer in installers)
            {
                var state = new Hashtable();
                states[installer.GetType().FullName] = state;
                installer.Install(state);
            }
            foreach (var installer in installers)
                installer.Commit((IDictionary)states[installer.GetType().FullName]);
        }
        catch (Exception e)
        {
            Console.Error.WriteLine("Install failed, rolling back: " + e.Message);
            foreach (var installer in installers)
                if (states[installer.GetType().FullName] is IDictionary state)
                    installer.Rollback(state);
            return 1;
        }
        using (var stream = File.Create(statePath))
            formatter.Serialize(stream, states);
        Console.WriteLine("Installed " + installers.Count + " installer(s) of " + file);
        return 0;
    }
}
