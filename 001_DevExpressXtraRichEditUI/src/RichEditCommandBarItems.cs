using System;
using System.ComponentModel;
using DevExpress.XtraRichEdit.Commands;

namespace DevExpress.XtraRichEdit.UI {
    // Markers by which a host picks the items of one bar.
    public interface IRichEditControlCommonBarItem {
    }
    public interface IRichEditControlFontBarItem {
    }
    public interface IRichEditControlParagraphBarItem {
    }
    public interface IRichEditControlClipboardBarItem {
    }
    public interface IRichEditControlStylesBarItem {
    }

    // A bar item bound to a rich edit control: it follows the control's events and is enabled while it has one.
    public abstract class RichEditControlBarItem : DevExpress.XtraBars.BarItem {
        RichEditControl richEditControl;
        public RichEditControl RichEditControl {
            get { return richEditControl; }
            set {
                if (richEditControl == value)
                    return;
                if (richEditControl != null)
                    UnsubscribeControlEvents();
                richEditControl = value;
                if (richEditControl != null)
                    SubscribeControlEvents();
                OnRichEditChanged();
                UpdateItemGroupIndex();
                UpdateItemVisibility();
            }
        }
        protected virtual void OnRichEditChanged() {
        }
        protected internal virtual void SubscribeControlEvents() {
        }
        protected internal virtual void UnsubscribeControlEvents() {
        }
        protected virtual void UpdateItemGroupIndex() {
        }
        protected virtual void UpdateItemVisibility() {
            Enabled = RichEditControl != null;
        }
    }
    // A bar button bound to a rich edit control: a click executes the command that CommandId names on it.
    public abstract class RichEditCommandBarButtonItem : RichEditControlBarItem {
        protected RichEditCommandBarButtonItem() {
        }
        protected RichEditCommandBarButtonItem(string caption) {
            Caption = caption;
        }
        protected RichEditCommandBarButtonItem(DevExpress.XtraBars.BarManager manager) {
            Manager = manager;
        }
        protected RichEditCommandBarButtonItem(DevExpress.XtraBars.BarManager manager, string caption) {
            Manager = manager;
            Caption = caption;
        }
        protected internal abstract RichEditCommandId CommandId { get; }
        protected override void OnClick() {
            InvokeCommand();
        }
        protected virtual void InvokeCommand() {
            if (RichEditControl != null)
                RichEditControl.CreateCommand(CommandId).Execute();
        }
    }
    // A bar check item bound to a rich edit control: each click toggles the format that CommandId names.
    public abstract class RichEditCommandBarCheckItem : RichEditCommandBarButtonItem {
        protected RichEditCommandBarCheckItem() {
        }
        protected RichEditCommandBarCheckItem(string caption)
            : base(caption) {
        }
        protected RichEditCommandBarCheckItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        protected RichEditCommandBarCheckItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
    }
    // A bar edit item bound to a rich edit control: a value that passes OnEditValidating becomes EditValue
    // and the command made from it is executed on the control.
    public abstract class RichEditCommandBarEditItem<T> : RichEditControlBarItem {
        DevExpress.XtraEditors.Repository.RepositoryItem edit;
        protected RichEditCommandBarEditItem() {
            ItemShortcut = GetDefaultShortcutKeys();
        }
        protected RichEditCommandBarEditItem(string caption)
            : this() {
            Caption = caption;
        }
        protected RichEditCommandBarEditItem(DevExpress.XtraBars.BarManager manager)
            : this() {
            Manager = manager;
        }
        protected RichEditCommandBarEditItem(DevExpress.XtraBars.BarManager manager, string caption)
            : this(manager) {
            Caption = caption;
        }
        public object EditValue { get; set; }
        public DevExpress.XtraEditors.Repository.RepositoryItem Edit {
            get {
                if (edit == null) {
                    edit = CreateEdit();
                    edit.Validating += OnEditValidating;
                    edit.Validated += OnEditValidated;
                }
                return edit;
            }
        }
        protected abstract DevExpress.XtraEditors.Repository.RepositoryItem CreateEdit();
        protected abstract DevExpress.Utils.Commands.Command CreateCommand();
        protected virtual System.Windows.Forms.Keys GetDefaultShortcutKeys() {
            return System.Windows.Forms.Keys.None;
        }
        protected virtual void OnEditValidating(object sender, CancelEventArgs e) {
        }
        void OnEditValidated(object sender, EventArgs e) {
            EditValue = ((DevExpress.XtraEditors.ComboBoxEdit)sender).EditValue;
            InvokeCommand();
        }
        protected virtual void InvokeCommand() {
            DevExpress.Utils.Commands.Command command = CreateCommand();
            if (command != null)
                command.Execute();
        }
    }
    // Inserts a page break at the selection of its control.
    public class InsertPageBreakItem : RichEditCommandBarButtonItem {
        public InsertPageBreakItem() {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.InsertPageBreak; } }
    }
}
