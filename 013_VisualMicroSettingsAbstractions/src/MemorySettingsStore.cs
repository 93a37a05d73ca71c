/*
 * Keeps settings in a concurrent dictionary inside the process, so values last only as long as the
 * process. Integers and booleans are stored as text and parsed on read. The default is returned
 * when the text is missing or does not parse.
 */
using System;
using System.Collections.Concurrent;
using System.Globalization;

namespace Visual.Micro.Settings.Abstractions {
    internal sealed class MemorySettingsStore : ISettingsStore {
        /// <summary>
        /// Keys compare ignoring case, so "Port" and "PORT" name the same entry.
        /// </summary>
        private readonly ConcurrentDictionary<string, string> _data = new ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public bool TryGetString(string name, out string value) {
            return _data.TryGetValue(name, out value);
        }
        public void SetString(string name, string value) {
            // Null becomes an empty string, so stored values are never null.
            _data[name] = value ?? "";
        }
        public void Delete(string name) { _data.TryRemove(name, out _); }
        public string GetString(string name, string defaultValue = "" ) { return TryGetString(name, out var v) ? v : defaultValue; }
        public int GetInt(string name, int defaultValue = 0) {
            return int.TryParse(GetString(name, ""), NumberStyles.Integer, CultureInfo.InvariantCulture, out var i) ? i : defaultValue;
        }
        public void SetInt(string name, int value) { _data[name] = value.ToString(); }
        public bool GetBool(string name, bool defaultValue = false) {
            return bool.TryParse(GetString(name, ""), out var b) ? b : defaultValue;
        }
        public void SetBool(string name, bool value) { _data[name] = value.ToString(); }
    }
}
