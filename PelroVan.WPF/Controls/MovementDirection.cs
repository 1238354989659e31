namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// The direction an orderable list element moves by one place.
    /// </summary>
    public enum MovementDirection
    {
        Up,
        Down
    }
}
