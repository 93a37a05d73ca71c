/*
 * Checks that VsSettingsStore keeps string, int, bool, double and date values in a named
 * collection of the shell's settings. A second store over the same collection sees the first one's
 * writes and deletes. The tests also cover how missing, null, non-numeric and local-time values
 * read back.
 */
using System;
using Visual.Micro.Settings.Abstractions;
using Visual.Micro.Settings.VS;
using VisualStudio.StandIn;
using Xunit;

public class VsSettingsStoreTests
{
    /// <summary>
    /// Both tests share this one shell, each in its own collection name (A and B) so that their
    /// values do not mix.
    /// </summary>
    static readonly Shell shell = Shell.Start();

    [Fact]
    public void SettingsRoundTripThroughTheIdeStore()
    {
        // CreateAsync returns a task, and shell.Wait blocks until it completes; the second store
        // below is built with the plain constructor instead.
        ISettingsStore store = shell.Wait(VsSettingsStore.CreateAsync(shell, "VisualMicro.Tests.A"));
        store.SetString("sketchbook", "/tmp/sketches");
        store.SetInt("count", -3);
        store.SetBool("verbose", true);
        // A second store over the same collection reads what the first wrote.
        var again = new VsSettingsStore(shell, "VisualMicro.Tests.A");
        Assert.Equal("/tmp/sketches", again.GetString("sketchbook"));
        Assert.Equal(-3, again.GetInt("count"));
        Assert.True(again.GetBool("verbose"));
        again.Delete("sketchbook");
        Assert.False(store.TryGetString("sketchbook", out var gone));
        Assert.Equal("default", store.GetString("sketchbook", "default"));
    }

    [Fact]
    public void MissingEmptyAndTextValues()
    {
        var store = new VsSettingsStore(shell, "VisualMicro.Tests.B");
        // Null is stored as empty text, which still exists.
        store.SetString("name", null);
        Assert.True(store.TryGetString("name", out var empty));
        Assert.Equal("", empty);
        // A TryGetInt overload with a bool out parameter is expected to report false for a name
        // that was never set.
        Assert.False(store.TryGetInt("flag", out bool flag));
        Assert.False(store.TryGetInt("number", out int number));
        // A failed read leaves -1 in the out value, not 0.
        Assert.Equal(-1, number);
        store.SetString("ratio", "not a number");
        Assert.Equal(2.5, store.GetDouble("ratio", 2.5));
        store.SetDouble("ratio", 0.1);
        Assert.Equal(0.1, store.GetDouble("ratio"));
        var local = new DateTime(2020, 1, 2, 3, 4, 5, DateTimeKind.Local);
        store.SetDateTime("when", local);
        var read = store.GetDateTime("when", DateTime.MinValue);
        // The local time comes back converted to UTC, so the comparison is against ToUniversalTime
        // and not against the original value.
        Assert.Equal(DateTimeKind.Utc, read.Kind);
        Assert.Equal(local.ToUniversalTime(), read);
        // A blank collection name is refused when the store is constructed.
        Assert.Throws<ArgumentException>(() => new VsSettingsStore(shell, " "));
    }
}
