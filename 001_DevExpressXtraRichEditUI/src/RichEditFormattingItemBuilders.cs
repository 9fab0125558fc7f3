/*
 * Defines the bar items that drive a RichEditControl from an XtraBars BarManager. It includes a
 * builder that supplies one page-break item, three base classes for button, check and editor
 * items, and many concrete items that each select one RichEditCommandId. The three bases share one
 * pattern. Once control events are subscribed, they listen to the control's UpdateUI event and
 * rerun UpdateItemVisibility. They then force Enabled off whenever the control lacks focus and the
 * bar manager has no active in-bar editor. Check and editor items also refresh right after their
 * command runs, and the font-size and style editors cancel validation of bad input with a
 * localized message.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.ComponentModel;
using DevExpress.Utils.Design;
using DevExpress.XtraRichEdit.Commands;

namespace DevExpress.XtraRichEdit.UI {
    /// <summary>
    /// Builder that hands bar items to its caller; it contributes exactly one item, produced by an
    /// overridable factory method.
    /// </summary>
    public class RichEditPagesItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
        /// <summary>
        /// Appends rather than replaces, so items already in the list keep their place and this one
        /// goes last.
        /// </summary>
        public override void PopulateItems(System.Collections.Generic.List<DevExpress.XtraBars.BarItem> items) {
            items.Add(CreateInsertPageBreakItem());
        }
        /// <summary>
        /// Override to supply a customised page-break item; PopulateItems adds whatever this
        /// returns without any check, a null reference included.
        /// </summary>
        protected virtual DevExpress.XtraBars.BarItem CreateInsertPageBreakItem() {
            return new InsertPageBreakItem();
        }
    }
    /// <summary>
    /// Base for push-button items whose enabled state follows the rich edit control; derived items
    /// normally only supply CommandId, while event wiring, group index and the disabling rule live
    /// here, and the check and editor bases reuse ShouldDisableBarItem from this class.
    /// </summary>
    public abstract class RichEditFormattingButtonItemBase : RichEditCommandBarButtonItem {
        /// <summary>
        /// Each constructor only forwards to the matching base constructor, so the manager and
        /// caption may be given now or left out.
        /// </summary>
        public RichEditFormattingButtonItemBase() : base() { }
        public RichEditFormattingButtonItemBase(string caption)
            : base(caption) {
        }
        public RichEditFormattingButtonItemBase(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public RichEditFormattingButtonItemBase(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        /// <summary>
        /// Attaches the UpdateUI handler after the base wiring so the item re-evaluates its state
        /// whenever the control raises UpdateUI; RichEditControl is dereferenced directly, so it
        /// must be set before this runs.
        /// </summary>
        protected internal override void SubscribeControlEvents() {
            base.SubscribeControlEvents();
            RichEditControl.UpdateUI += OnRichEditControlUpdateUI;
        }
        /// <summary>
        /// Detaches in reverse order of SubscribeControlEvents, handler first and base teardown
        /// second; without this removal the control's event would keep a reference to the item and
        /// keep calling it.
        /// </summary>
        protected internal override void UnsubscribeControlEvents() {
            RichEditControl.UpdateUI -= OnRichEditControlUpdateUI;
            base.UnsubscribeControlEvents();
        }
        /// <summary>
        /// Routes every UpdateUI notification to UpdateItemVisibility, ignoring sender and
        /// arguments; virtual so a derived item can react differently.
        /// </summary>
        protected internal virtual void OnRichEditControlUpdateUI(object sender, EventArgs e) {
            UpdateItemVisibility();
        }

        /// <summary>
        /// Every formatting button reports GroupIndex 0, whatever command it runs.
        /// </summary>
        protected override void UpdateItemGroupIndex() {
            GroupIndex = 0;
        }
        /// <summary>
        /// Runs the base update first and afterwards can only turn Enabled off, never on, so any
        /// re-enabling must come from the base call. Example: the base leaves the item enabled, the
        /// user has clicked into another control so Focused is false, and ActiveEditItemLink is
        /// null, so the item ends up disabled.
        /// </summary>
        protected override void UpdateItemVisibility() {
            base.UpdateItemVisibility();
            if (Enabled && ShouldDisableBarItem(RichEditControl, Manager))
                Enabled = false;
        }
        /// <summary>
        /// True only when both hold: the rich edit control lacks focus and the bar manager has no
        /// active edit link. An editor item being edited in the bar therefore keeps items enabled
        /// even though focus has left the control. Neither argument is checked for null.
        /// </summary>
        internal static bool ShouldDisableBarItem(RichEditControl control, DevExpress.XtraBars.BarManager barManager) {
            return !control.Focused && barManager.ActiveEditItemLink == null;
        }
    }
    /// <summary>
    /// Check-item counterpart of the button base, with the same UpdateUI wiring, group index and
    /// disabling rule, the latter taken from RichEditFormattingButtonItemBase.ShouldDisableBarItem.
    /// </summary>
    public abstract class RichEditFormattingCheckItemBase : RichEditCommandBarCheckItem {
        public RichEditFormattingCheckItemBase() : base() {
        }
        public RichEditFormattingCheckItemBase(string caption)
            : base(caption) {
        }
        public RichEditFormattingCheckItemBase(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public RichEditFormattingCheckItemBase(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        /// <summary>
        /// Same pairing as the button base: subscribe after the base wiring here, unsubscribe
        /// before the base teardown below; RichEditControl must not be null.
        /// </summary>
        protected internal override void SubscribeControlEvents() {
            base.SubscribeControlEvents();
            RichEditControl.UpdateUI += OnRichEditControlUpdateUI;
        }
        protected internal override void UnsubscribeControlEvents() {
            RichEditControl.UpdateUI -= OnRichEditControlUpdateUI;
            base.UnsubscribeControlEvents();
        }
        protected internal virtual void OnRichEditControlUpdateUI(object sender, EventArgs e) {
            UpdateItemVisibility();
        }

        /// <summary>
        /// As with buttons, every formatting check item reports group 0.
        /// </summary>
        protected override void UpdateItemGroupIndex() {
            GroupIndex = 0;
        }

        /// <summary>
        /// Re-evaluates the enabled state straight after the command runs instead of waiting for
        /// the control's next UpdateUI event.
        /// </summary>
        protected override void InvokeCommand() {
            base.InvokeCommand();
            UpdateItemVisibility();
        }
        /// <summary>
        /// Same rule as the button base: base update first, then a one-way switch to disabled.
        /// </summary>
        protected override void UpdateItemVisibility() {
            base.UpdateItemVisibility();
            if (Enabled && RichEditFormattingButtonItemBase.ShouldDisableBarItem(RichEditControl, Manager))
                Enabled = false;
        }
    }
    /// <summary>
    /// Generic base for items that host an editor inside the bar; T is the type of the editor's
    /// value, string for the font name, int for the size and IXtraRichEditFormatting for the style
    /// item below.
    /// </summary>
    public abstract class RichEditFormattingEditItemBase<T> : RichEditCommandBarEditItem<T> {
        public RichEditFormattingEditItemBase() : base() {
        }
        public RichEditFormattingEditItemBase(string caption)
            : base(caption) {
        }
        public RichEditFormattingEditItemBase(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public RichEditFormattingEditItemBase(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        /// <summary>
        /// Same subscribe/unsubscribe pairing as the other two bases; RichEditControl must be set
        /// before this is called.
        /// </summary>
        protected internal override void SubscribeControlEvents() {
            base.SubscribeControlEvents();
            RichEditControl.UpdateUI += OnRichEditControlUpdateUI;
        }
        protected internal override void UnsubscribeControlEvents() {
            RichEditControl.UpdateUI -= OnRichEditControlUpdateUI;
            base.UnsubscribeControlEvents();
        }
        protected internal virtual void OnRichEditControlUpdateUI(object sender, EventArgs e) {
            UpdateItemVisibility();
        }

        /// <summary>
        /// Left empty so the group index is not touched at all, unlike the button and check bases,
        /// which force 0.
        /// </summary>
        protected override void UpdateItemGroupIndex() {
        }

        /// <summary>
        /// Refreshes the enabled state right after the command runs, as the check base does.
        /// </summary>
        protected override void InvokeCommand() {
            base.InvokeCommand();
            UpdateItemVisibility();
        }
        /// <summary>
        /// Same one-way disabling rule; while this editor is itself the active edit link,
        /// ShouldDisableBarItem returns false and the item stays enabled.
        /// </summary>
        protected override void UpdateItemVisibility() {
            base.UpdateItemVisibility();
            if (Enabled && RichEditFormattingButtonItemBase.ShouldDisableBarItem(RichEditControl, Manager))
                Enabled = false;
        }
    }
    /// <summary>
    /// Each concrete item from here on is a thin subclass: constructors forward to its base,
    /// CommandId selects the command, and an item interface such as IRichEditControlCommonBarItem
    /// or IRichEditControlFontBarItem tags it.
    /// </summary>
    public class FileNewItem : RichEditFormattingButtonItemBase, IRichEditControlCommonBarItem {
        public FileNewItem() : base() { }
        public FileNewItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public FileNewItem(string caption)
            : base(caption) {
        }
        public FileNewItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        /// <summary>
        /// The four file items differ only in this value; all other behaviour is inherited from the
        /// button base.
        /// </summary>
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.FileNew; } }
    }
    public class FileOpenItem : RichEditFormattingButtonItemBase, IRichEditControlCommonBarItem {
        public FileOpenItem() : base() { }
        public FileOpenItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public FileOpenItem(string caption)
            : base(caption) {
        }
        public FileOpenItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.FileOpen; } }
    }
    public class FileSaveItem : RichEditFormattingButtonItemBase, IRichEditControlCommonBarItem {
        public FileSaveItem() : base() { }
        public FileSaveItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public FileSaveItem(string caption)
            : base(caption) {
        }
        public FileSaveItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.FileSave; } }
    }
    public class FileSaveAsItem : RichEditFormattingButtonItemBase, IRichEditControlCommonBarItem {
        public FileSaveAsItem() : base() { }
        public FileSaveAsItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public FileSaveAsItem(string caption)
            : base(caption) {
        }
        public FileSaveAsItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.FileSaveAs; } }
    }
    /// <summary>
    /// Toggle items derive from the check base, so besides UpdateUI they also refresh right after
    /// InvokeCommand.
    /// </summary>
    public class ToggleFontBoldItem : RichEditFormattingCheckItemBase, IRichEditControlFontBarItem {
        public ToggleFontBoldItem() : base() { }
        public ToggleFontBoldItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleFontBoldItem(string caption)
            : base(caption) {
        }
        public ToggleFontBoldItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleFontBold; } }
    }
    public class ToggleFontItalicItem : RichEditFormattingCheckItemBase, IRichEditControlFontBarItem {
        public ToggleFontItalicItem() : base() { }
        public ToggleFontItalicItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleFontItalicItem(string caption)
            : base(caption) {
        }
        public ToggleFontItalicItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleFontItalic; } }
    }
    public class ToggleFontUnderlineItem : RichEditFormattingCheckItemBase, IRichEditControlFontBarItem {
        public ToggleFontUnderlineItem() : base() { }
        public ToggleFontUnderlineItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleFontUnderlineItem(string caption)
            : base(caption) {
        }
        public ToggleFontUnderlineItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleFontUnderline; } }
    }
    public class ToggleFontDoubleUnderlineItem : RichEditFormattingCheckItemBase, IRichEditControlFontBarItem {
        public ToggleFontDoubleUnderlineItem() : base() { }
        public ToggleFontDoubleUnderlineItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleFontDoubleUnderlineItem(string caption)
            : base(caption) {
        }
        public ToggleFontDoubleUnderlineItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleFontDoubleUnderline; } }
    }
    public class ToggleFontStrikeoutItem : RichEditFormattingCheckItemBase, IRichEditControlFontBarItem {
        public ToggleFontStrikeoutItem() : base() { }
        public ToggleFontStrikeoutItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleFontStrikeoutItem(string caption)
            : base(caption) {
        }
        public ToggleFontStrikeoutItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleFontStrikeout; } }
    }
    public class ToggleFontDoubleStrikeoutItem : RichEditFormattingCheckItemBase, IRichEditControlFontBarItem {
        public ToggleFontDoubleStrikeoutItem() : base() { }
        public ToggleFontDoubleStrikeoutItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleFontDoubleStrikeoutItem(string caption)
            : base(caption) {
        }
        public ToggleFontDoubleStrikeoutItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleFontDoubleStrikeout; } }
    }
    public class ToggleFontSuperscriptItem : RichEditFormattingCheckItemBase, IRichEditControlFontBarItem {
        public ToggleFontSuperscriptItem() : base() { }
        public ToggleFontSuperscriptItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleFontSuperscriptItem(string caption)
            : base(caption) {
        }
        public ToggleFontSuperscriptItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleFontSuperscript; } }
    }
    public class ToggleFontSubscriptItem : RichEditFormattingCheckItemBase, IRichEditControlFontBarItem {
        public ToggleFontSubscriptItem() : base() { }
        public ToggleFontSubscriptItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleFontSubscriptItem(string caption)
            : base(caption) {
        }
        public ToggleFontSubscriptItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleFontSubscript; } }
    }
    /// <summary>
    /// Increase and decrease font size are plain buttons, not check items, so after running they
    /// refresh only when the control next raises UpdateUI.
    /// </summary>
    public class FontSizeIncreaseItem : RichEditFormattingButtonItemBase, IRichEditControlFontBarItem {
        public FontSizeIncreaseItem()
            : base() {
        }
        public FontSizeIncreaseItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public FontSizeIncreaseItem(string caption)
            : base(caption) {
        }
        public FontSizeIncreaseItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.IncreaseFontSize; } }
    }
    public class FontSizeDecreaseItem : RichEditFormattingButtonItemBase, IRichEditControlFontBarItem {
        public FontSizeDecreaseItem() : base() { }
        public FontSizeDecreaseItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public FontSizeDecreaseItem(string caption)
            : base(caption) {
        }
        public FontSizeDecreaseItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.DecreaseFontSize; } }
    }
    /// <summary>
    /// Editor item for the font name; instead of overriding CommandId it builds its command from
    /// EditValue, and it offers only the parameterless and manager-plus-caption constructors.
    /// </summary>
    public class ChangeFontNameItem : RichEditFormattingEditItemBase<string>, IRichEditControlFontBarItem {
        public ChangeFontNameItem() {
        }
        public ChangeFontNameItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        /// <summary>
        /// No default keyboard shortcut is assigned to this item.
        /// </summary>
        protected override System.Windows.Forms.Keys GetDefaultShortcutKeys() {
            return System.Windows.Forms.Keys.None;
        }
        /// <summary>
        /// Returns null when no control is attached. Otherwise EditValue must be a string or null,
        /// since the explicit cast passes null through as a null font name and throws
        /// InvalidCastException for any other type.
        /// </summary>
        protected override DevExpress.Utils.Commands.Command CreateCommand() {
            if (RichEditControl == null)
                return null;
            return new ChangeFontNameCommand(RichEditControl, (string)EditValue);
        }
        /// <summary>
        /// Plain font-list repository editor; unlike the size and style editors, no control is
        /// linked to it.
        /// </summary>
        protected override DevExpress.XtraEditors.Repository.RepositoryItem CreateEdit() {
            return new DevExpress.XtraEditors.Repository.RepositoryItemFontEdit();
        }
    }
    /// <summary>
    /// Editor item for the font size as an int; it builds its own command, keeps its editor linked
    /// to the control and validates typed sizes.
    /// </summary>
    public class ChangeFontSizeItem : RichEditFormattingEditItemBase<int>, IRichEditControlFontBarItem {
        public ChangeFontSizeItem() {
        }
        public ChangeFontSizeItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected override System.Windows.Forms.Keys GetDefaultShortcutKeys() {
            return System.Windows.Forms.Keys.None;
        }
        /// <summary>
        /// Returns null when no control is attached. The size is parsed from EditValue's text and
        /// is 0 when EditValue is null or unparsable: an int 14 becomes "14" and then 14, while
        /// "abc" leaves 0 because Int32.TryParse writes 0 on failure. A 0 reaches the command
        /// unchanged.
        /// </summary>
        protected override DevExpress.Utils.Commands.Command CreateCommand() {
            if (RichEditControl == null)
                return null;
            int fontSize = 0;
            if (EditValue != null)
                Int32.TryParse(EditValue.ToString(), out fontSize);
            return new ChangeFontSizeCommand(RichEditControl, fontSize);
        }
        /// <summary>
        /// Links the new editor to the current control when one exists; otherwise the link is set
        /// later through OnRichEditChanged.
        /// </summary>
        protected override DevExpress.XtraEditors.Repository.RepositoryItem CreateEdit() {
            DevExpress.XtraRichEdit.Design.RepositoryItemRichEditFontSizeEdit result = new DevExpress.XtraRichEdit.Design.RepositoryItemRichEditFontSizeEdit();
            if (RichEditControl != null)
                result.Control = RichEditControl;
            return result;
        }
        /// <summary>
        /// Keeps an already created editor pointing at the current control, setting null when the
        /// control is removed; the cast assumes Edit holds the editor type CreateEdit returns.
        /// </summary>
        protected override void OnRichEditChanged() {
            DevExpress.XtraRichEdit.Design.RepositoryItemRichEditFontSizeEdit edit = (DevExpress.XtraRichEdit.Design.RepositoryItemRichEditFontSizeEdit)Edit;
            if (edit != null)
                edit.Control = RichEditControl;
        }
        /// <summary>
        /// Cancels validation unless the typed value is an int from 1 to 1500. A non-number such as
        /// "abc" gets the not-a-number text, a number out of range such as 0 or 2000 gets the range
        /// text with 1 and 1500 filled in, and a valid value like 72 returns early and leaves
        /// e.Cancel untouched. The sender is assumed to be a ComboBoxEdit.
        /// </summary>
        protected override void OnEditValidating(object sender, CancelEventArgs e) {
            DevExpress.XtraEditors.ComboBoxEdit edit = (DevExpress.XtraEditors.ComboBoxEdit)sender;
            int fontSize;
            if (TryGetValue(edit.EditValue, out fontSize)) {
                // The bounds 1 and 1500 in this message are literals; keep them in step with
                // IsValidFontSize, which a subclass may override.
                if (!IsValidFontSize(fontSize))
                    edit.ErrorText = String.Format(DevExpress.XtraRichEdit.Localization.XtraRichEditLocalizer.GetString(DevExpress.XtraRichEdit.Localization.XtraRichEditStringId.FontSizeValidationFailureError), 1, 1500);
                else
                    return;
            } else
                edit.ErrorText = DevExpress.XtraRichEdit.Localization.XtraRichEditLocalizer.GetString(DevExpress.XtraRichEdit.Localization.XtraRichEditStringId.FontSizeIsNotCorrectNumberError);
            // Reached only from the two failure branches, since valid input has already returned.
            e.Cancel = true;
        }
        /// <summary>
        /// Accepts a boxed int as is and a non-empty string parsed with Int32.TryParse under the
        /// current culture; any other type, null, long and double included, yields false with value
        /// 0. Example: "12" gives 12, "12.5" fails and leaves 0.
        /// </summary>
        protected virtual bool TryGetValue(object editValue, out int value) {
            value = 0;
            if (editValue is int) {
                value = (int)editValue;
                return true;
            }
            string valueAsString = editValue as string;
            if (!String.IsNullOrEmpty(valueAsString) && Int32.TryParse(valueAsString, out value))
                return true;
            return false;
        }
        /// <summary>
        /// Inclusive range: 1 and 1500 pass, 0 and 1501 fail.
        /// </summary>
        protected virtual bool IsValidFontSize(int fontSize) {
            if (fontSize < 1 || fontSize > 1500)
                return false;
            return true;
        }
    }
    /// <summary>
    /// Editor item whose value is an IXtraRichEditFormatting; it builds a ChangeFormattingCommand
    /// from that value and links its style editor to the control.
    /// </summary>
    public class ChangeStyleItem : RichEditFormattingEditItemBase<IXtraRichEditFormatting>, IRichEditControlStylesBarItem {
        public ChangeStyleItem() {
        }
        public ChangeStyleItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected override System.Windows.Forms.Keys GetDefaultShortcutKeys() {
            return System.Windows.Forms.Keys.None;
        }
        /// <summary>
        /// Returns null when no control is attached. If EditValue is not an
        /// IXtraRichEditFormatting, whether null or another type, a ParagraphStyleFormatting built
        /// from the control and 0 is used instead, so the command always receives a non-null
        /// formatting.
        /// </summary>
        protected override DevExpress.Utils.Commands.Command CreateCommand() {
            if (RichEditControl == null)
                return null;
            IXtraRichEditFormatting formatting = EditValue as IXtraRichEditFormatting;
            if (formatting == null)
                formatting = new ParagraphStyleFormatting(RichEditControl, 0);
            return new ChangeFormattingCommand(RichEditControl, formatting);
        }
        /// <summary>
        /// Same linking pattern as the font-size editor: attach the control now if present,
        /// otherwise wait for OnRichEditChanged.
        /// </summary>
        protected override DevExpress.XtraEditors.Repository.RepositoryItem CreateEdit() {
            DevExpress.XtraRichEdit.Design.RepositoryItemRichEditStyleEdit result = new DevExpress.XtraRichEdit.Design.RepositoryItemRichEditStyleEdit();
            if (RichEditControl != null)
                result.Control = RichEditControl;
            return result;
        }
        /// <summary>
        /// Re-points an existing style editor at the current control, null included; the cast
        /// assumes Edit holds the editor type CreateEdit returns.
        /// </summary>
        protected override void OnRichEditChanged() {
            DevExpress.XtraRichEdit.Design.RepositoryItemRichEditStyleEdit edit = (DevExpress.XtraRichEdit.Design.RepositoryItemRichEditStyleEdit)Edit;
            if (edit != null)
                edit.Control = RichEditControl;
        }
        /// <summary>
        /// Rejects any value that is not an IXtraRichEditFormatting, null included, with the style
        /// error text and e.Cancel set; a valid formatting leaves e.Cancel as it was. The sender is
        /// assumed to be a ComboBoxEdit.
        /// </summary>
        protected override void OnEditValidating(object sender, CancelEventArgs e) {
            DevExpress.XtraEditors.ComboBoxEdit edit = (DevExpress.XtraEditors.ComboBoxEdit)sender;
            IXtraRichEditFormatting formatting = edit.EditValue as IXtraRichEditFormatting;
            if (formatting == null) {
                edit.ErrorText = DevExpress.XtraRichEdit.Localization.XtraRichEditLocalizer.GetString(DevExpress.XtraRichEdit.Localization.XtraRichEditStringId.StyleIsNotCorrectError);
                e.Cancel = true;
            }
        }
    }
    /// <summary>
    /// Alignment, whitespace and list items derive from the check base, so they get its refresh
    /// after each command as well as on UpdateUI.
    /// </summary>
    public class ToggleParagraphAlignmentLeftItem : RichEditFormattingCheckItemBase, IRichEditControlParagraphBarItem {
        public ToggleParagraphAlignmentLeftItem()
            : base() {
        }
        public ToggleParagraphAlignmentLeftItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleParagraphAlignmentLeftItem(string caption)
            : base(caption) {
        }
        public ToggleParagraphAlignmentLeftItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleParagraphAlignmentLeft; } }
    }
    public class ToggleParagraphAlignmentRightItem : RichEditFormattingCheckItemBase, IRichEditControlParagraphBarItem {
        public ToggleParagraphAlignmentRightItem() : base() { }
        public ToggleParagraphAlignmentRightItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleParagraphAlignmentRightItem(string caption)
            : base(caption) {
        }
        public ToggleParagraphAlignmentRightItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleParagraphAlignmentRight; } }
    }
    public class ToggleParagraphAlignmentCenterItem : RichEditFormattingCheckItemBase, IRichEditControlParagraphBarItem {
        public ToggleParagraphAlignmentCenterItem()
            : base() {
        }
        public ToggleParagraphAlignmentCenterItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleParagraphAlignmentCenterItem(string caption)
            : base(caption) {
        }
        public ToggleParagraphAlignmentCenterItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleParagraphAlignmentCenter; } }
    }
    public class ToggleParagraphAlignmentJustifyItem : RichEditFormattingCheckItemBase, IRichEditControlParagraphBarItem {
        public ToggleParagraphAlignmentJustifyItem()
            : base() {
        }
        public ToggleParagraphAlignmentJustifyItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleParagraphAlignmentJustifyItem(string caption)
            : base(caption) {
        }
        public ToggleParagraphAlignmentJustifyItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleParagraphAlignmentJustify; } }
    }

    public class ToggleShowWhitespaceItem : RichEditFormattingCheckItemBase, IRichEditControlParagraphBarItem {
        public ToggleShowWhitespaceItem() : base() { }
        public ToggleShowWhitespaceItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleShowWhitespaceItem(string caption)
            : base(caption) {
        }
        public ToggleShowWhitespaceItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleShowWhitespace; } }
    }
    public class ToggleNumberingListItem : RichEditFormattingCheckItemBase, IRichEditControlParagraphBarItem {
        public ToggleNumberingListItem() : base() { }
        public ToggleNumberingListItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleNumberingListItem(string caption)
            : base(caption) {
        }
        public ToggleNumberingListItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleNumberingListItem; } }
    }
    public class ToggleMultiLevelListItem : RichEditFormattingCheckItemBase, IRichEditControlParagraphBarItem {
        public ToggleMultiLevelListItem() : base() { }
        public ToggleMultiLevelListItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleMultiLevelListItem(string caption)
            : base(caption) {
        }
        public ToggleMultiLevelListItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        /// <summary>
        /// The command id spells Multilevel with a lower-case l while the class name uses
        /// MultiLevel, so search for both forms.
        /// </summary>
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleMultilevelListItem; } }
    }
    public class ToggleBulletedListItem : RichEditFormattingCheckItemBase, IRichEditControlParagraphBarItem {
        public ToggleBulletedListItem() : base() { }
        public ToggleBulletedListItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public ToggleBulletedListItem(string caption)
            : base(caption) {
        }
        public ToggleBulletedListItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.ToggleBulletedListItem; } }
    }
    /// <summary>
    /// Indent changes are plain buttons, so they refresh only on UpdateUI.
    /// </summary>
    public class IncreaseIndentItem : RichEditFormattingButtonItemBase, IRichEditControlParagraphBarItem {
        public IncreaseIndentItem()
            : base() {
        }
        public IncreaseIndentItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public IncreaseIndentItem(string caption)
            : base(caption) {
        }
        public IncreaseIndentItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.IncreaseIndent; } }
    }
    public class DecreaseIndentItem : RichEditFormattingButtonItemBase, IRichEditControlParagraphBarItem {
        public DecreaseIndentItem() : base() { }
        public DecreaseIndentItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public DecreaseIndentItem(string caption)
            : base(caption) {
        }
        public DecreaseIndentItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.DecreaseIndent; } }
    }
    /// <summary>
    /// Clipboard items are buttons tagged with IRichEditControlClipboardBarItem; each selects the
    /// copy, paste or cut selection command.
    /// </summary>
    public class CopyItem : RichEditFormattingButtonItemBase, IRichEditControlClipboardBarItem {
        public CopyItem() : base() { }
        public CopyItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public CopyItem(string caption)
            : base(caption) {
        }
        public CopyItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.CopySelection; } }
    }
    public class PasteItem : RichEditFormattingButtonItemBase, IRichEditControlClipboardBarItem {
        public PasteItem() : base() { }
        public PasteItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public PasteItem(string caption)
            : base(caption) {
        }
        public PasteItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.PasteSelection; } }
    }
    public class CutItem : RichEditFormattingButtonItemBase, IRichEditControlClipboardBarItem {
        public CutItem() : base() { }
        public CutItem(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public CutItem(string caption)
            : base(caption) {
        }
        public CutItem(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
        protected internal override RichEditCommandId CommandId { get { return RichEditCommandId.CutSelection; } }
    }
    /// <summary>
    /// Abstract base shared by undo and redo buttons. It adds nothing beyond the button base and
    /// the common-item interface and does not override CommandId here, leaving that to derived
    /// classes.
    /// </summary>
    public abstract class UndoRedoItemBase : RichEditFormattingButtonItemBase, IRichEditControlCommonBarItem {
        public UndoRedoItemBase() : base() { }
        public UndoRedoItemBase(DevExpress.XtraBars.BarManager manager)
            : base(manager) {
        }
        public UndoRedoItemBase(string caption)
            : base(caption) {
        }
        public UndoRedoItemBase(DevExpress.XtraBars.BarManager manager, string caption)
            : base(manager, caption) {
        }
    }
}
