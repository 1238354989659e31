using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using System.Reflection;
using System.Windows.Input;

namespace PelroVan.WPF.Login.ViewModels;

public class InfoViewModel : ObservableObject
{
    /// <summary>
    /// A new command instance is created on every read of this property, and it can always execute.
    /// </summary>
    public ICommand LoadAssemblyInfoCommand => new RelayCommand(LoadAssemblyInfo, () => true);

    public string Company
    {
        get => _Company;
        set => SetProperty(ref _Company, value);
    }
    /// <summary>
    /// Backing fields start as empty strings, so bindings show blank text rather than null before
    /// loading.
    /// </summary>
    private string _Company = "";

    public string Copyright
    {
        get => _Copyright;
        set => SetProperty(ref _Copyright, value);
    }
    private string _Copyright = "";

    public string Version
    {
        get => _Version;
        set => SetProperty(ref _Version, value);
    }
    private string _Version = "";

    private void LoadAssemblyInfo()
    {
        object[]? customAttributes;
        var assembly = Assembly.GetExecutingAssembly();

        var version = assembly?.GetName()?.Version?.ToString();
        if (!string.IsNullOrWhiteSpace(version))
            Version = version;

        // Only the first matching attribute is used; blank values leave the property unchanged.
        customAttributes = assembly?.GetCustomAttributes(typeof(AssemblyCompanyAttribute), true);
        if (customAttributes != null && customAttributes.Length != 0)
        {
            var company = ((AssemblyCompanyAttribute)customAttributes[0]).Company;
            if (!string.IsNullOrWhiteSpace(company))
                Company = company;
        }

        customAttributes = assembly?.GetCustomAttributes(typeof(AssemblyCopyrightAttribute), true);
        if (customAttributes != null && customAttributes.Length != 0)
        {
            // The cast holds because the lookup above asked only for AssemblyCopyrightAttribute,
            // inherited ones included.
            var copyright = ((AssemblyCopyrightAttribute)customAttributes[0]).Copyright;
            if (!string.IsNullOrWhiteSpace(copyright))
                Copyright = copyright;
        }
    }
}
