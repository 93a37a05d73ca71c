using Microsoft.VisualStudio.Settings;
using Microsoft.VisualStudio.Shell.Settings;
using Microsoft.VisualStudio.Shell;
using Microsoft.VisualStudio.Threading;
using System;
using System.Globalization;
using System.Threading.Tasks;
using System.Threading;
using Visual.Micro.Settings.Abstractions;

namespace Visual.Micro.Settings.VS
{
    /// <summary>
    /// Thread-safe ISettingsStore backed by Visual Studio's WritableSettingsStore (.vssettings).
    /// All access is marshaled to the VS main thread via JoinableTaskFactory.
    /// Optimized for performance with minimal thread hops and retained references.
    /// NOTE: Call-site does not change! You can safely call these from any thread.
    /// </summary>
    public sealed class VsSettingsStore : ISettingsStore
    {
        /// <summary>
        /// The store is retained for the lifetime of the instance; every access to it goes through
        /// the main thread under _gate.
        /// </summary>
        private readonly WritableSettingsStore _store;
        private readonly string _collectionPath;
        /// <summary>
        /// Serialises the check-then-read or check-then-write sequences so PropertyExists and the
        /// following Get or Delete see the same state.
        /// </summary>
        private readonly object _gate = new object();

        /// <summary>
        /// Resolved on each use so every call goes through the shell's shared JoinableTaskFactory,
        /// which is what lets JTF.Run avoid deadlocks with the main thread.
        /// </summary>
        private static JoinableTaskFactory JTF => ThreadHelper.JoinableTaskFactory;

        /// <summary>
        /// Default constructor; safe during package LateInitialize or shortly after if called on UI thread.
        /// Reads/writes under the default user settings collection.
        /// </summary>
        public VsSettingsStore()
            : this(ServiceProvider.GlobalProvider, "VisualMicro") { }
        
        /// <summary>
        /// Advanced constructor; allows specifying root/extension service provider and custom path.
        /// Marshals to the UI thread and ensures the collection exists.
        /// </summary>
        public VsSettingsStore(IServiceProvider serviceProvider, string collectionPath)
        {
            // Validation runs before any thread switch, so bad arguments fail on the calling
            // thread without blocking.
            if (serviceProvider == null) throw new ArgumentNullException(nameof(serviceProvider));
            if (string.IsNullOrWhiteSpace(collectionPath)) throw new ArgumentException("Collection path required", nameof(collectionPath));

            // Assigned before the JTF.Run block because the lambda reads _collectionPath through
            // this.
            _collectionPath = collectionPath;

            // Marshal to UI thread, create manager & store, ensure collection
            _store = JTF.Run(async () =>
            {
                // ShellSettingsManager and the settings store must be created on the main thread;
                // JTF.Run blocks the caller until this finishes.
                await JTF.SwitchToMainThreadAsync(); // plenty of IL here, but that's what makes it work reliably
                var manager = new ShellSettingsManager(serviceProvider);
                var store = manager.GetWritableSettingsStore(SettingsScope.UserSettings);
                // Creating the collection up front means the first read on a fresh profile finds
                // an empty collection rather than a missing one.
                EnsureCollection(store, _collectionPath);
                return store;
            });
        }

        // =========================
        //  Asynchronous factories
        // =========================

        /// <summary>
        /// Creates a settings store using global services and a custom collection path.
        /// This method is thread-safe and performs its VS service thread hop inside the constructor.
        /// ALWAYS prefer this method and create the settings store async!
        /// </summary>
        /// <returns>Future result is a ready to use settings store.</returns>
        public static async Task<VsSettingsStore> CreateAsync(CancellationToken ct = default)
        {
            // Constructor handles the thread hop; just delegate.
            return new VsSettingsStore(ServiceProvider.GlobalProvider, "VisualMicro");
        }

        /// <summary>
        /// Async static factory that ensures availability/hops *before* instance construction.
        /// (Not required for your wrapper; constructors already conform fine.)
        /// ALWAYS prefer this method and create the settings store async!
        /// </summary>
        /// <returns>Future result is a ready to use settings store.</returns>
        public static async Task<VsSettingsStore> CreateAsync(IServiceProvider serviceProvider, string collectionPath, CancellationToken ct = default)
        {
            // Same checks as the constructor, repeated so they fail before the awaited switch.
            if (serviceProvider == null) throw new ArgumentNullException(nameof(serviceProvider));
            if (string.IsNullOrWhiteSpace(collectionPath)) throw new ArgumentException("Collection path required", nameof(collectionPath));

            // Once on the main thread, the constructor's SwitchToMainThreadAsync completes without
            // a hop; cancellation is honoured only up to this point.
            await JTF.SwitchToMainThreadAsync(ct); // ensure the constructor's marshal is cheap if called in handlers
            return new VsSettingsStore(serviceProvider, collectionPath);
        }

        private static void EnsureCollection(WritableSettingsStore store, string path)
        {
            // Check before create so repeated calls are harmless when the collection already
            // exists.
            if (!store.CollectionExists(path))
                store.CreateCollection(path);
        }

        // =========================
        //  Synchronous methods
        // =========================

        private T OnUiThread<T>(Func<T> func)
        {
            // Blocking form: the caller's thread waits until func has run on the main thread;
            // exceptions from func surface here.
            return JTF.Run(async () =>
            {
                await JTF.SwitchToMainThreadAsync();
                lock (_gate)
                {
                    // Re-ensures the collection on every access so operations still work if the
                    // collection was removed after construction.
                    EnsureCollection(_store, _collectionPath);
                    return func();
                }
            });
        }

        private void OnUiThread(Action action)
        {
            JTF.Run(async () =>
            {
                await JTF.SwitchToMainThreadAsync();
                lock (_gate)
                {
                    EnsureCollection(_store, _collectionPath);
                    action();
                }
            });
        }

        // =========================
        //  Asynchronous methods
        // =========================

        private async Task<T> OnUiThreadAsync<T>(Func<T> func, CancellationToken ct = default)
        {
            // The token only cancels the wait for the main thread; once func starts under the lock
            // it runs to completion.
            await JTF.SwitchToMainThreadAsync(ct);
            // Locking is valid here because nothing is awaited inside the lock; func is
            // synchronous.
            lock (_gate)
            {
                EnsureCollection(_store, _collectionPath);
                return func();
            }
        }

        /// <summary>
        /// Awaitable counterpart of OnUiThread(Action); unlike the blocking form, the caller's
        /// thread is not held while waiting.
        /// </summary>
        private async Task OnUiThreadAsync(Action action, CancellationToken ct = default)
        {
            await JTF.SwitchToMainThreadAsync(ct);
            lock (_gate)
            {
                EnsureCollection(_store, _collectionPath);
                action();
            }
        }

        /// <summary>
        /// Attempts to read a boolean property safely; returns false if the property does not exist.
        /// </summary>
        public bool TryGetInt(string name, out bool value)
        {
            // The bool overload is named TryGetInt, so it overloads with the int version by the
            // out parameter type; callers pick it by passing a bool variable.
            var exists = false;
            value = OnUiThread(() =>
            {
                // The flag is set inside the delegate and read after OnUiThread returns; JTF.Run
                // blocks until the delegate has finished, so the value is visible here.
                exists = _store.PropertyExists(_collectionPath, name);
                return exists
                    ? _store.GetBoolean(_collectionPath, name)
                    : false;
            });
            return exists;
        }

        /// <summary>
        /// Returns the value of a boolean property, or <paramref name="defaultValue"/> if missing.
        /// </summary>
        public bool GetBool(string name, bool defaultValue = false)
            => OnUiThread(() =>
                _store.PropertyExists(_collectionPath, name)
                    ? _store.GetBoolean(_collectionPath, name)
                    : defaultValue);

        /// <summary>
        /// Sets a boolean property (creates or overwrites).
        /// </summary>
        public void SetBool(string name, bool value)
            => OnUiThread(() => _store.SetBoolean(_collectionPath, name, value));

        /// <summary>
        /// Asynchronously returns the value of a boolean property, or <paramref name="defaultValue"/> if missing.
        /// </summary>
        public Task<bool> GetBoolAsync(string name, bool defaultValue = false, CancellationToken ct = default)
            => OnUiThreadAsync(() =>
                _store.PropertyExists(_collectionPath, name)
                    ? _store.GetBoolean(_collectionPath, name)
                    : defaultValue, ct);

        /// <summary>
        /// Asynchronously sets a boolean property (creates or overwrites).
        /// </summary>
        public Task SetBoolAsync(string name, bool value, CancellationToken ct = default)
            => OnUiThreadAsync(() => _store.SetBoolean(_collectionPath, name, value), ct);

        /// <summary>
        /// Attempts to read an int property safely; returns false if the property does not exist.
        /// </summary>
        public bool TryGetInt(string name, out int value)
        {
            var exists = false;
            value = OnUiThread(() =>
            {
                // A missing property yields -1 in the out value; callers must check the return
                // value, because -1 can also be a real stored number.
                exists = _store.PropertyExists(_collectionPath, name);
                return exists
                    ? _store.GetInt32(_collectionPath, name)
                    : -1;
            });
            return exists;
        }

        /// <summary>
        /// Returns the value of an int property, or <paramref name="defaultValue"/> if missing.
        /// </summary>
        public int GetInt(string name, int defaultValue = 0)
            => OnUiThread(() =>
                _store.PropertyExists(_collectionPath, name)
                    ? _store.GetInt32(_collectionPath, name)
                    : defaultValue);

        /// <summary>
        /// Sets an int32 property (creates or overwrites).
        /// </summary>
        public void SetInt(string name, int value)
            => OnUiThread(() => _store.SetInt32(_collectionPath, name, value));

        /// <summary>
        /// Asynchronously returns the value of an int property, or <paramref name="defaultValue"/> if missing.
        /// </summary>
        public Task<int> GetIntAsync(string name, int defaultValue = 0, CancellationToken ct = default)
            => OnUiThreadAsync(() =>
                _store.PropertyExists(_collectionPath, name)
                    ? _store.GetInt32(_collectionPath, name)
                    : defaultValue, ct);

        /// <summary>
        /// Asynchronously sets an int32 property (creates or overwrites).
        /// </summary>
        public Task SetIntAsync(string name, int value, CancellationToken ct = default)
            => OnUiThreadAsync(() => _store.SetInt32(_collectionPath, name, value), ct);

        /// <summary>
        /// Attempts to read a string property safely; returns false if the property does not exist.
        /// </summary>
        public bool TryGetString(string name, out string value)
        {
            // Absence is signalled by null, which works because SetString never stores null (it
            // stores empty text instead), so an existing property always reads back non-null.
            value = OnUiThread(() => _store.PropertyExists(_collectionPath, name)
                ? _store.GetString(_collectionPath, name)
                : null);
            // An existing empty string still returns true; only a missing property returns false.
            return value != null;
        }

        /// <summary>
        /// Returns the value of a string property; <paramref name="defaultValue"/> when missing.
        /// </summary>
        public string GetString(string name, string defaultValue = "")
            => OnUiThread(() =>
                _store.PropertyExists(_collectionPath, name)
                    ? _store.GetString(_collectionPath, name)
                    : defaultValue);

        /// <summary>
        /// Sets a string property (creates or overwrites). Null stores empty string.
        /// </summary>
        public void SetString(string name, string value)
            => OnUiThread(() => _store.SetString(_collectionPath, name, value ?? string.Empty));

        /// <summary>
        /// Asynchronously returns the value of a string property, or <paramref name="defaultValue"/> if missing.
        /// </summary>
        public Task<string> GetStringAsync(string name, string defaultValue = "", CancellationToken ct = default)
            => OnUiThreadAsync(() =>
                _store.PropertyExists(_collectionPath, name)
                    ? _store.GetString(_collectionPath, name)
                    : defaultValue, ct);

        /// <summary>
        /// Asynchronously sets a string property (creates or overwrites). Null stores empty string.
        /// </summary>
        public Task SetStringAsync(string name, string value, CancellationToken ct = default)
            => OnUiThreadAsync(() => _store.SetString(_collectionPath, name, value ?? string.Empty), ct);

        //
        //  ---  DOUBLE -------------------------------------------------------
        //

        /// <summary>
        /// Returns the value of a double property, or <paramref name="defaultValue"/> if missing.
        /// Parses using invariant culture.
        /// </summary>
        public double GetDouble(string name, double defaultValue = 0d)
            => OnUiThread(() =>
                _store.PropertyExists(_collectionPath, name)
                    ? (double.TryParse(_store.GetString(_collectionPath, name), NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out var v)
                        ? v
                        : defaultValue)
                    : defaultValue);

        /// <summary>
        /// Stores a double value using invariant culture with round-trip precision ("R").
        /// Overwrites existing value if present.
        /// </summary>
        public void SetDouble(string name, double value)
            => SetString(name, value.ToString("R", CultureInfo.InvariantCulture));

        /// <summary>
        /// Asynchronously returns the value of a double property, or <paramref name="defaultValue"/> if missing.
        /// Parses using invariant culture.
        /// </summary>
        public Task<double> GetDoubleAsync(string name, double defaultValue = 0d, CancellationToken ct = default)
            => OnUiThreadAsync(() => GetDouble_NoThreadHop(name, defaultValue), ct);

        /// <summary>
        /// Asynchronously stores a double value using invariant culture with round-trip precision ("R").
        /// Overwrites existing value if present.
        /// </summary>
        public Task SetDoubleAsync(string name, double value, CancellationToken ct = default)
            => SetStringAsync(name, value.ToString("R", CultureInfo.InvariantCulture), ct);

        // Local helper that avoids extra thread hop inside async wrapper
        private double GetDouble_NoThreadHop(string name, double defaultValue)
        {
            // Doubles are stored as text, so a property written by SetInt or SetBool cannot be
            // read back through this path.
            if (!_store.PropertyExists(_collectionPath, name))
                return defaultValue;

            // Unparseable text falls back to the default instead of throwing. AllowThousands means
            // a value like "1,234.5" parses as 1234.5, though SetDouble never writes separators.
            if (!double.TryParse(_store.GetString(_collectionPath, name), NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out var v))
                return defaultValue;

            return v;
        }

        //
        //  ---  DATETIME (UTC ROUND-TRIP "O") -------------------------------
        //

        /// <summary>
        /// Returns a DateTime (UTC, round-trip "O") or <paramref name="defaultValue"/> if missing/invalid.
        /// </summary>
        public DateTime GetDateTime(string name, DateTime defaultValue)
            => OnUiThread(() =>
                _store.PropertyExists(_collectionPath, name)
                    ? (DateTime.TryParse(_store.GetString(_collectionPath, name),
                                         CultureInfo.InvariantCulture,
                                         DateTimeStyles.RoundtripKind,
                                         out var v)
                        ? v
                        : defaultValue)
                    : defaultValue);

        /// <summary>
        /// Stores a DateTime using round-trip format "O" (ISO 8601).  
        /// Unspecified/Local kinds are converted to UTC.
        /// </summary>
        public void SetDateTime(string name, DateTime value)
        {
            // Local and Unspecified values are converted to UTC; Unspecified is treated as local
            // time by ToUniversalTime, so an Unspecified 12:00 in a UTC+2 zone is stored as
            // 10:00Z.
            var utc = value.Kind == DateTimeKind.Utc ? value : value.ToUniversalTime();
            // Round-trip "O" keeps all seven fractional digits and the "Z" suffix, e.g.
            // "2020-01-02T03:04:05.0000000Z", so parsing restores the exact ticks and Utc kind.
            SetString(name, utc.ToString("O", CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// Asynchronously returns a DateTime (UTC, round-trip "O") or <paramref name="defaultValue"/> if missing/invalid.
        /// </summary>
        public Task<DateTime> GetDateTimeAsync(string name, DateTime defaultValue, CancellationToken ct = default)
            => OnUiThreadAsync(() => GetDateTime_NoThreadHop(name, defaultValue), ct);

        /// <summary>
        /// Asynchronously stores a DateTime using round-trip format "O" (ISO 8601).  
        /// Unspecified/Local kinds are converted to UTC.
        /// </summary>
        public Task SetDateTimeAsync(string name, DateTime value, CancellationToken ct = default)
        {
            // Converted here on the calling thread; only the string write is marshaled.
            var utc = value.Kind == DateTimeKind.Utc ? value : value.ToUniversalTime();
            return SetStringAsync(name, utc.ToString("O", CultureInfo.InvariantCulture), ct);
        }

        // Local helper that avoids extra thread hop inside async wrapper
        private DateTime GetDateTime_NoThreadHop(string name, DateTime defaultValue)
        {
            // Same rules as GetDateTime, without the thread hop because the caller is already on
            // the main thread under the lock.
            if (!_store.PropertyExists(_collectionPath, name))
                return defaultValue;

            // RoundtripKind keeps the "Z" as DateTimeKind.Utc instead of converting to local time;
            // invalid text returns the default.
            if (!DateTime.TryParse(_store.GetString(_collectionPath, name),
                                   CultureInfo.InvariantCulture,
                                   DateTimeStyles.RoundtripKind,
                                   out var v))
                return defaultValue;

            return v; // Kind preserved from "O" (UTC)
        }

        /// <summary>
        /// Deletes a property if it exists.
        /// </summary>
        public void Delete(string name)
            => OnUiThread(() =>
            {
                // The existence check makes deleting a missing name a silent no-op rather than an
                // error.
                if (_store.PropertyExists(_collectionPath, name))
                    _store.DeleteProperty(_collectionPath, name);
            });

        /// <summary>
        /// Asynchronously deletes a property if it exists.
        /// </summary>
        public Task DeleteAsync(string name, CancellationToken ct = default)
            => OnUiThreadAsync(() =>
            {
                // Same no-op rule as Delete for names that are not present.
                if (_store.PropertyExists(_collectionPath, name))
                    _store.DeleteProperty(_collectionPath, name);
            }, ct);
    }
}
