// Stand-in for AvalonEdit's document model (ICSharpCode.AvalonEdit.Document): the text, its lines and an undo
// stack of earlier texts.
using System;
using System.Collections.Generic;

namespace ICSharpCode.AvalonEdit.Document
{
    public class TextDocument
    {
        private string _Text = "";

        public TextDocument()
        {
            UndoStack = new UndoStack(this);
        }

        public event EventHandler TextChanged;

        public string Text
        {
            get => _Text;
            // A null value becomes empty text in this stub, and Replace treats null text the same
            // way; AvalonEdit throws ArgumentNullException in both cases.
            set => Replace(0, _Text.Length, value ?? "");
        }

        public int TextLength => _Text.Length;

        public int LineCount => GetLines().Count;

        public UndoStack UndoStack { get; }

        public char GetCharAt(int offset) => _Text[offset];

        public void Insert(int offset, string text) => Replace(offset, 0, text);

        public void Replace(int offset, int length, string text)
        {
            var newText = _Text.Remove(offset, length).Insert(offset, text ?? "");
            if (newText == _Text) return;
            UndoStack.Push(_Text);
            SetText(newText);
        }

        /// <summary>The line with the given number, counted from 1.</summary>
        public DocumentLine GetLineByNumber(int number)
        {
            var lines = GetLines();
            if (number < 1 || number > lines.Count) throw new ArgumentOutOfRangeException(nameof(number), number, "Line number out of range");
            return lines[number - 1];
        }

        public DocumentLine GetLineByOffset(int offset)
        {
            foreach (var line in GetLines())
            {
                if (offset <= line.EndOffset) return line;
            }
            throw new ArgumentOutOfRangeException(nameof(offset), offset, "Offset out of range");
        }

        internal void SetText(string text)
        {
            _Text = text;
            TextChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Splits the text at "\r\n", "\n" and "\r"; an empty text has one empty line.</summary>
        private List<DocumentLine> GetLines()
        {
            var lines = new List<DocumentLine>();
            var start = 0;
            for (var i = 0; i < _Text.Length; i++)
            {
                if (_Text[i] != '\r' && _Text[i] != '\n') continue;
                var delimiter = _Text[i] == '\r' && i + 1 < _Text.Length && _Text[i + 1] == '\n' ? 2 : 1;
                lines.Add(new DocumentLine(lines.Count + 1, start, i - start));
                i += delimiter - 1;
                start = i + 1;
            }
            lines.Add(new DocumentLine(lines.Count + 1, start, _Text.Length - start));
            return lines;
        }
    }

    public class DocumentLine
    {
        internal DocumentLine(int lineNumber, int offset, int length)
        {
            LineNumber = lineNumber;
            Offset = offset;
            Length = length;
        }

        public int LineNumber { get; }

        public int Offset { get; }

        /// <summary>The length without the line break.</summary>
        public int Length { get; }

        public int EndOffset => Offset + Length;
    }

    /// <summary>Keeps the texts before each change, so changes can be undone and redone.</summary>
    public class UndoStack
    {
        private readonly TextDocument _Document;
        private readonly Stack<string> _Undo = new();
        private readonly Stack<string> _Redo = new();

        internal UndoStack(TextDocument document) => _Document = document;

        public bool CanUndo => _Undo.Count > 0;

        public bool CanRedo => _Redo.Count > 0;

        public void Undo()
        {
            if (!CanUndo) return;
            _Redo.Push(_Document.Text);
            _Document.SetText(_Undo.Pop());
        }

        public void Redo()
        {
            if (!CanRedo) return;
            _Undo.Push(_Document.Text);
            _Document.SetText(_Redo.Pop());
        }

        public void ClearAll()
        {
            _Undo.Clear();
            _Redo.Clear();
        }

        internal void Push(string previousText)
        {
            _Undo.Push(previousText);
            _Redo.Clear();
        }
    }
}
