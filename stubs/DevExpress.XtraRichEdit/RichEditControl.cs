// Stand-in for the outside rich text editor control that part 001's items drive. It is not the editor
// engine: a plain Windows Forms RichTextBox that carries out each command id on its selection. What a
// RichTextBox cannot hold is done in the plainest way: double underline and double strikeout are single,
// justify aligns left, indents are leading tabs, list marks are text, show-whitespace does nothing,
// a page break is a form feed, and super/subscript use SelectionCharOffset (which Mono ignores).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using DevExpress.Utils.Commands;
using DevExpress.XtraRichEdit.Commands;

namespace DevExpress.XtraRichEdit {
    public class RichEditControl : RichTextBox {
        static readonly Regex ParagraphStart = new Regex(@"^(\t*)(• |\d+(\.\d+)*\. )?");
        string fileName;
        public event EventHandler UpdateUI;

        public Command CreateCommand(RichEditCommandId id) {
            return new RichEditControlCommand(this, c => c.Execute(id));
        }
        protected override void OnSelectionChanged(EventArgs e) {
            base.OnSelectionChanged(e);
            RaiseUpdateUI();
        }
        protected override void OnGotFocus(EventArgs e) {
            base.OnGotFocus(e);
            RaiseUpdateUI();
        }
        protected override void OnLostFocus(EventArgs e) {
            base.OnLostFocus(e);
            RaiseUpdateUI();
        }
        internal void RaiseUpdateUI() {
            if (UpdateUI != null)
                UpdateUI(this, EventArgs.Empty);
        }

        internal void Execute(RichEditCommandId id) {
            switch (id) {
                case RichEditCommandId.FileNew: Clear(); fileName = null; break;
                case RichEditCommandId.FileOpen: UseFileFromDialog(new OpenFileDialog(), LoadFile); break;
                case RichEditCommandId.FileSave: if (fileName == null) UseFileFromDialog(new SaveFileDialog(), SaveFile); else SaveFile(fileName, StreamTypeOf(fileName)); break;
                case RichEditCommandId.FileSaveAs: UseFileFromDialog(new SaveFileDialog(), SaveFile); break;
                case RichEditCommandId.ToggleFontBold: ToggleFontStyle(FontStyle.Bold); break;
                case RichEditCommandId.ToggleFontItalic: ToggleFontStyle(FontStyle.Italic); break;
                case RichEditCommandId.ToggleFontUnderline:
                case RichEditCommandId.ToggleFontDoubleUnderline: ToggleFontStyle(FontStyle.Underline); break;
                case RichEditCommandId.ToggleFontStrikeout:
                case RichEditCommandId.ToggleFontDoubleStrikeout: ToggleFontStyle(FontStyle.Strikeout); break;
                case RichEditCommandId.ToggleFontSuperscript: SelectionCharOffset = SelectionCharOffset > 0 ? 0 : 4; break;
                case RichEditCommandId.ToggleFontSubscript: SelectionCharOffset = SelectionCharOffset < 0 ? 0 : -4; break;
                // This stub changes the font size by one point, and a decrease stops at 1; in
                // DevExpress these two commands step to the next larger or smaller predefined
                // size.
                case RichEditCommandId.IncreaseFontSize: ApplyFont(null, CurrentFont.SizeInPoints + 1, null); break;
                case RichEditCommandId.DecreaseFontSize: ApplyFont(null, Math.Max(1, CurrentFont.SizeInPoints - 1), null); break;
                case RichEditCommandId.ToggleParagraphAlignmentLeft:
                case RichEditCommandId.ToggleParagraphAlignmentJustify: SelectionAlignment = HorizontalAlignment.Left; break;
                case RichEditCommandId.ToggleParagraphAlignmentCenter: ToggleAlignment(HorizontalAlignment.Center); break;
                case RichEditCommandId.ToggleParagraphAlignmentRight: ToggleAlignment(HorizontalAlignment.Right); break;
                case RichEditCommandId.ToggleNumberingListItem:
                case RichEditCommandId.ToggleMultilevelListItem:
                case RichEditCommandId.ToggleBulletedListItem: ToggleListMarks(id); break;
                case RichEditCommandId.IncreaseIndent: ChangeParagraphStarts((tabs, mark, i) => "\t" + tabs + mark); break;
                case RichEditCommandId.DecreaseIndent: ChangeParagraphStarts((tabs, mark, i) => (tabs.Length > 0 ? tabs.Substring(1) : tabs) + mark); break;
                case RichEditCommandId.CopySelection: Copy(); break;
                case RichEditCommandId.PasteSelection: Paste(); break;
                case RichEditCommandId.CutSelection: Cut(); break;
                case RichEditCommandId.InsertPageBreak: SelectedText = "\f"; break;
            }
        }

        Font CurrentFont { get { return SelectionFont ?? Font; } }
        internal void ApplyFont(string name, float? size, FontStyle? style) {
            Font font = CurrentFont;
            SelectionFont = new Font(name ?? font.Name, size ?? font.SizeInPoints, style ?? font.Style);
        }
        void ToggleFontStyle(FontStyle style) {
            ApplyFont(null, null, CurrentFont.Style ^ style);
        }
        void ToggleAlignment(HorizontalAlignment alignment) {
            SelectionAlignment = SelectionAlignment == alignment ? HorizontalAlignment.Left : alignment;
        }
        // Marks every paragraph of the selection; when each already has the mark the command gives, removes them.
        void ToggleListMarks(RichEditCommandId id) {
            int[] levels = new int[10];
            Func<string, int, string> markOf = (tabs, i) => {
                if (id == RichEditCommandId.ToggleBulletedListItem)
                    return "• ";
                if (id == RichEditCommandId.ToggleNumberingListItem)
                    return (i + 1) + ". ";
                int level = Math.Min(tabs.Length, levels.Length - 1);
                levels[level]++;
                Array.Clear(levels, level + 1, levels.Length - level - 1);
                return string.Join(".", Array.ConvertAll(levels, n => n.ToString()), 0, level + 1) + ". ";
            };
            bool allMarked = true;
            ChangeParagraphStarts((tabs, mark, i) => { allMarked &= mark == markOf(tabs, i); return tabs + mark; });
            Array.Clear(levels, 0, levels.Length);
            ChangeParagraphStarts((tabs, mark, i) => tabs + (allMarked ? "" : markOf(tabs, i)));
        }
        // Rewrites the leading tabs and list mark of each paragraph the selection touches, then selects them.
        void ChangeParagraphStarts(Func<string, string, int, string> change) {
            string text = Text;
            int end = SelectionStart + SelectionLength;
            List<int> starts = new List<int>();
            for (int p = SelectionStart == 0 ? 0 : text.LastIndexOf('\n', SelectionStart - 1) + 1; ; ) {
                starts.Add(p);
                int next = text.IndexOf('\n', p);
                if (next < 0 || next >= end)
                    break;
                p = next + 1;
            }
            string[] changed = new string[starts.Count];
            Match[] found = new Match[starts.Count];
            for (int i = 0; i < starts.Count; i++) {
                found[i] = ParagraphStart.Match(text.Substring(starts[i]));
                changed[i] = change(found[i].Groups[1].Value, found[i].Groups[2].Value, i);
            }
            int delta = 0;
            for (int i = starts.Count - 1; i >= 0; i--) {
                if (changed[i] == found[i].Value)
                    continue;
                Select(starts[i], found[i].Length);
                SelectedText = changed[i];
                delta += changed[i].Length - found[i].Length;
            }
            Select(starts[0], Math.Max(end + delta - starts[0], 0));
        }
        // Asks for a rich text or text file; when one is chosen, loads or saves it and keeps its name.
        void UseFileFromDialog(FileDialog dialog, Action<string, RichTextBoxStreamType> use) {
            using (dialog) {
                dialog.Filter = "Rich text (*.rtf)|*.rtf|Text (*.txt)|*.txt";
                if (dialog.ShowDialog(FindForm()) != DialogResult.OK)
                    return;
                use(dialog.FileName, StreamTypeOf(dialog.FileName));
                fileName = dialog.FileName;
            }
        }
        static RichTextBoxStreamType StreamTypeOf(string path) {
            return path.EndsWith(".rtf", StringComparison.OrdinalIgnoreCase) ? RichTextBoxStreamType.RichText : RichTextBoxStreamType.PlainText;
        }
    }
}
