namespace PelroVan.WPF.Interfaces.Services
{
    /// <summary>
    /// Tells which images a host still has to send.
    /// </summary>
    public interface IImageCreationService
    {
        List<string> GetMissingImageIDs();
    }
}
