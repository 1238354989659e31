/*
 * Holds the settings for a small annotation icon. AnnotationHeight and AnnotationWidth are size
 * values that both default to 8.0. AnnotationType picks one of three glyph kinds, and its change
 * callback turns that choice into a ForkAwesome icon kind stored in IconKind, which can also be
 * set directly. All values live in WPF dependency properties, so bindings, styles and animations
 * can drive them.
 */
using MahApps.Metro.IconPacks;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Interaction logic for RoundedButtonAnnotation.xaml
    /// </summary>
    public partial class RoundedButtonAnnotation : UserControl
    {
        public RoundedButtonAnnotation()
        {
            InitializeComponent();
        }
        public double AnnotationHeight
        {
            get { return (double)GetValue(AnnotationHeightProperty); }
            set { SetValue(AnnotationHeightProperty, value); }
        }
        /// <summary>
        /// Registered with a default of 8.0; any double is accepted, because no coercion or
        /// validation callback is supplied.
        /// </summary>
        public static readonly DependencyProperty AnnotationHeightProperty =
            DependencyProperty.Register("AnnotationHeight", typeof(double), typeof(RoundedButtonAnnotation), new PropertyMetadata(8.0, AnnotationHeightPropertyChanged));

        private static void AnnotationHeightPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is RoundedButtonAnnotation me
                && e.NewValue is double height)
            {
            }
        }

        public double AnnotationWidth
        {
            get { return (double)GetValue(AnnotationWidthProperty); }
            set { SetValue(AnnotationWidthProperty, value); }
        }
        public static readonly DependencyProperty AnnotationWidthProperty =
            DependencyProperty.Register("AnnotationWidth", typeof(double), typeof(RoundedButtonAnnotation), new PropertyMetadata(8.0, AnnotationWidthPropertyChanged));

        private static void AnnotationWidthPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is RoundedButtonAnnotation me
                && e.NewValue is double width)
            {
            }
        }
        public RoundedButtonAnnotationType AnnotationType
        {
            get { return (RoundedButtonAnnotationType)GetValue(AnnotationTypeProperty); }
            set 
            { 
                SetValue(AnnotationTypeProperty, value); 
            }
        }
        /// <summary>
        /// The default, Plus, does not fire the change callback, since WPF invokes it only when the
        /// effective value changes. A fresh control therefore shows Plus only because IconKind's
        /// own default is PlusSquareSolid.
        /// </summary>
        public static readonly DependencyProperty AnnotationTypeProperty =
            DependencyProperty.Register("AnnotationType", typeof(RoundedButtonAnnotationType), typeof(RoundedButtonAnnotation), new PropertyMetadata(RoundedButtonAnnotationType.Plus, AnnotationTypePropertyChanged));

        /// <summary>
        /// Bindings and styles call SetValue directly and skip the CLR setter, so the mapping from
        /// annotation type to icon has to live in this callback.
        /// </summary>
        private static void AnnotationTypePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if(d is RoundedButtonAnnotation me 
                && e.NewValue is RoundedButtonAnnotationType annotationType)
            {
                // Any value other than these three cases leaves IconKind as it was.
                switch (annotationType)
                {
                    case RoundedButtonAnnotationType.Plus:
                        me.IconKind = PackIconForkAwesomeKind.PlusSquareSolid;
                        break;

                    case RoundedButtonAnnotationType.Minus:
                        me.IconKind = PackIconForkAwesomeKind.MinusSquareSolid;
                        break;

                    case RoundedButtonAnnotationType.Question:
                        me.IconKind = PackIconForkAwesomeKind.QuestionCircleSolid;
                        break;
                }
            }
        }
        public PackIconForkAwesomeKind IconKind
        {
            get { return (PackIconForkAwesomeKind)GetValue(IconKindProperty); }
            set { SetValue(IconKindProperty, value); }
        }
        /// <summary>
        /// Setting IconKind directly is overwritten by the next AnnotationType change. Re-assigning
        /// the current type does not count as a change. For example, if the type is Plus and
        /// IconKind is set to another glyph, setting the type to Plus again keeps that glyph.
        /// </summary>
        public static readonly DependencyProperty IconKindProperty =
            DependencyProperty.Register("IconKind", typeof(PackIconForkAwesomeKind), typeof(RoundedButtonAnnotation), new PropertyMetadata(PackIconForkAwesomeKind.PlusSquareSolid, IconKindPropertyChanged));

        private static void IconKindPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is RoundedButtonAnnotation me
                && e.NewValue is PackIconForkAwesomeKind kind)
            {

            }
        }
    }
}
