namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// The icon a RoundedButtonAnnotation shows.
    /// </summary>
    public enum RoundedButtonAnnotationType
    {
        Plus,
        Minus,
        Question
    }
}
