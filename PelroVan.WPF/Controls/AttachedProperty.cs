/*
 * Holds a parameter object and a data template as plain CLR properties on a DependencyObject.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace PelroVan.WPF.Controls
{
    public class AttachedProperty : DependencyObject
    {
        public object Parameter { get; set; }
        public DataTemplate Template { get; set; }
    }

}
