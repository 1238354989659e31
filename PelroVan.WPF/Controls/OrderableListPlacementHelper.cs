/*
 * A utility list item whose IsExtended flag is set when a drag enters it and cleared when the drag
 * leaves. The toolkit generates the properties and commands.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;

namespace PelroVan.WPF.Controls;

public partial class OrderableListPlacementHelper : OrderableListUtilityItem
{
    [ObservableProperty]
    private bool _IsExtended;

    [ObservableProperty]
    private int _Index;

    protected override string GetDisplayValue() => "Placement helper";

    [RelayCommand]
    private void DragEnter()
    {
        IsExtended = true;
    }

    [RelayCommand]
    private void DragLeave()
    {
        IsExtended = false;
    }
}
