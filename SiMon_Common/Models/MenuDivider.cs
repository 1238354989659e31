/*
 * Menu element whose constructor fixes its Role to Divider, marking a separator.
 */
namespace SiMon_Common.Models {
    public class MenuDivider : MenuItemElement {
        public MenuDivider() {
            Role = MenuItemFunction.Divider;
        }
    }
}
