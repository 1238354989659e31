/*
 * A DataGrid that skips the base selection-change handling in one case: a UI Automation listener
 * for selection-item events is present and no item is selected.
 */
using System.Windows.Automation.Peers;
using System.Windows.Controls;

namespace PelroVan.WPF.Controls
{
public class SafeDataGrid: DataGrid
{
    protected override void OnSelectionChanged(SelectionChangedEventArgs e)
    {
        // Both parts must hold. With no such listener, or with an item selected, the base handler
        // runs as usual.
        if ((AutomationPeer.ListenerExists(AutomationEvents.SelectionItemPatternOnElementAddedToSelection) || AutomationPeer.ListenerExists(AutomationEvents.SelectionItemPatternOnElementRemovedFromSelection) || AutomationPeer.ListenerExists(AutomationEvents.SelectionItemPatternOnElementSelected)) && SelectedItem == null )
        {
            return;
        }
        base.OnSelectionChanged(e);
    }
}
}
