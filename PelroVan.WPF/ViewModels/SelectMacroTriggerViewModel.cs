/*
 * Backs a dialog where the user picks or types a macro trigger string. Candidate triggers are
 * replaced through SetAvailableTrigger and shown through a WPF collection view built over that
 * same list, so the view must be refreshed after each change. Selecting an item copies it into
 * Trigger. Accepting raises InputAccepted with Trigger, and cancelling raises InputCancelled.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Data;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.Interfaces;




namespace PelroVan.WPF.ViewModels
{
    public partial class SelectMacroTriggerViewModel : ObservableObject, IDialogViewModel<string>
    {
        #region properties


        [ObservableProperty]
        ICollectionView _AvailableTriggerView;

        [ObservableProperty]
        string _Trigger = "";

        /// <summary>
        /// The list is cleared and refilled in place rather than replaced, because
        /// AvailableTriggerView was created over this instance.
        /// </summary>
        private readonly List<string> _AvailableTrigger = new();


        [ObservableProperty]
        bool _HasAvailableTrigger;

        #endregion


        #region commands

        [RelayCommand]
        void AcceptInput()
        {
            InputAccepted?.Invoke(this, Trigger);
        }

        [RelayCommand]
        void CancelInput()
        {
            InputCancelled?.Invoke(this, System.EventArgs.Empty);
        }

        [RelayCommand]
        private void SetAvailableTrigger(List<string> triggers)
        {
            _AvailableTrigger.Clear();
            _AvailableTrigger.AddRange(triggers);
            // Empty input leaves the list empty and sets HasAvailableTrigger to false.
            HasAvailableTrigger = _AvailableTrigger.Count > 0;

            // A plain List raises no change notifications, so the view shows the new contents only
            // after Refresh.
            AvailableTriggerView?.Refresh();
        }

        [RelayCommand]
        private void SelectTrigger(string trigger)
        {
            Trigger = trigger;
        }



        #endregion

        #region constructor
        public SelectMacroTriggerViewModel()
        {
   
            AvailableTriggerView = CollectionViewSource.GetDefaultView(_AvailableTrigger);
            AvailableTriggerView.SortDescriptions.Add(new SortDescription());
            AvailableTriggerView.Filter = ItemFilter;

            HasAvailableTrigger = _AvailableTrigger.Count > 0;
        }
        #endregion


        #region interface
        public event System.EventHandler<string> InputAccepted;
        public event System.EventHandler InputCancelled;
        #endregion
        #region Helper
        /// <summary>
        /// Returns true for every item, so the view shows the whole list.
        /// </summary>
        private bool ItemFilter(object item)
        {

            return true;
        }
        #endregion

    }
}
