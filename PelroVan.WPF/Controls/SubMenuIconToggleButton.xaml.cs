/*
 * Extends the submenu toggle button with a ForkAwesome icon-kind dependency property and inherits
 * the text property and both command pairs from the base class.
 */
using MahApps.Metro.IconPacks;
using System.Windows;

namespace PelroVan.WPF.Controls
{
    public class SubMenuIconToggleButton : SubMenuToggleButton
    {
        #region Dependency Properties
        /// <summary>
        /// Unset, ButtonIcon reads back as the Cube icon kind.
        /// </summary>
        public static readonly DependencyProperty ButtonIconProperty = DependencyProperty.Register("ButtonIcon", typeof(PackIconForkAwesomeKind),
            typeof(SubMenuIconToggleButton), new PropertyMetadata(PackIconForkAwesomeKind.Cube, new PropertyChangedCallback(ButtonIconPropertyChanged)));
        #endregion Dependency Properties

        #region Callbacks for DependencyProperties
        public PackIconForkAwesomeKind ButtonIcon
        {
            get { return (PackIconForkAwesomeKind)GetValue(ButtonIconProperty); }
            set { SetValue(ButtonIconProperty, value); }
        }
        private static void ButtonIconPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
        }
        #endregion Callbacks for DependencyProperties

        public override void OnApplyTemplate()
        {
            // Keeps the base class's template handling in place; any lookup of template parts
            // added here belongs after this call.
            base.OnApplyTemplate();
        }
    }
}
