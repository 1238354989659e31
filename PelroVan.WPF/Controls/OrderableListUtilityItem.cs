/*
 * A base utility element that AdjustAutomatically skips when renumbering.
 */
namespace PelroVan.WPF.Controls;

public class OrderableListUtilityItem : OrderableListElement
{
    protected override string GetDisplayValue() => "Ghost item";

    public override bool IsUtilityItem => true;
}
