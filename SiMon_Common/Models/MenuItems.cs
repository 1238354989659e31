/*
 * Command menu items whose constructors only set Role, distinguishing top-level entries from
 * submenu entries.
 */
namespace SiMon_Common.Models {

    public class TopLevelMenuItemCommand : MenuItemCommand {
        public TopLevelMenuItemCommand() {
            Role = MenuItemFunction.TopLevelItem;
        }
    }

    public class SubMenuItemCommand : MenuItemCommand {
        public SubMenuItemCommand() {
            Role = MenuItemFunction.SubmenuItem;
        }
    }
}
