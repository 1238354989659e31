/*
 * Holds a file name, a title, markdown content and a visibility flag as observable properties; the
 * strings start empty rather than null.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace PelroVan.WPF.Models;

public partial class MarkdownDisplayEntry : ObservableObject
{
    [ObservableProperty]
    private string _FileName = string.Empty;

    [ObservableProperty]
    private string _Title = string.Empty;

    [ObservableProperty]
    private string _Content = string.Empty;

    [ObservableProperty]
    private bool _VisibleToUser;
}
