namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Whether EvenOddHighlightControl bands the rows or the columns of its parent grid.
    /// </summary>
    public enum EvenOddMode
    {
        Rows,
        Columns
    }
}
