using System;
using System.Security.Permissions;

using Infragistics.WebUI.WebDropDown;

namespace Infragistics.WebUI.WebDropDown
{ 
    /// <summary>
    /// Determines how to align the Grid's drop-down area when open.
    /// Valid values are 'Left', 'Center' and 'Right'.
    /// </summary>
    public enum DropDownAlignment
    {
        /// <summary>
        /// Aligns the list with the left side of the text box.
        /// (Default)
        /// </summary>
        Left
            = 0,
        /// <summary>
        /// Aligns the list with the center of the text box.
        /// </summary>
        Center
            = 1,
        /// <summary>
        /// Aligns the list with the right side of the text box.
        /// </summary>
        Right
            = 2
    }

    /// <summary>
    /// Determines the layout of the child panels.
    /// If you select Auto mode, the layout table will not have a fixed size, and the columns 
    /// and rows will have automatic resizing according to the panels content. In Fixed mode,
    /// the child panels have fixed size according to the sizes set in the currently applied
    /// stylesheet (or programmatically).
    /// </summary>
    public enum PanelLayout
    {
        /// <summary>
        /// Automatic layout.
        /// </summary>
        Auto = 0,
        /// <summary>
        /// Fixed size mode.
        /// </summary>
        Fixed = 1
    }

    internal enum StyleType
    {
        Default,
        Hover
    }

    /// <summary>
    /// Specifies the expand effect for the drop down panel.
    /// </summary>
    public enum ExpandEffectType
    {
        /// <summary>
        /// The default effect is used which is FadeIn.
        /// </summary>
        NotSet,
        /// <summary>
        /// Fade In expand animation.
        /// </summary>
        Fade,
        /// <summary>
        /// Iris expand animation.
        /// </summary>
        Iris,
        /// <summary>
        /// Slide expand animation.
        /// </summary>
        Slide,
        /// <summary>
        /// Random dissolve expand animation.
        /// </summary>
        RandomDissolve,
        /// <summary>
        /// Gradient wipe expand animation.
        /// </summary>
        GradientWipe,
        /// <summary>
        /// Pixelate expand animation.
        /// </summary>
        Pixelate
    }
}
