/*
 * Adds folder-path autocompletion to a TextBox through the attached IsEnabled property. Enabling
 * it creates one State per TextBox, kept in a private attached property. State owns a popup
 * ListBox and hooks the box's key, text-input, paste and TextChanged events. Edits marked as
 * user-made call RefreshSuggestions, which lists subdirectories of the typed base folder whose
 * names start with the typed leaf. Enter, Tab or a click writes the chosen path back and closes
 * the popup. Loaded/Unloaded drop and re-add the event hooks as the box leaves and rejoins the
 * visual tree.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

namespace Visual.Micro.WPFDialog
{
    public static class FolderAutoCompleteBehavior
    {
        /// <summary>
        /// Defaults to false; every change runs OnIsEnabledChanged, which performs setup or
        /// teardown.
        /// </summary>
        public static readonly DependencyProperty IsEnabledProperty =
            DependencyProperty.RegisterAttached(
                "IsEnabled",
                typeof(bool),
                typeof(FolderAutoCompleteBehavior),
                new PropertyMetadata(false, OnIsEnabledChanged));

        public static bool GetIsEnabled(DependencyObject obj) => (bool)obj.GetValue(IsEnabledProperty);
        public static void SetIsEnabled(DependencyObject obj, bool value) => obj.SetValue(IsEnabledProperty, value);

        /// <summary>
        /// Defaults to 20. RefreshSuggestions raises any value below 5 to 5, so setting 3 still
        /// shows up to 5 entries.
        /// </summary>
        public static readonly DependencyProperty MaxSuggestionsProperty =
            DependencyProperty.RegisterAttached(
                "MaxSuggestions",
                typeof(int),
                typeof(FolderAutoCompleteBehavior),
                new PropertyMetadata(20));

        public static int GetMaxSuggestions(DependencyObject obj) => (int)obj.GetValue(MaxSuggestionsProperty);
        public static void SetMaxSuggestions(DependencyObject obj, int value) => obj.SetValue(MaxSuggestionsProperty, value);

        /// <summary>
        /// Private so that only OnIsEnabledChanged can create or clear the per-TextBox State.
        /// </summary>
        private static readonly DependencyProperty StateProperty =
            DependencyProperty.RegisterAttached(
                "State",
                typeof(State),
                typeof(FolderAutoCompleteBehavior),
                new PropertyMetadata(null));

        private static State GetState(DependencyObject obj) => (State)obj.GetValue(StateProperty);
        private static void SetState(DependencyObject obj, State value) => obj.SetValue(StateProperty, value);

        /// <summary>
        /// Elements that are not a TextBox are ignored without error.
        /// </summary>
        private static void OnIsEnabledChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not TextBox tb) return;

            if ((bool)e.NewValue)
            {
                // Enabling twice keeps the existing State, so handlers are never subscribed a
                // second time.
                if (GetState(tb) != null) return;
                var state = new State(tb);
                SetState(tb, state);
                state.Attach();
            }
            else
            {
                // Disabling with no State does nothing. Otherwise the popup is closed and the
                // handlers are removed before the property is cleared, so no handler outlives its
                // State.
                var state = GetState(tb);
                if (state == null) return;
                state.Detach();
                tb.ClearValue(StateProperty);
            }
        }

        /// <summary>
        /// _suppressTextChanged blocks the refresh that CommitSelection's own text write would
        /// trigger. _coreAttached makes AttachCore/DetachCore safe to call repeatedly.
        /// _userInitiated stays false until typing, pasting, Backspace/Delete or Ctrl+Space sets
        /// it; until then TextChanged does not open the popup, so text set by code or binding alone
        /// shows nothing.
        /// </summary>
        private sealed class State
        {
            private readonly TextBox _tb;
            private readonly Popup _popup;
            private readonly ListBox _list;
            private bool _suppressTextChanged;
            private bool _coreAttached;
            private bool _userInitiated;

            public State(TextBox tb)
            {
                _tb = tb;

                _list = new ListBox
                {
                    MinWidth = 250,
                    MaxHeight = 200,
                    BorderThickness = new Thickness(1),
                    Padding = new Thickness(0),
                };

                // A click selects the item under the pointer before mouse-up, so CommitSelection
                // sees the clicked entry as SelectedItem.
                _list.PreviewMouseLeftButtonUp += (_, __) => CommitSelection();
                _list.PreviewKeyDown += List_PreviewKeyDown;

                // StaysOpen=false closes the popup on an outside click. Focusable=false keeps
                // keyboard focus in the TextBox, so arrow keys still reach Tb_PreviewKeyDown.
                _popup = new Popup
                {
                    PlacementTarget = _tb,
                    Placement = PlacementMode.Bottom,
                    StaysOpen = false,
                    AllowsTransparency = true,
                    Focusable = false,
                    Child = _list
                };
            }

            private void ApplyTheme()
            {
                _list.Background = GetBrush("VmControlBackground", SystemColors.WindowBrush);
                _list.Foreground = GetBrush("VmControlText", SystemColors.WindowTextBrush);
                _list.BorderBrush = GetBrush("VmControlBorder", SystemColors.ActiveBorderBrush);

                var style = new Style(typeof(ListBoxItem));
                style.Setters.Add(new Setter(Control.BackgroundProperty, Brushes.Transparent));
                style.Setters.Add(new Setter(Control.ForegroundProperty, GetBrush("VmControlText", SystemColors.WindowTextBrush)));
                style.Setters.Add(new Setter(Control.PaddingProperty, new Thickness(6, 2, 6, 2)));

                var hover = new Trigger { Property = ListBoxItem.IsMouseOverProperty, Value = true };
                hover.Setters.Add(new Setter(Control.BackgroundProperty, GetBrush("VmMouseOverBrush", SystemColors.ControlLightBrush)));
                style.Triggers.Add(hover);

                var selected = new Trigger { Property = ListBoxItem.IsSelectedProperty, Value = true };
                selected.Setters.Add(new Setter(Control.BackgroundProperty, GetBrush("VmSelectionBrush", SystemColors.HighlightBrush)));
                selected.Setters.Add(new Setter(Control.ForegroundProperty, GetBrush("VmSelectionTextBrush", SystemColors.HighlightTextBrush)));
                style.Triggers.Add(selected);

                _list.ItemContainerStyle = style;
            }

            /// <summary>
            /// A missing key, a resource that is not a Brush, or an exception during lookup all
            /// yield the fallback brush.
            /// </summary>
            private Brush GetBrush(string key, Brush fallback)
            {
                try
                {
                    return _tb.TryFindResource(key) as Brush ?? fallback;
                }
                catch
                {
                    return fallback;
                }
            }

            private Brush GetSelectionForeground()
            {
                // If the VS selection text key exists, respect it.
                if (_list.TryFindResource("VmSelectionTextBrush") is Brush fg)
                    return fg;

                // Otherwise pick black or white based on selection background brightness.
                if (_list.TryFindResource("VmSelectionBrush") is Brush selBrush && selBrush is SolidColorBrush scb)
                {
                    var c = scb.Color;
                    var luminance = (0.2126 * (c.R / 255.0)) + (0.7152 * (c.G / 255.0)) + (0.0722 * (c.B / 255.0));
                    return luminance > 0.6 ? Brushes.Black : Brushes.White;
                }

                return _list.TryFindResource("VmControlText") as Brush ?? SystemColors.ControlTextBrush;
            }

            /// <summary>
            /// Core handlers are attached at once because the box may already be loaded when
            /// IsEnabled is set. The later Loaded call then finds _coreAttached set and does
            /// nothing.
            /// </summary>
            public void Attach()
            {
                _tb.Loaded += Tb_Loaded;
                _tb.Unloaded += Tb_Unloaded;

                AttachCore();
            }

            /// <summary>
            /// Reverses Attach: the popup is closed first, then the core handlers are removed, then
            /// the lifecycle handlers.
            /// </summary>
            public void Detach()
            {
                Close();
                DetachCore();

                _tb.Loaded -= Tb_Loaded;
                _tb.Unloaded -= Tb_Unloaded;
            }

            private void Tb_Loaded(object sender, RoutedEventArgs e)
            {
                AttachCore();
            }

            /// <summary>
            /// Unloading closes the popup and drops the core handlers, while Loaded stays hooked.
            /// The next Loaded event re-adds them, so a remove-and-re-add cycle keeps the behavior
            /// working.
            /// </summary>
            private void Tb_Unloaded(object sender, RoutedEventArgs e)
            {
                Close();
                DetachCore();
            }

            /// <summary>
            /// Both Attach and Tb_Loaded call this method. The guard stops a second subscription,
            /// which would run every handler twice per event.
            /// </summary>
            private void AttachCore()
            {
                if (_coreAttached) return;
                _coreAttached = true;

                _tb.LostKeyboardFocus += Tb_LostKeyboardFocus;
                _tb.PreviewKeyDown += Tb_PreviewKeyDown;
                _tb.PreviewTextInput += Tb_PreviewTextInput;
                DataObject.AddPastingHandler(_tb, Tb_Pasting);

                _tb.TextChanged += Tb_TextChanged;
                _popup.PlacementTarget = _tb;
            }

            private void DetachCore()
            {
                if (!_coreAttached) return;
                _coreAttached = false;

                _tb.LostKeyboardFocus -= Tb_LostKeyboardFocus;
                _tb.PreviewKeyDown -= Tb_PreviewKeyDown;
                _tb.PreviewTextInput -= Tb_PreviewTextInput;
                DataObject.RemovePastingHandler(_tb, Tb_Pasting);

                _tb.TextChanged -= Tb_TextChanged;
            }

            /// <summary>
            /// Without this check, clicking or tabbing into the list would close the popup before
            /// the selection could be committed.
            /// </summary>
            private void Tb_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
            {
                // Don't close when focus moves into the list.
                if (_list.IsKeyboardFocusWithin) return;
                Close();
            }

            private void Tb_PreviewTextInput(object sender, TextCompositionEventArgs e)
            {
                // Any typed character indicates user intent
                _userInitiated = true;
            }

            private void Tb_Pasting(object sender, DataObjectPastingEventArgs e)
            {
                // Any paste indicates user intent
                _userInitiated = true;
            }

            /// <summary>
            /// Backspace and Delete mark intent before any other check. While the popup is closed,
            /// only Ctrl+Space is consumed and every other key reaches the TextBox normally. While
            /// it is open, the navigation and commit keys are consumed so the caret and focus do
            /// not move.
            /// </summary>
            private void Tb_PreviewKeyDown(object sender, KeyEventArgs e)
            {
                // IMPORTANT: TextChanged often does NOT fire for Backspace/Delete at end-of-text.
                // So we must treat these as user-initiated text edits as well.
                if (e.Key == Key.Back || e.Key == Key.Delete)
                    _userInitiated = true;

                if (!_popup.IsOpen)
                {
                    // Ctrl+Space forces the suggestions open.
                    if (e.Key == Key.Space && (Keyboard.Modifiers & ModifierKeys.Control) == ModifierKeys.Control)
                    {
                        _userInitiated = true;
                        RefreshSuggestions();
                        e.Handled = true;
                    }
                    return;
                }

                switch (e.Key)
                {
                    case Key.Down:
                        if (_list.Items.Count > 0)
                        {
                            // The index is clamped at the last item. With 3 items at index 2,
                            // Min(3, 2) keeps it at 2. From -1 (no selection) it moves to 0.
                            _list.SelectedIndex = Math.Min(_list.SelectedIndex + 1, _list.Items.Count - 1);
                            _list.ScrollIntoView(_list.SelectedItem);
                        }
                        e.Handled = true;
                        break;

                    case Key.Up:
                        if (_list.Items.Count > 0)
                        {
                            // The index is clamped at the first item: from 0 or -1, Max(-1, 0) or
                            // Max(-2, 0) gives 0.
                            _list.SelectedIndex = Math.Max(_list.SelectedIndex - 1, 0);
                            _list.ScrollIntoView(_list.SelectedItem);
                        }
                        e.Handled = true;
                        break;

                    // Tab is consumed, so focus stays in the box. With no selection,
                    // CommitSelection returns early and the popup stays open.
                    case Key.Tab:
                    case Key.Enter:
                        CommitSelection();
                        e.Handled = true;
                        break;

                    case Key.Escape:
                        Close();
                        e.Handled = true;
                        break;
                }
            }

            // Keep handling Enter/Escape when focus is actually in the list.
            private void List_PreviewKeyDown(object sender, KeyEventArgs e)
            {
                // Mirrors the TextBox keys for the case where focus has moved into the list.
                // Escape also sends focus back to the TextBox so typing can continue.
                if (e.Key == Key.Enter || e.Key == Key.Tab)
                {
                    CommitSelection();
                    e.Handled = true;
                    return;
                }

                if (e.Key == Key.Escape)
                {
                    Close();
                    _tb.Focus();
                    e.Handled = true;
                }
            }

            /// <summary>
            /// Returns early during CommitSelection's own write, and for changes made before any
            /// user edit was seen.
            /// </summary>
            private void Tb_TextChanged(object sender, TextChangedEventArgs e)
            {
                if (_suppressTextChanged) return;

                // Only show suggestions when the user typed/pasted/deleted.
                if (!_userInitiated)
                    return;

                RefreshSuggestions();
            }

            /// <summary>
            /// Environment variables are expanded first, so a path such as "%TEMP%\" is matched as
            /// its full value. Text shorter than 2 characters, for example "C", closes the popup.
            /// "C:" passes the length check, but it has no slash, so the base directory is empty,
            /// no suggestions are found and the popup closes.
            /// </summary>
            private void RefreshSuggestions()
            {
                var raw = _tb.Text ?? string.Empty;
                var expanded = Environment.ExpandEnvironmentVariables(raw);

                // VS pattern: only start suggesting once user typed a little.
                if (expanded.Length < 2)
                {
                    Close();
                    return;
                }

                // With the default 20, Max(5, 20) allows up to 20 suggestions; a setting of 0
                // becomes 5.
                var max = Math.Max(5, FolderAutoCompleteBehavior.GetMaxSuggestions(_tb));
                var suggestions = GetFolderSuggestions(expanded, max);

                if (suggestions.Count == 0)
                {
                    Close();
                    return;
                }

                // The first entry is preselected, so Enter right after typing commits it.
                _list.ItemsSource = suggestions;
                _list.SelectedIndex = 0;
                _popup.IsOpen = true;
            }

            private void CommitSelection()
            {
                // A missing, non-string or empty selection leaves the text unchanged and the popup
                // open.
                if (_list.SelectedItem is not string sel || string.IsNullOrEmpty(sel))
                    return;

                // The flag stops Tb_TextChanged from reopening the popup with the children of the
                // folder just committed. The finally block clears it even if the write throws.
                _suppressTextChanged = true;
                try
                {
                    _tb.Text = sel;
                    // The committed value is the full enumerated path in its expanded form. For
                    // example, "C:\Us" becomes "C:\Users", and any %VAR% text is replaced by its
                    // value.
                    _tb.CaretIndex = _tb.Text.Length;
                }
                finally
                {
                    _suppressTextChanged = false;
                }

                Close();
            }

            /// <summary>
            /// Clearing ItemsSource drops stale entries. Calling Close when the popup is already
            /// closed is harmless.
            /// </summary>
            private void Close()
            {
                _popup.IsOpen = false;
                _list.ItemsSource = null;
            }

            /// <summary>
            /// Worked example for "C:\Us": the base is "C:\" and the leaf is "Us". The children of
            /// C:\ are enumerated, and those whose names start with "Us" (case-insensitive) are
            /// kept, up to max.
            /// </summary>
            private static List<string> GetFolderSuggestions(string text, int max)
            {
                var results = new List<string>();

                try
                {
                    // base = everything up to and including last slash
                    var baseDir = GetBaseDirectory(text);

                    // A relative base such as "src\" is checked against the process's current
                    // directory.
                    if (string.IsNullOrEmpty(baseDir) || !Directory.Exists(baseDir))
                        return results;

                    // Leaf filter for matching, e.g.
                    //  C:\Users\  -> ""
                    //  C:\Us      -> "Us"
                    var typedLeaf = GetTypedLeaf(text);

                    // Enumeration is lazy, so Take(max) stops reading the directory once enough
                    // names match. If an IO or access error occurs partway through, the catch
                    // returns the entries collected so far.
                    IEnumerable<string> dirs = Directory.EnumerateDirectories(baseDir);

                    // Filter when the user has typed a leaf
                    if (!string.IsNullOrEmpty(typedLeaf))
                        dirs = dirs.Where(d =>
                            Path.GetFileName(d).StartsWith(typedLeaf, StringComparison.OrdinalIgnoreCase));

                    foreach (var d in dirs.Take(max))
                        results.Add(d);
                }
                catch
                {
                    // never break typing because of a drive/IO issue
                }

                return results;
            }

            // What the user typed after the last slash (used for Starts-with filtering)
            private static string GetTypedLeaf(string text)
            {
                // Forward slashes are normalized, so "C:/Us" behaves like "C:\Us".
                var normalized = text.Replace('/', '\\');

                var lastSlash = normalized.LastIndexOf('\\');

                // GetBaseDirectory returns empty for slash-free text, so the filter is never
                // reached in that case.
                if (lastSlash < 0)
                    return normalized; // e.g. "C:" or "Us"

                if (lastSlash == normalized.Length - 1)
                    return string.Empty; // e.g. "C:\Users\"

                return normalized.Substring(lastSlash + 1);
            }

            // Base directory is everything up to and including last slash
            private static string GetBaseDirectory(string text)
            {
                // Normalizes slashes the same way as GetTypedLeaf, so the base and the leaf split
                // at the same point. Example: "D:/src/ap" gives the base "D:\src\" and the leaf
                // "ap".
                var normalized = text.Replace('/', '\\');

                // If they already typed a trailing slash, the whole thing IS the base
                if (normalized.EndsWith("\\", StringComparison.Ordinal))
                    return normalized;

                // Everything after this slash is the leaf that GetTypedLeaf returns.
                var lastSlash = normalized.LastIndexOf('\\');

                // No slash at all (partial drive letter), can't enumerate yet
                if (lastSlash < 0)
                    return string.Empty;

                // Keep everything up to and including the last slash
                return normalized.Substring(0, lastSlash + 1);
            }
        }
    }
}
