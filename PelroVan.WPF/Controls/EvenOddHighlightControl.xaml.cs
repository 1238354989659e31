/*
 * Paints alternating background stripes behind the rows or columns of the Grid that directly
 * contains this control. On Loaded it stretches itself across that parent and keeps references to
 * the parent's row and column definitions. It then rebuilds its inner container grid with a copy
 * of each definition and one stretched child Grid per row or column. Stripes at even indexes get
 * EvenBrush and odd ones get OddBrush, both read from the properties at the moment the container
 * is built.
 */
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Interaction logic for EvenOddHighlightControl.xaml
    /// </summary>
    public partial class EvenOddHighlightControl : UserControl
    {
        /// <summary>
        /// Inner grid from the markup that receives the stripe definitions and children; if it is
        /// null, a rebuild does nothing.
        /// </summary>
        private Grid _EvenOddContainer { get; set; }

        /// <summary>
        /// These are the parent's own definition collections, not copies, so a rebuild sees its
        /// current rows and columns; they stay null until Loaded finds a Grid parent.
        /// </summary>
        private RowDefinitionCollection _ParentRows { get; set; }
        private ColumnDefinitionCollection _ParentColumns { get; set; }

        public EvenOddHighlightControl()
        {
            InitializeComponent();

            // Must come after InitializeComponent, which is what assigns the named
            // PART_EvenOddContainer field.
            _EvenOddContainer = PART_EvenOddContainer;
            // The parent is not known in the constructor, so the stripes are built once the
            // control is loaded into the visual tree.
            this.Loaded += EvenOddHighlightControl_Loaded;
        }

        #region public Members
        #region DependancyProperties

        /// <summary>
        /// Chooses whether stripes follow the parent's rows or its columns; the default is Rows.
        /// </summary>
        public static readonly DependencyProperty EvenOddModeProperty =
           DependencyProperty.Register(
           nameof(EvenOddMode), typeof(EvenOddMode), typeof(EvenOddHighlightControl),
           new PropertyMetadata(defaultValue: EvenOddMode.Rows, EvenOddModePropertyChanged));

        public EvenOddMode EvenOddMode
        {
            get => (EvenOddMode)GetValue(EvenOddModeProperty);
            set => SetValue(EvenOddModeProperty, value);
        }
        
        static void EvenOddModePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            EvenOddHighlightControl uc = d as EvenOddHighlightControl;

            if (d is EvenOddHighlightControl && e.NewValue is EvenOddMode _EvenOddMode)
            {

            }
        }

        public static readonly DependencyProperty EvenBrushProperty =
           DependencyProperty.Register(
           nameof(EvenBrush), typeof(Brush), typeof(EvenOddHighlightControl),
           new PropertyMetadata(defaultValue: Brushes.Orange, EvenBrushPropertyChanged));

        public Brush EvenBrush
        {
            get => (Brush)GetValue(EvenBrushProperty);
            set => SetValue(EvenBrushProperty, value);
        }
        static void EvenBrushPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            EvenOddHighlightControl uc = d as EvenOddHighlightControl;

            if (d is EvenOddHighlightControl && e.NewValue is Brush _EvenBrush)
            {

            }
        }

        public static readonly DependencyProperty OddBrushProperty =
           DependencyProperty.Register(
           nameof(OddBrush), typeof(Brush), typeof(EvenOddHighlightControl),
           new PropertyMetadata(defaultValue: Brushes.Blue, OddBrushPropertyChanged));

        public Brush OddBrush
        {
            get => (Brush)GetValue(OddBrushProperty);
            set => SetValue(OddBrushProperty, value);
        }
        static void OddBrushPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            EvenOddHighlightControl uc = d as EvenOddHighlightControl;

            if (d is EvenOddHighlightControl && e.NewValue is Brush _OddBrush)
            {

            }
        }
        #endregion
        #endregion
        #region Private Members

        private void EvenOddHighlightControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Only a direct Grid parent is supported; with any other parent the container stays
            // empty and the captured collections stay null.
            if(this.Parent is not Grid parentGrid)
                return;

            // A span of 999 reaches past any realistic count; Grid limits a span to the
            // definitions that exist, so with 3 parent rows the control covers from its own row to
            // the last one.
            Grid.SetRowSpan(this, 999);
            Grid.SetColumnSpan(this, 999);

            _ParentColumns = parentGrid.ColumnDefinitions;
            _ParentRows = parentGrid.RowDefinitions;

            InitialiseEvenOddContainer();
        }

        private void InitialiseEvenOddContainer()
        {
            var containerGrid = _EvenOddContainer;
            if (containerGrid is null)
                return;

            // Clearing first stops a rebuild from stacking duplicate definitions and stripes when
            // Loaded fires again, for example after the control is removed and re-added.
            containerGrid.Children.Clear();
            containerGrid.RowDefinitions.Clear();
            containerGrid.ColumnDefinitions.Clear();

            // Any mode value other than Rows or Columns leaves the container cleared and empty.
            switch (EvenOddMode) 
            {
                case EvenOddMode.Rows:
                    InitialiseEvenOddRows(containerGrid);
                    break;
                case EvenOddMode.Columns:
                    InitialiseEvenOddColumns(containerGrid);
                    break;
            }
        }
        private void InitialiseEvenOddRows(Grid containerGrid)
        {
            if (_ParentRows is null)
                return;

            // Pairs each definition with its index, which is used both for Grid.Row placement and
            // for the even or odd choice.
            var _IndexedRows = _ParentRows.Select((x, i) => (x, i));
            foreach(var _Row in _IndexedRows) 
            {
                var _OriginalRow = _Row.x;
                var _RowIndex = _Row.i;

                // Copying Height, MinHeight and MaxHeight makes each stripe row size by the same
                // rules as its parent row.
                var _RowDefinition = new RowDefinition
                {
                    Height = _OriginalRow.Height,
                    MinHeight = _OriginalRow.MinHeight,
                    MaxHeight = _OriginalRow.MaxHeight,
                };

                containerGrid.RowDefinitions.Add(_RowDefinition);

                var rowgrid = new Grid
                {
                    HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch,
                    VerticalAlignment = VerticalAlignment.Stretch
                };
                Grid.SetRow(rowgrid, _RowIndex);
                // Index 0 counts as even, so rows 0, 1 and 2 get EvenBrush, OddBrush and
                // EvenBrush.
                SetEvenOddBackground(rowgrid, _RowIndex % 2 == 0);

                containerGrid.Children.Add(rowgrid);
            }
        }
        private void InitialiseEvenOddColumns(Grid containerGrid)
        {
            if (_ParentColumns is null)
                return;

            // Same steps as for rows, using widths and Grid.Column instead.
            var _IndexedColumns = _ParentColumns.Select((x, i) => (x, i));
            foreach (var _Column in _IndexedColumns)
            {
                var _OriginalColumn = _Column.x;
                var _ColumnIndex = _Column.i;

                var _ColumnDefinition = new ColumnDefinition
                {
                    Width = _OriginalColumn.Width,
                    MinWidth = _OriginalColumn.MinWidth,
                    MaxWidth = _OriginalColumn.MaxWidth,
                };

                containerGrid.ColumnDefinitions.Add(_ColumnDefinition);

                var _Grid = new Grid
                {
                    HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch,
                    VerticalAlignment = VerticalAlignment.Stretch
                };
                Grid.SetColumn(_Grid, _ColumnIndex);
                SetEvenOddBackground(_Grid, _ColumnIndex % 2 == 0);

                containerGrid.Children.Add(_Grid);
            }
        }

        /// <summary>
        /// The brush is read at call time, so the current EvenBrush or OddBrush value is assigned
        /// to every matching stripe.
        /// </summary>
        private void SetEvenOddBackground(Grid grid, bool isEven)
        {
            if (isEven)
            {
                grid.Background = EvenBrush;
            }
            else
            {
                grid.Background = OddBrush;
            }
        }
        #endregion

    }
}
