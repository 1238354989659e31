using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.ViewModels;
using SiMon_Common.Interfaces;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Views;

/// <summary>
/// Shows the connection state of a websocket; a click asks the host to show more about it.
/// </summary>
public partial class WebsocketStatusView : UserControl, ICleanUp
{
    public WebsocketStatusViewModel ViewModel => (WebsocketStatusViewModel)DataContext;

    public event EventHandler ShowMoreInformation;

    /// <summary>
    /// The messenger is taken for the hosts that pass theirs; the view sends nothing through it.
    /// </summary>
    public WebsocketStatusView(WebsocketStatusViewModel vm, IMessenger messenger)
    {
        InitializeComponent();

        DataContext = vm;
    }

    private void ShowMoreInformation_Click(object sender, RoutedEventArgs e)
    {
        ShowMoreInformation?.Invoke(this, EventArgs.Empty);
    }

    /// <summary>
    /// Forwards cleanup to the view model, which stops listening to the socket.
    /// </summary>
    public void CleanUp()
    {
        ViewModel.CleanUp();
    }
}
