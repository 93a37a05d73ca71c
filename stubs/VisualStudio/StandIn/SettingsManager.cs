// Stand-in for Visual Studio's settings manager (SVsSettingsManager, stubs/VisualStudio): one
// writable store of collections and typed properties, kept on disk as Visual Studio keeps its own,
// in ~/.VisualStudioStandIn/settings.xml, so they survive a restart.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Shell.Interop;

namespace VisualStudio.StandIn
{
    public sealed class SettingsManager
    {
        readonly IVsWritableSettingsStore store = Proxy.Of<IVsWritableSettingsStore>(new Store(), typeof(IVsSettingsStore));

        /// <summary>
        /// Scope is ignored: every scope, and the read-only request below too, gets the one
        /// writable store, where Visual Studio keeps separate configuration and user settings
        /// stores.
        /// </summary>
        public int GetWritableSettingsStore(uint scope, out IVsWritableSettingsStore writableStore) { writableStore = store; return 0; }
        public int GetReadOnlySettingsStore(uint scope, out IVsSettingsStore readOnlyStore) { readOnlyStore = store; return 0; }

        sealed class Store
        {
            const int E_NOTFOUND = unchecked((int)0x80070490);
            static readonly string file = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".VisualStudioStandIn", "settings.xml");
            readonly Dictionary<string, Dictionary<string, object>> collections = new Dictionary<string, Dictionary<string, object>>(StringComparer.OrdinalIgnoreCase);

            public Store()
            {
                if (File.Exists(file))
                    foreach (var c in XElement.Load(file).Elements())
                    {
                        var properties = Collection((string)c.Attribute("path"), true);
                        foreach (var p in c.Elements()) properties[(string)p.Attribute("name")] = p.Name == "int" ? (object)(int)p : (string)p;
                    }
            }

            int Save()
            {
                Directory.CreateDirectory(Path.GetDirectoryName(file));
                new XElement("settings", collections.Select(c => new XElement("collection", new XAttribute("path", c.Key),
                    c.Value.Select(p => new XElement(p.Value is int ? "int" : "string", new XAttribute("name", p.Key), p.Value))))).Save(file);
                return 0;
            }

            Dictionary<string, object> Collection(string path, bool create)
            {
                if (!collections.TryGetValue(path ?? "", out var c) && create)
                    collections[path ?? ""] = c = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                return c;
            }

            int Get<T>(string path, string name, out T value)
            {
                value = default;
                var c = Collection(path, false);
                if (c == null || !c.TryGetValue(name, out var o)) return E_NOTFOUND;
                if (!(o is T t)) return VSConstants.E_UNEXPECTED;
                value = t;
                return 0;
            }

            int Set(string path, string name, object value) { Collection(path, true)[name] = value; return Save(); }

            public int CollectionExists(string path, out int exists) { exists = Collection(path, false) != null ? 1 : 0; return 0; }
            public int CreateCollection(string path) { Collection(path, true); return Save(); }
            /// <summary>
            /// Removes only this exact path; collections below it such as path\child stay, while
            /// Visual Studio deletes a collection together with its subcollections.
            /// </summary>
            public int DeleteCollection(string path) => collections.Remove(path) ? Save() : E_NOTFOUND;
            public int PropertyExists(string path, string name, out int exists) { exists = Collection(path, false)?.ContainsKey(name) == true ? 1 : 0; return 0; }
            public int DeleteProperty(string path, string name) => Collection(path, false)?.Remove(name) == true ? Save() : E_NOTFOUND;
            public int GetBool(string path, string name, out int value) => Get(path, name, out value);
            public int GetInt(string path, string name, out int value) => Get(path, name, out value);
            public int GetString(string path, string name, out string value) => Get(path, name, out value);
            public int SetBool(string path, string name, int value) => Set(path, name, value);
            public int SetInt(string path, string name, int value) => Set(path, name, value);
            public int SetString(string path, string name, string value) => Set(path, name, value);
        }
    }
}
