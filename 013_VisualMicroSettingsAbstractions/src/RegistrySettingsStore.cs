/*
 * Persists settings as named values under one registry subkey, which by default is the current
 * user's options key. Strings are written as REG_SZ values, and integers and booleans as DWORDs.
 * Integer and boolean reads accept either a DWORD or a string that parses. Each read opens and
 * closes its own read-only handle, while writes share one cached writable handle that stays open
 * until Dispose.
 */
using System;
using Microsoft.Win32;
using System.Globalization;

namespace Visual.Micro.Settings.Abstractions {
    internal sealed class RegistrySettingsStore : ISettingsStore, IDisposable {
        private readonly RegistryKey _baseKey;
        private readonly string _subKeyPath;   // e.g. Software\VisualMicro\Options
        /// <summary>
        /// OpenWritableKey creates this handle on first use, and every write reuses it until
        /// Dispose releases it; a write after that opens it again.
        /// </summary>
        private RegistryKey _writableKey;

        public RegistrySettingsStore():this(Registry.CurrentUser, @"Software\VisualMicro\Options") { }

        public RegistrySettingsStore(RegistryKey baseKey, string subKeyPath) {
            if (baseKey == null) throw new ArgumentNullException(nameof(baseKey));
            if (string.IsNullOrWhiteSpace(subKeyPath)) throw new ArgumentException("Subkey path required.", nameof(subKeyPath));
            _baseKey = baseKey;
            _subKeyPath = subKeyPath;
        }

        private RegistryKey OpenWritableKey() {
            if (_writableKey != null) return _writableKey;
            // CreateSubKey opens the subkey for writing and creates it, along with any missing
            // parents, when it is absent, so the first write also creates the key.
            _writableKey = _baseKey.CreateSubKey(_subKeyPath);
            if (_writableKey == null)
                throw new InvalidOperationException("Unable to open or create registry key '" + _subKeyPath + "'.");
            return _writableKey;
        }

        public bool TryGetString(string name, out string value) {
            if (string.IsNullOrWhiteSpace(name)) throw new ArgumentException("Name required.", nameof(name));
            using (var key = _baseKey.OpenSubKey(_subKeyPath, writable: false)) {
                if (key == null) { value = ""; return false; }
                // With DoNotExpandEnvironmentNames, an expandable string comes back with its
                // %NAME% references as written.
                var raw = key.GetValue(name, null, RegistryValueOptions.DoNotExpandEnvironmentNames);
                // Only string-typed values count: after SetInt("Port", 80), TryGetString("Port")
                // returns false and GetString returns its default.
                if (raw is string s) { value = s; return true; }
                value = ""; return false;
            }
        }

        public void SetString(string name, string value) {
            if (string.IsNullOrWhiteSpace(name)) throw new ArgumentException("Name required.", nameof(name));
            var key = OpenWritableKey();
            key.SetValue(name, value ?? "", RegistryValueKind.String);
        }

        public void Delete(string name) {
            if (string.IsNullOrWhiteSpace(name)) throw new ArgumentException("Name required.", nameof(name));
            using (var key = _baseKey.OpenSubKey(_subKeyPath, writable: true)) {
                // A missing subkey or value is ignored, so deleting a setting that does not exist
                // raises no error.
                key?.DeleteValue(name, throwOnMissingValue: false);
            }
        }

        public string GetString(string name, string defaultValue = "") {
            return TryGetString(name, out var v) ? v : defaultValue;
        }

        public int GetInt(string name, int defaultValue = 0) {
            // Fast-path for DWORD
            using (var key = _baseKey.OpenSubKey(_subKeyPath, writable: false)) {
                if (key != null) {
                    var raw = key.GetValue(name, null);
                    // A DWORD written by SetInt is returned as is; otherwise a string such as "42"
                    // is parsed with the invariant culture, and anything else gives the default.
                    if (raw is int i) return i;
                }
            }
            return int.TryParse(GetString(name, ""), NumberStyles.Integer, CultureInfo.InvariantCulture, out var v) ? v : defaultValue;
        }

        public void SetInt(string name, int value) {
            if (string.IsNullOrWhiteSpace(name)) throw new ArgumentException("Name required.", nameof(name));
            var key = OpenWritableKey();
            key.SetValue(name, value, RegistryValueKind.DWord);
        }

        public bool GetBool(string name, bool defaultValue = false) {
            using (var key = _baseKey.OpenSubKey(_subKeyPath, writable: false)) {
                if (key != null) {
                    var raw = key.GetValue(name, null);
                    // Any nonzero DWORD reads as true, matching the 1 or 0 that SetBool writes; a
                    // string value must be "True" or "False", in any letter case.
                    if (raw is int i) return i != 0;
                }
            }
            return bool.TryParse(GetString(name, ""), out var b) ? b : defaultValue;
        }

        public void SetBool(string name, bool value) {
            if (string.IsNullOrWhiteSpace(name)) throw new ArgumentException("Name required.", nameof(name));
            var key = OpenWritableKey();
            key.SetValue(name, value ? 1 : 0, RegistryValueKind.DWord);
        }

        public void Dispose() {
            // Only the cached write handle needs releasing, because each read closes its own
            // handle in a using block.
            _writableKey?.Dispose();
            _writableKey = null;
        }
    }
}
