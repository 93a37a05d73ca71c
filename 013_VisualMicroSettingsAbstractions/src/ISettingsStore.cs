/*
 * Defines a settings contract keyed by name: string, integer and boolean values can be read with a
 * fallback default, written, or deleted.
 */
namespace Visual.Micro.Settings.Abstractions {
    public interface ISettingsStore {
        bool TryGetString(string name, out string value);
        void SetString(string name, string value);
        void Delete(string name);
        string GetString(string name, string defaultValue = "");
        int GetInt(string name, int defaultValue = 0);
        void SetInt(string name, int value);
        bool GetBool(string name, bool defaultValue = false);
        void SetBool(string name, bool value);
    }
}
