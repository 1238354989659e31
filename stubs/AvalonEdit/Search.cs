// Stand-in for AvalonEdit's SearchPanel (ICSharpCode.AvalonEdit.Search): Ctrl+F in the text area opens a small
// search box; Enter or F3 selects the next match (ignoring case), Escape closes it.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using ICSharpCode.AvalonEdit.Editing;

namespace ICSharpCode.AvalonEdit.Search
{
    public class SearchPanel : Popup
    {
        private readonly TextArea _TextArea;
        private readonly TextBox _SearchBox = new() { MinWidth = 160 };

        private SearchPanel(TextArea textArea)
        {
            _TextArea = textArea;
            PlacementTarget = textArea;
            Placement = PlacementMode.Relative;
            StaysOpen = true;
            Child = new Border { BorderThickness = new Thickness(1), BorderBrush = SystemColors.ActiveBorderBrush, Background = SystemColors.ControlBrush, Padding = new Thickness(4), Child = _SearchBox };
            _SearchBox.KeyDown += (_, e) => OnKey(e);
            textArea.PreviewKeyDown += (_, e) =>
            {
                if (e.Key == Key.F && (Keyboard.Modifiers & ModifierKeys.Control) != 0) Open();
                else OnKey(e);
            };
        }

        public static SearchPanel Install(TextArea textArea) => new(textArea);

        private void Open()
        {
            var selected = _TextArea.Box.SelectedText;
            if (!string.IsNullOrEmpty(selected) && !selected.Contains('\n')) _SearchBox.Text = selected;
            HorizontalOffset = Math.Max(0, _TextArea.ActualWidth - 180);
            IsOpen = true;
            _SearchBox.Focus();
            _SearchBox.SelectAll();
        }

        /// <summary>Selects the next match after the current selection, starting again at the top after the last one.</summary>
        private void FindNext()
        {
            var text = _TextArea.Document?.Text ?? "";
            var pattern = _SearchBox.Text;
            if (pattern.Length == 0) return;
            var box = _TextArea.Box;
            var start = Math.Min(box.SelectionStart + box.SelectionLength, text.Length);
            var index = text.IndexOf(pattern, start, StringComparison.OrdinalIgnoreCase);
            if (index < 0) index = text.IndexOf(pattern, StringComparison.OrdinalIgnoreCase);
            if (index < 0) return;
            box.Select(index, pattern.Length);
            box.ScrollToLine(box.GetLineIndexFromCharacterIndex(index));
        }

        private void OnKey(KeyEventArgs e)
        {
            if (e.Key == Key.F3 || (e.Key == Key.Enter && IsOpen && _SearchBox.IsKeyboardFocused)) FindNext();
            else if (e.Key == Key.Escape && IsOpen) IsOpen = false;
            else return;
            e.Handled = true;
        }
    }
}
