namespace PelroVan.WPF;

/// <summary>
/// Releases handlers and resources when the owner closes. The views and view models of PelroVan.WPF
/// and PelroVan.WPF.Login implement it from within these namespaces.
/// </summary>
public interface ICleanUp
{
    void CleanUp();
}
