/*
 * Exposes one static entry point that runs the resource setup of BindableAvalonEditor.
 */
using PelroVan.WPF.Controls;

namespace PelroVan.WPF;

public static class Initialiser
{
    public static void Initialise()
    {
        BindableAvalonEditor.InitialiseResources();
    }
}
