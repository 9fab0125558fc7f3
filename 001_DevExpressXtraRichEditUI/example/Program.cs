// A host of the formatting bar items: it puts a rich edit control and the items together, invokes a
// few items on a selection as a user does, and prints the resulting text and format.
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraBars;
using DevExpress.XtraEditors;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.UI;

static class Program {
    [STAThread]
    static void Main() {
        Form form = new Form();
        RichEditControl control = new RichEditControl();
        control.Dock = DockStyle.Fill;
        form.Controls.Add(control);
        form.Show();
        control.Focus();
        Application.DoEvents();
        BarManager manager = new BarManager();
        control.Text = "Hello world\nSecond line";

        control.Select(6, 5);
        new ToggleFontBoldItem(manager, "Bold") { RichEditControl = control }.PerformClick();
        new ToggleParagraphAlignmentCenterItem(manager, "Center") { RichEditControl = control }.PerformClick();
        Edit(new ChangeFontNameItem(manager, "Font") { RichEditControl = control }, FontFamily.GenericSerif.Name);
        Edit(new ChangeFontSizeItem(manager, "Size") { RichEditControl = control }, "14");
        Print(control);

        control.Select(12, 11);
        Edit(new ChangeFontSizeItem(manager, "Size") { RichEditControl = control }, "2000");
        new ToggleNumberingListItem(manager, "Numbering") { RichEditControl = control }.PerformClick();
        Print(control);
        form.Close();
    }
    // Types a value into the item's editor and leaves it, as a user does in the bar.
    static void Edit<T>(RichEditFormattingEditItemBase<T> item, object value) {
        ComboBoxEdit editor = item.Edit.CreateEditor();
        editor.EditValue = value;
        if (!editor.DoValidate())
            Console.WriteLine("{0} {1} rejected: {2}", item.Caption, value, editor.ErrorText);
    }
    static void Print(RichEditControl control) {
        Font font = control.SelectionFont;
        Console.WriteLine("text: {0}", control.Text.Replace("\n", "|"));
        Console.WriteLine("selection \"{0}\": {1} {2}pt {3}, {4}", control.SelectedText, font.Name, font.SizeInPoints, font.Style, control.SelectionAlignment);
    }
}
