using System;
using Microsoft.Win32;
using Visual.Micro.Settings.Abstractions;
using Xunit;

public class SettingsStoreTests
{
    // Mono's registry writes a changed key out 3 s later, on a timer; timers still pending when the
    // test domain unloads can hang the unload, so it waits for them.
    static SettingsStoreTests() => AppDomain.CurrentDomain.DomainUnload += (s, e) => System.Threading.Thread.Sleep(3500);

    // The registry store is internal; the tests make it the way a store is made in the library.
    static ISettingsStore RegistryStore(string subKey)
    {
        var type = typeof(Settings).Assembly.GetType("Visual.Micro.Settings.Abstractions.RegistrySettingsStore");
        return (ISettingsStore)Activator.CreateInstance(type, Registry.CurrentUser, subKey);
    }

    [Fact]
    public void CurrentStoreKeepsValuesByNameInAnyCase()
    {
        var store = Settings.Current;
        store.SetString("Examples.Folder", "/tmp/examples");
        store.SetInt("Examples.Count", 12);
        store.SetBool("Examples.Show", true);

        Assert.Equal("/tmp/examples", store.GetString("examples.folder"));
        Assert.Equal(12, store.GetInt("EXAMPLES.COUNT"));
        Assert.True(store.GetBool("examples.show"));
        store.Delete("Examples.Folder");
        Assert.False(store.TryGetString("Examples.Folder", out _));
        Assert.Equal("none", store.GetString("Examples.Folder", "none"));
        // Text that is no number or flag gives the default.
        store.SetString("Examples.Count", "many");
        Assert.Equal(-1, store.GetInt("Examples.Count", -1));
        Assert.False(store.GetBool("Examples.Folder", false));
    }

    [Fact]
    public void RegistryStoreKeepsValuesAcrossInstances()
    {
        string subKey = @"Software\SettingsStoreTests\" + Guid.NewGuid().ToString("N");
        try
        {
            var missing = RegistryStore(subKey);
            Assert.False(missing.TryGetString("Port", out _));
            Assert.Equal(7, missing.GetInt("Baud", 7));

            var store = RegistryStore(subKey);
            store.SetString("Path", @"%TEMP%\sketches");
            store.SetInt("Baud", 115200);
            store.SetBool("Verbose", true);
            store.SetString("Retries", "3");
            store.SetString("Upload", "TRUE");
            ((IDisposable)store).Dispose();

            var again = RegistryStore(subKey);
            Assert.Equal(@"%TEMP%\sketches", again.GetString("Path"));
            Assert.Equal(115200, again.GetInt("Baud"));
            Assert.True(again.GetBool("Verbose"));
            // Numbers and flags written as text still read back.
            Assert.Equal(3, again.GetInt("Retries"));
            Assert.True(again.GetBool("Upload"));
            // A number is no string value.
            Assert.False(again.TryGetString("Baud", out _));

            again.Delete("Path");
            again.Delete("Path");
            Assert.Equal("gone", again.GetString("Path", "gone"));
        }
        finally
        {
            Registry.CurrentUser.DeleteSubKeyTree(@"Software\SettingsStoreTests", false);
        }
    }

    [Fact]
    public void RegistryStoreRefusesEmptyNames()
    {
        var store = RegistryStore(@"Software\SettingsStoreTests\Names");
        Assert.Throws<ArgumentException>(() => store.SetString(" ", "x"));
        Assert.Throws<ArgumentException>(() => store.TryGetString("", out _));
    }
}
