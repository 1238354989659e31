namespace SiMon_Common.Interfaces;

/// <summary>
/// Marks a view model that leaves the previous one on the back-navigation stack.
/// </summary>
public interface ICanNavigateBack
{
}
