namespace SiMon_Common.Models
{
    /// <summary>
    /// Provides information how the view should treat the <see cref="MenuItemData"/> instance.
    /// </summary>
    public enum MenuItemFunction
    {
        /// <summary>
        /// Default value. Adds the instance as a top level menu item to the System.Windows.Controls.MenuItem.Items.
        /// </summary>
        TopLevelItem,

        /// <summary>
        /// Adds the instance as a header item to the System.Windows.Controls.MenuItem.Items.
        /// </summary>
        TopLevelHeader,

        /// <summary>
        /// Adds the instance as a submenu item to System.Windows.Controls.MenuItem.Items.
        /// </summary>
        SubmenuItem,

        /// <summary>
        /// ADds the instance as a submenu header to System.Windows.Controls.MenuItem.Items. 
        /// </summary>
        SubmenuHeader,

        /// <summary>
        /// Adds the instance as a divider to System.Windows.Controls.MenuItem.Items.
        /// </summary>
        Divider
    }
}
