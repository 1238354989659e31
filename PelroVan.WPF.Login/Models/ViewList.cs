/*
 * Argument and helper types for profile views. ProfileActionArgs and ProfileGroupActionArgs pair
 * an action type with the profile and/or bag it targets. ProfileBagSelectionHelper wraps a bag as
 * an observable item with a selection flag and a copy of its name.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;

namespace PelroVan.WPF.Login.Models
{
    internal class ProfileActionArgs
    {
        public ProfileActionArgs(ProfileActionType commandType, clsUserProfile profile, clsUserProfileBag bag)
        {
            Profile = profile;
            Bag = bag;
            ActionType = commandType;
        }

        internal clsUserProfile Profile { get; }
        internal clsUserProfileBag Bag { get; }
        internal ProfileActionType ActionType { get; }
    }



    public partial class ProfileBagSelectionHelper : ObservableObject
    {
        [ObservableProperty]
        private bool _IsSelected;

        [ObservableProperty]
        private string _BagName;

        [ObservableProperty]
        private clsUserProfileBag _ProfileBag;

        public ProfileBagSelectionHelper(clsUserProfileBag profileBag, bool isSelected)
        {
            // Assigning the backing field directly bypasses the generated property, so no change
            // notification is raised for the bag during construction.
            _ProfileBag = profileBag;
            // BagName is a copy taken at construction; a later rename of the bag is not reflected
            // here.
            BagName = profileBag.BagName;
            IsSelected = isSelected;
        }
    }

    internal class ProfileGroupActionArgs
    {
        public ProfileGroupActionArgs(ProfileGroupActionType actionType, clsUserProfileBag bag)
        {
            ActionType = actionType;
            Bag = bag;
        }

        internal clsUserProfileBag Bag { get; }
        internal ProfileGroupActionType ActionType { get; }
    }
}
