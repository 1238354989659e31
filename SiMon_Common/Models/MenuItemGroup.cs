/*
 * Menu data holding child elements; the subclasses differ only in the Role each constructor sets.
 */
using System.Collections.ObjectModel;

namespace SiMon_Common.Models {
    public class MenuItemGroup : MenuItemData {
        /// <summary>
        /// Collection is created once and mutated in place, raising change notifications.
        /// </summary>
        public ObservableCollection<MenuItemElement> SubMenuItems { get; } = new();
    }

    public class TopLevelMenuItemGroup : MenuItemGroup {
        public TopLevelMenuItemGroup() {
            Role = MenuItemFunction.TopLevelHeader;
        }
    }

    public class SubMenuItemGroup : MenuItemGroup {
        public SubMenuItemGroup() {
            Role = MenuItemFunction.SubmenuHeader;
        }
    }
}
