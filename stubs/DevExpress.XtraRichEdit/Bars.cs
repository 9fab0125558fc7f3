// Stand-in for the outside toolbar framework that part 001 builds its items on: an item with a
// caption, an enabled state and a click, the manager that knows the edit link being edited, and the
// base of item builders. Nothing is drawn; a host adds the items to its own bar.
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace DevExpress.XtraBars {
    public class BarItem : Component {
        public BarManager Manager { get; set; }
        public string Caption { get; set; }
        public bool Enabled { get; set; } = true;
        public int GroupIndex { get; set; }
        public Keys ItemShortcut { get; set; }
        // What a click on the item's link does; a disabled item takes no clicks.
        public void PerformClick() {
            if (Enabled)
                OnClick();
        }
        protected virtual void OnClick() {
        }
    }
    // The link of an item on a bar; the items only ask whether one is being edited.
    public class BarItemLink {
    }
    public class BarManager : Component {
        // The link whose editor has the keyboard, or null; the host sets it while an edit item is edited.
        public BarItemLink ActiveEditItemLink { get; set; }
    }
}
namespace DevExpress.XtraBars.Commands {
    public abstract class CommandBasedBarItemBuilder {
        public abstract void PopulateItems(List<DevExpress.XtraBars.BarItem> items);
    }
}
