// Stand-in for the outside command layer of the rich text editor that part 001's items create: a
// command executes on the control's selection; a formatting is a paragraph style out of a small fixed
// table (Normal, Heading 1, Heading 2) applied to the selected paragraphs.
using System.Drawing;

namespace DevExpress.Utils.Commands {
    public abstract class Command {
        public abstract void Execute();
    }
}
namespace DevExpress.Utils.Design {
    // The namespace is imported by part 001 and holds nothing it uses.
    internal static class NamespacePlaceholder {
    }
}
namespace DevExpress.XtraRichEdit.Commands {
    using DevExpress.Utils.Commands;

    public enum RichEditCommandId {
        FileNew, FileOpen, FileSave, FileSaveAs,
        ToggleFontBold, ToggleFontItalic, ToggleFontUnderline, ToggleFontDoubleUnderline,
        ToggleFontStrikeout, ToggleFontDoubleStrikeout, ToggleFontSuperscript, ToggleFontSubscript,
        IncreaseFontSize, DecreaseFontSize,
        ToggleParagraphAlignmentLeft, ToggleParagraphAlignmentCenter, ToggleParagraphAlignmentRight,
        ToggleParagraphAlignmentJustify, ToggleShowWhitespace,
        ToggleNumberingListItem, ToggleMultilevelListItem, ToggleBulletedListItem, IncreaseIndent, DecreaseIndent,
        CopySelection, PasteSelection, CutSelection, InsertPageBreak
    }
    class RichEditIdCommand : Command {
        readonly RichEditControl control;
        readonly RichEditCommandId id;
        public RichEditIdCommand(RichEditControl control, RichEditCommandId id) {
            this.control = control;
            this.id = id;
        }
        public override void Execute() {
            control.Execute(id);
        }
    }
    public class ChangeFontNameCommand : Command {
        readonly RichEditControl control;
        readonly string fontName;
        public ChangeFontNameCommand(RichEditControl control, string fontName) {
            this.control = control;
            this.fontName = fontName;
        }
        public override void Execute() {
            control.ApplyFont(fontName, null, null);
            control.RaiseUpdateUI();
        }
    }
    public class ChangeFontSizeCommand : Command {
        readonly RichEditControl control;
        readonly int fontSize;
        public ChangeFontSizeCommand(RichEditControl control, int fontSize) {
            this.control = control;
            this.fontSize = fontSize;
        }
        public override void Execute() {
            control.ApplyFont(null, fontSize, null);
            control.RaiseUpdateUI();
        }
    }
    public class ChangeFormattingCommand : Command {
        readonly RichEditControl control;
        readonly IXtraRichEditFormatting formatting;
        public ChangeFormattingCommand(RichEditControl control, IXtraRichEditFormatting formatting) {
            this.control = control;
            this.formatting = formatting;
        }
        public override void Execute() {
            formatting.Apply(control);
            control.RaiseUpdateUI();
        }
    }
}
namespace DevExpress.XtraRichEdit {
    public interface IXtraRichEditFormatting {
        void Apply(RichEditControl control);
    }
    public class ParagraphStyleFormatting : IXtraRichEditFormatting {
        static readonly string[] Names = { "Normal", "Heading 1", "Heading 2" };
        static readonly float[] Sizes = { 0, 16, 13 };
        readonly Font font;
        internal static int StyleCount { get { return Names.Length; } }
        public ParagraphStyleFormatting(RichEditControl control, int styleIndex) {
            Name = Names[styleIndex];
            font = styleIndex == 0 ? control.Font : new Font(control.Font.FontFamily, Sizes[styleIndex], FontStyle.Bold);
        }
        public string Name { get; private set; }
        public void Apply(RichEditControl control) {
            int start = control.SelectionStart, length = control.SelectionLength;
            string text = control.Text;
            int first = start == 0 ? 0 : text.LastIndexOf('\n', start - 1) + 1;
            int last = text.IndexOf('\n', start + length);
            control.Select(first, (last < 0 ? text.Length : last) - first);
            control.SelectionFont = font;
            control.Select(start, length);
        }
        public override string ToString() {
            return Name;
        }
    }
}
namespace DevExpress.XtraRichEdit.Localization {
    public enum XtraRichEditStringId {
        FontSizeValidationFailureError, FontSizeIsNotCorrectNumberError, StyleIsNotCorrectError
    }
    public static class XtraRichEditLocalizer {
        public static string GetString(XtraRichEditStringId id) {
            switch (id) {
                case XtraRichEditStringId.FontSizeValidationFailureError: return "The font size must lie between {0} and {1}.";
                case XtraRichEditStringId.FontSizeIsNotCorrectNumberError: return "The font size is not a whole number.";
                default: return "The value is not a paragraph style.";
            }
        }
    }
}
namespace DevExpress.XtraRichEdit.Design {
    using DevExpress.XtraEditors.Repository;

    // Editors of the font size and style boxes; they keep their control, and the style box offers its styles.
    public class RepositoryItemRichEditFontSizeEdit : RepositoryItem {
        public RichEditControl Control { get; set; }
    }
    public class RepositoryItemRichEditStyleEdit : RepositoryItem {
        public RichEditControl Control { get; set; }
        public override DevExpress.XtraEditors.ComboBoxEdit CreateEditor() {
            DevExpress.XtraEditors.ComboBoxEdit editor = base.CreateEditor();
            for (int i = 0; i < ParagraphStyleFormatting.StyleCount && Control != null; i++)
                editor.Items.Add(new ParagraphStyleFormatting(Control, i));
            return editor;
        }
    }
}
