/*
 * A code-only WPF control that exposes three dependency properties for display: when a project was
 * last opened, a host settings string, and a Fork Awesome icon kind. It declares no constructor or
 * content of its own, so what it shows depends on how it is styled or templated. Each property has
 * a default value, and each can be set directly or through a binding.
 */
using MahApps.Metro.IconPacks;
using System;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Login.Controls
{
    public class RecentDevOpsProjectControl : UserControl
    {
        #region DependencyProperty - LastTimeOpened
        /// <summary>
        /// The default DateTime.Now is evaluated once, when the static field is initialized. Every
        /// instance without a set value therefore reports that same moment, not the time the
        /// instance was created.
        /// </summary>
        public static readonly DependencyProperty LastTimeOpenedProperty =
            DependencyProperty.Register(nameof(LastTimeOpened), typeof(DateTime), typeof(RecentDevOpsProjectControl),
            new PropertyMetadata(System.DateTime.Now, LastTimeOpenedPropertyChanged));

        public DateTime LastTimeOpened
        {
            get => (DateTime)GetValue(LastTimeOpenedProperty);
            set => SetValue(LastTimeOpenedProperty, value);
        }

        private static void LastTimeOpenedPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is RecentDevOpsProjectControl sender && e.NewValue is DateTime)
            {
            }
        }
        #endregion


        #region Settings - HostSettings
        /// <summary>
        /// Defaults to an empty string rather than null, so a reader gets a non-null string until
        /// the value is set to something else.
        /// </summary>
        public static readonly DependencyProperty HostSettingsProperty =
            DependencyProperty.Register(nameof(HostSettings), typeof(string), typeof(RecentDevOpsProjectControl),
            new PropertyMetadata("", HostSettingsPropertyChanged));

        public string HostSettings
        {
            get => (string)GetValue(HostSettingsProperty);
            set => SetValue(HostSettingsProperty, value);
        }

        private static void HostSettingsPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is RecentDevOpsProjectControl sender && e.NewValue is string s)
            {
            }
        }
        #endregion


        #region Icon - IconKind
        /// <summary>
        /// Defaults to PackIconForkAwesomeKind.Codepen, which is what IconKind returns when no icon
        /// kind has been set.
        /// </summary>
        public static readonly DependencyProperty IconKindProperty =
            DependencyProperty.Register(nameof(IconKind), typeof(PackIconForkAwesomeKind), typeof(RecentDevOpsProjectControl),
            new PropertyMetadata(PackIconForkAwesomeKind.Codepen, IconKindPropertyChanged));

        public PackIconForkAwesomeKind IconKind
        {
            get => (PackIconForkAwesomeKind)GetValue(IconKindProperty);
            set => SetValue(IconKindProperty, value);
        }

        private static void IconKindPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is RecentDevOpsProjectControl sender && e.NewValue is PackIconForkAwesomeKind s)
            {
            }
        }
        #endregion
    }
}
