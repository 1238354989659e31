namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// An element that an orderable list shows and renumbers.
    /// </summary>
    public interface IOrderableElement
    {
        string DisplayValue { get; }

        int GetOrderValue();

        void SetOrderValue(int value);
    }
}
