namespace SiMon_Common.ViewModels;

/// <summary>
/// Marks a view model that a view switch may target.
/// </summary>
public interface IViewModel
{
}
