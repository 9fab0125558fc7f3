/*
 * xUnit tests that drive the rich-edit formatting bar items against a live RichEditControl on a
 * shown form. xUnit builds a new instance for each test, so every test starts from the
 * constructor's state: the form shown, the control focused, the text set and "world" selected. The
 * Edit helper pushes a value through an item's combo editor and its validation, the way a user's
 * entry would go. FontAt reads formatting by moving the selection. Tests run one at a time, as the
 * assembly attribute sets.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraBars;
using DevExpress.XtraEditors;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.UI;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DevExpressXtraRichEditUI.Tests {
    // The items as a host joins them: a shown form with the control focused, a bar manager, a selection.
    public class FormattingItemTests : IDisposable {
        readonly Form form = new Form();
        /// <summary>
        /// Exists only so that a test can take focus away from the rich-edit control.
        /// </summary>
        readonly TextBox otherControl = new TextBox();
        readonly RichEditControl control = new RichEditControl();
        readonly BarManager manager = new BarManager();

        public FormattingItemTests() {
            form.Controls.Add(otherControl);
            form.Controls.Add(control);
            form.Show();
            control.Focus();
            // Pumps pending messages so that the focus change has taken effect before the tests
            // read Enabled.
            Application.DoEvents();
            control.Text = "Hello world\nSecond line";
            // Start 6 and length 5 select "world" in "Hello world".
            control.Select(6, 5);
        }
        public void Dispose() {
            form.Dispose();
        }
        /// <summary>
        /// Returns whether the editor's validation accepted the value and hands back the editor's
        /// error text, which the rejection tests compare.
        /// </summary>
        static bool Edit<T>(RichEditFormattingEditItemBase<T> item, object value, out string errorText) {
            ComboBoxEdit editor = item.Edit.CreateEditor();
            editor.EditValue = value;
            bool accepted = editor.DoValidate();
            errorText = editor.ErrorText;
            return accepted;
        }
        /// <summary>
        /// Leaves the selection at the range read, so a test that acts on "world" again must
        /// reselect it first.
        /// </summary>
        Font FontAt(int start, int length) {
            control.Select(start, length);
            return control.SelectionFont;
        }

        [Fact]
        public void PagesBuilderAddsAPageBreakItemThatBreaksAtTheSelection() {
            List<BarItem> items = new List<BarItem>();
            new RichEditPagesItemBuilder().PopulateItems(items);
            InsertPageBreakItem item = Assert.IsType<InsertPageBreakItem>(Assert.Single(items));
            item.RichEditControl = control;
            item.PerformClick();
            // The page break takes the place of the selected "world", leaving "Hello " followed by
            // the form feed and the rest of the text.
            Assert.Equal("Hello \f\nSecond line", control.Text);
        }

        [Fact]
        public void FontItemTogglesBoldOnTheSelectionOnly() {
            ToggleFontBoldItem item = new ToggleFontBoldItem(manager, "Bold") { RichEditControl = control };
            item.PerformClick();
            Assert.True(FontAt(6, 5).Bold);
            Assert.False(FontAt(0, 5).Bold);
            // FontAt moved the selection to 0..5, so "world" is selected again before the second
            // click toggles bold off.
            control.Select(6, 5);
            item.PerformClick();
            Assert.False(FontAt(6, 5).Bold);
        }

        [Fact]
        public void FontNameItemAppliesTheChosenName() {
            string name = FontFamily.GenericMonospace.Name;
            string errorText;
            Assert.True(Edit(new ChangeFontNameItem(manager, "Font") { RichEditControl = control }, name, out errorText));
            Assert.Equal(name, FontAt(6, 5).Name);
        }

        [Fact]
        public void EditItemWithoutAControlKeepsAnAcceptedValueAndChangesNothing() {
            ChangeFontNameItem item = new ChangeFontNameItem(manager, "Font");
            string errorText;
            Assert.True(Edit(item, FontFamily.GenericMonospace.Name, out errorText));
            Assert.Equal(FontFamily.GenericMonospace.Name, item.EditValue);
            // With no control attached, the accepted value stays on the item while the selected
            // text keeps its font.
            Assert.NotEqual(FontFamily.GenericMonospace.Name, FontAt(6, 5).Name);
        }

        [Theory]
        [InlineData("1")]
        [InlineData(1500)]
        public void FontSizeItemAppliesASizeInRange(object size) {
            string errorText;
            Assert.True(Edit(new ChangeFontSizeItem(manager, "Size") { RichEditControl = control }, size, out errorText));
            Assert.Equal(Convert.ToSingle(size), FontAt(6, 5).SizeInPoints);
        }

        [Theory]
        [InlineData("0", "The font size must lie between 1 and 1500.")]
        [InlineData(1501, "The font size must lie between 1 and 1500.")]
        [InlineData("12.5", "The font size is not a whole number.")]
        public void FontSizeItemRejectsASizeOutOfRangeOrNoNumberWithItsText(object size, string expected) {
            float before = FontAt(6, 5).SizeInPoints;
            string errorText;
            Assert.False(Edit(new ChangeFontSizeItem(manager, "Size") { RichEditControl = control }, size, out errorText));
            Assert.Equal(expected, errorText);
            Assert.Equal(before, FontAt(6, 5).SizeInPoints);
        }

        [Fact]
        public void StyleItemAppliesTheChosenStyleToTheWholeParagraph() {
            string errorText;
            Assert.True(Edit(new ChangeStyleItem(manager, "Style") { RichEditControl = control }, new ParagraphStyleFormatting(control, 1), out errorText));
            // The style reaches all 11 characters of the first paragraph, though only "world" was
            // selected; the second line, from 12, keeps its own formatting.
            Assert.True(FontAt(0, 11).Bold);
            Assert.False(FontAt(12, 6).Bold);
        }

        [Fact]
        public void StyleItemRejectsAValueThatIsNoStyle() {
            string errorText;
            Assert.False(Edit(new ChangeStyleItem(manager, "Style") { RichEditControl = control }, "Heading 9", out errorText));
            Assert.Equal("The value is not a paragraph style.", errorText);
            Assert.False(FontAt(0, 11).Bold);
        }

        [Fact]
        public void ItemIsDisabledWhileTheControlHasNoFocusAndNoEditLinkIsActive() {
            ToggleFontItalicItem item = new ToggleFontItalicItem(manager, "Italic") { RichEditControl = control };
            Assert.True(item.Enabled);
            otherControl.Focus();
            Application.DoEvents();
            Assert.False(item.Enabled);
            item.PerformClick();
            Assert.False(FontAt(6, 5).Italic);
            // An active edit link enables the item again even though the control still lacks
            // focus.
            manager.ActiveEditItemLink = new BarItemLink();
            control.Select(6, 5);
            Assert.True(item.Enabled);
            manager.ActiveEditItemLink = null;
            control.Focus();
            Application.DoEvents();
            Assert.True(item.Enabled);
        }
    }
}
