// Stand-in for the outside editors that part 001's edit items use: a repository item describes an
// editor and raises the validation events of every editor it creates; ComboBoxEdit is a Windows Forms
// ComboBox with an edit value and an error text.
using System;
using System.ComponentModel;

namespace DevExpress.XtraEditors.Repository {
    public class RepositoryItem {
        public event CancelEventHandler Validating;
        public event EventHandler Validated;
        public ComboBoxEdit CreateEditor() {
            return new ComboBoxEdit(this);
        }
        internal void RaiseValidating(ComboBoxEdit editor, CancelEventArgs e) {
            if (Validating != null)
                Validating(editor, e);
        }
        internal void RaiseValidated(ComboBoxEdit editor) {
            if (Validated != null)
                Validated(editor, EventArgs.Empty);
        }
    }
    public class RepositoryItemFontEdit : RepositoryItem {
    }
}
namespace DevExpress.XtraEditors {
    using DevExpress.XtraEditors.Repository;

    public class ComboBoxEdit : System.Windows.Forms.ComboBox {
        readonly RepositoryItem properties;
        object editValue;
        public ComboBoxEdit(RepositoryItem properties) {
            this.properties = properties;
        }
        public string ErrorText { get; set; }
        public object EditValue {
            get { return editValue; }
            set { editValue = value; Text = Convert.ToString(value); }
        }
        protected override void OnValidating(CancelEventArgs e) {
            base.OnValidating(e);
            properties.RaiseValidating(this, e);
        }
        protected override void OnValidated(EventArgs e) {
            base.OnValidated(e);
            properties.RaiseValidated(this);
        }
        // What leaving the editor does: validates the value and, when no handler cancels, hands it on.
        public bool DoValidate() {
            ErrorText = "";
            CancelEventArgs e = new CancelEventArgs();
            OnValidating(e);
            if (e.Cancel)
                return false;
            OnValidated(EventArgs.Empty);
            return true;
        }
    }
}
