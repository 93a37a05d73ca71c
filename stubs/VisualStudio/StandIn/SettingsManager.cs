// Stand-in for Visual Studio's settings manager (SVsSettingsManager, stubs/VisualStudio): one
// writable store of collections and typed properties, kept for the life of the process.
using System;
using System.Collections.Generic;
using Microsoft.VisualStudio.Shell.Interop;

namespace VisualStudio.StandIn
{
    public sealed class SettingsManager
    {
        readonly IVsWritableSettingsStore store = Proxy.Of<IVsWritableSettingsStore>(new Store(), typeof(IVsSettingsStore));

        public int GetWritableSettingsStore(uint scope, out IVsWritableSettingsStore writableStore) { writableStore = store; return 0; }
        public int GetReadOnlySettingsStore(uint scope, out IVsSettingsStore readOnlyStore) { readOnlyStore = (IVsSettingsStore)store; return 0; }

        sealed class Store
        {
            const int E_NOTFOUND = unchecked((int)0x80070490);
            readonly Dictionary<string, Dictionary<string, object>> collections = new Dictionary<string, Dictionary<string, object>>(StringComparer.OrdinalIgnoreCase);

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
                if (!(o is T t)) return unchecked((int)0x8000FFFF);
                value = t;
                return 0;
            }

            int Set(string path, string name, object value) { Collection(path, true)[name] = value; return 0; }

            public int CollectionExists(string path, out int exists) { exists = Collection(path, false) != null ? 1 : 0; return 0; }
            public int CreateCollection(string path) { Collection(path, true); return 0; }
            public int DeleteCollection(string path) => collections.Remove(path) ? 0 : E_NOTFOUND;
            public int PropertyExists(string path, string name, out int exists) { exists = Collection(path, false)?.ContainsKey(name) == true ? 1 : 0; return 0; }
            public int DeleteProperty(string path, string name) => Collection(path, false)?.Remove(name) == true ? 0 : E_NOTFOUND;
            public int GetBool(string path, string name, out int value) => Get(path, name, out value);
            public int GetInt(string path, string name, out int value) => Get(path, name, out value);
            public int GetString(string path, string name, out string value) => Get(path, name, out value);
            public int SetBool(string path, string name, int value) => Set(path, name, value);
            public int SetInt(string path, string name, int value) => Set(path, name, value);
            public int SetString(string path, string name, string value) => Set(path, name, value);
        }
    }
}
