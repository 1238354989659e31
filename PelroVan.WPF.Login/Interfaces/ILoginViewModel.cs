namespace PelroVan.WPF.Login.Interfaces;

/// <summary>
/// Marks the view models of the login control's menu pages.
/// </summary>
public interface ILoginViewModel
{
}
