/*
 * Exposes a list of missing dependencies to a WPF view as a bindable collection view.
 * LoadDependenciesCommand takes the list as its parameter and replaces MissingDependencies, which
 * raises a change notification so bindings refresh.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows.Data;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Common.ReturnValues;

namespace PelroVan.WPF.ViewModels
{
    public class MissingDependenciesViewModel : ObservableObject
    {
        public MissingDependenciesViewModel()
        {

        }

        private ICollectionView _MissingDependencies;
        
        public IAsyncRelayCommand LoadDependenciesCommand => new AsyncRelayCommand<List<MissingDependency>>(LoadDependencies, (_) => true);
        private async Task LoadDependencies(List<MissingDependency> deps)
        {
            // A null parameter leaves the previous view in place; otherwise the list's shared
            // default view replaces it.
            if (deps == null) return;
            MissingDependencies = CollectionViewSource.GetDefaultView(deps);
            await Task.CompletedTask;
        }

        public ICollectionView MissingDependencies
        {
            get { return _MissingDependencies; }
            set { SetProperty(ref _MissingDependencies, value); }
        }


    }
}
