// Stand-in for the outside command layer of the rich text editor that part 001's items create: a
// command executes on the control's selection; a formatting is a paragraph style, by its index in a
// small fixed table (Normal, Heading 1, Heading 2), applied to the selected paragraphs.
using System;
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
    // A command that does its work on the control and then lets the items bound to the control update.
    public class RichEditControlCommand : Command {
        readonly RichEditControl control;
        readonly Action<RichEditControl> change;
        internal RichEditControlCommand(RichEditControl control, Action<RichEditControl> change) {
            this.control = control;
            this.change = change;
        }
        public override void Execute() {
            change(control);
            control.RaiseUpdateUI();
        }
    }
    public class ChangeFontNameCommand : RichEditControlCommand {
        public ChangeFontNameCommand(RichEditControl control, string fontName)
            : base(control, c => c.ApplyFont(fontName, null, null)) {
        }
    }
    public class ChangeFontSizeCommand : RichEditControlCommand {
        public ChangeFontSizeCommand(RichEditControl control, int fontSize)
            : base(control, c => c.ApplyFont(null, fontSize, null)) {
        }
    }
    public class ChangeFormattingCommand : RichEditControlCommand {
        public ChangeFormattingCommand(RichEditControl control, IXtraRichEditFormatting formatting)
            : base(control, c => formatting.Apply(c)) {
        }
    }
}
namespace DevExpress.XtraRichEdit {
    public interface IXtraRichEditFormatting {
        void Apply(RichEditControl control);
    }
    public class ParagraphStyleFormatting : IXtraRichEditFormatting {
        static readonly float[] Sizes = { 0, 16, 13 };
        readonly Font font;
        public ParagraphStyleFormatting(RichEditControl control, int styleIndex) {
            font = styleIndex == 0 ? control.Font : new Font(control.Font.FontFamily, Sizes[styleIndex], FontStyle.Bold);
        }
        public void Apply(RichEditControl control) {
            int start = control.SelectionStart, length = control.SelectionLength;
            string text = control.Text;
            int first = start == 0 ? 0 : text.LastIndexOf('\n', start - 1) + 1;
            int last = text.IndexOf('\n', start + length);
            control.Select(first, (last < 0 ? text.Length : last) - first);
            control.SelectionFont = font;
            control.Select(start, length);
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

    // Editors of the font size and style boxes; they keep their control.
    public class RepositoryItemRichEditFontSizeEdit : RepositoryItem {
        public RichEditControl Control { get; set; }
    }
    public class RepositoryItemRichEditStyleEdit : RepositoryItem {
        public RichEditControl Control { get; set; }
    }
}
