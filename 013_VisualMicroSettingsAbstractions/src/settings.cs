/*
 * Holds the store for the whole process, which is the in-memory one until a caller assigns
 * another.
 */
namespace Visual.Micro.Settings.Abstractions {
    public static class Settings {
        public static ISettingsStore Current { get; set; } = new MemorySettingsStore();
    }
}
