/*
 * Shows JSON in a tree, taking JsonItem as text to parse or as a parsed JToken and placing that
 * root as the single top-level node. Loading runs on Loaded and again whenever JsonItem changes
 * afterwards, each time clearing the tree first. Expand-all and collapse-all walk each level
 * through its container generator behind a short timer and a wait cursor. Parse failures and null
 * tokens become toasts sent through Messenger.
 */
using System;
using CommunityToolkit.Mvvm.Messaging;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Threading;
using SiMon_Common.Messages;


namespace PelroVan.WPF.Controls.Json
{
    public partial class JsonViewer
    {
        private const GeneratorStatus _Generated = GeneratorStatus.ContainersGenerated;

#pragma warning disable MVVMTK0045
        /// <summary>
        /// Defaults to the shared weak-reference messenger; it can be replaced to send the toasts
        /// elsewhere.
        /// </summary>
        public IMessenger Messenger { get; set; } = WeakReferenceMessenger.Default;
#pragma warning restore MVVMTK0045

        #region Load expanded
        public static readonly DependencyProperty LoadExpandedProperty = DependencyProperty.Register(
            nameof(LoadExpanded),
            typeof(bool),
            typeof(JsonViewer),
            new PropertyMetadata(false, LoadExpandedPropertyChanged));

        public bool LoadExpanded {
            get => (bool)GetValue(LoadExpandedProperty);
            set => SetValue(LoadExpandedProperty, value);
        }

        private static void LoadExpandedPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is JsonViewer jsonViewer && e.NewValue is bool boolValue)
            {
            }
        }
        #endregion

        #region Json

        public static readonly DependencyProperty JsonItemProperty = DependencyProperty.Register(
            nameof(JsonItem),
            typeof(object),
            typeof(JsonViewer),
            new PropertyMetadata(null, JsonItemPropertyChanged));

        public object JsonItem
        {
            get => GetValue(JsonItemProperty);
            set => SetValue(JsonItemProperty, value);
        }

        /// <summary>
        /// A JsonItem set after loading, such as one that arrives through a binding, is shown at
        /// once; before loading, Loaded shows it.
        /// </summary>
        private static void JsonItemPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is JsonViewer { IsLoaded: true } jsonViewer) jsonViewer.Load();
        }

        #endregion

        public JsonViewer()
        {
            InitializeComponent();

            Loaded += JsonViewer_Loaded;
        }

        private void JsonViewer_Loaded(object sender, RoutedEventArgs e)
        {
            Load();
        }

        public void Load()
        {
            // Clear
            JsonTreeView.ItemsSource = null;
            // ItemsSource is cleared first because WPF throws InvalidOperationException on
            // Items.Clear while an ItemsSource is in use.
            JsonTreeView.Items.Clear();

            if (JsonItem == null)
                return;

            // Text or token
            if (JsonItem is not string jsonString)
            {
                // A JsonItem that is neither a string nor a JToken leaves the tree empty, with no
                // toast.
                if ((JsonItem is not JToken jToken))
                    return;

                Load(jToken);
            }
            else Load(jsonString);
        }

        public void Load(string json)
        {
            try
            {
                // Invalid text makes JToken.Parse throw; that and any exception from loading the
                // parsed token end up in one toast carrying the exception message.
                var jToken = JToken.Parse(json);
                // Load the json object
                Load(jToken);
            }
            catch (Exception e)
            {
                Messenger.Send(new ToastMessage(true, $"Could not open the json string: {e.Message}"));
            }
        }

        public void Load(JToken jtoken)
        {
            //Clear
            JsonTreeView.ItemsSource = null;
            JsonTreeView.Items.Clear();

            if (jtoken == null)
            {
                Messenger.Send(new ToastMessage(true, "Json token was null"));
                return;
            }
            // Wrapping the root in a one-item list makes it the single top-level node.
            var treeViewItems = new List<JToken>() { jtoken };
            JsonTreeView.ItemsSource = treeViewItems;

            //Expand
            if (LoadExpanded)
                ToggleItems(true);
        }

        private void JValue_OnMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Only a double click copies; single and triple clicks are ignored.
            if (e.ClickCount != 2) return;

            if (sender is not TextBlock item) return;

            try
            {
                // Copy the value to the clipboard
                Clipboard.SetText(item.Text);
            }
            catch (Exception exception)
            {
                // Clipboard access can fail, for example when another process holds the clipboard;
                // the failure is only traced as a warning.
                Trace.TraceWarning($"Failed to set clipboard value: {exception}");
            }
        }

        private void ExpandAll(object sender, RoutedEventArgs e)
        {
            ToggleItems(true);
        }

        private void CollapseAll(object sender, RoutedEventArgs e)
        {
            ToggleItems(false);
        }

        private void ToggleItems(bool isExpanded)
        {
            if (JsonTreeView.Items.IsEmpty)
                return;

            var prevCursor = Cursor;
            Cursor = Cursors.Wait;

            // A one-shot 500 ms timer on the application dispatcher runs the walk later, so the
            // wait cursor is in place before the work begins; the handler unsubscribes itself and
            // stops the timer so it fires once.
            var timer = new DispatcherTimer(DispatcherPriority.Normal, Application.Current.Dispatcher) 
            { 
                Interval = TimeSpan.FromMilliseconds(500) 
            };
            EventHandler? tickHandler = null;
            tickHandler = (sender, r) =>
            {
                timer.Tick -= tickHandler;
                timer.Stop();

                ToggleItems(JsonTreeView, JsonTreeView.Items, isExpanded);
                // Restored after the synchronous part of the walk; levels whose containers were
                // not yet generated are toggled later through StatusChanged.
                Cursor = prevCursor;
            };
            timer.Tick += tickHandler;
            timer.Start();
        }

        private void ToggleItems(ItemsControl parentContainer, ItemCollection items, bool isExpanded)
        {
            // Each node has its own generator, so a level whose containers are not generated yet
            // waits on StatusChanged, and Recurse rechecks the status each time it fires.
            var itemGen = parentContainer.ItemContainerGenerator;

            // If children have already been generated, then recurse
            if (itemGen.Status == _Generated)
                Recurse(items, isExpanded, itemGen);
            // Otherwise wait for the children to be generated
            else
                itemGen.StatusChanged += delegate { Recurse(items, isExpanded, itemGen); };
        }

        private void Recurse(ItemCollection items, bool isExpanded, ItemContainerGenerator itemGen)
        {
            // StatusChanged also fires for states such as GeneratingContainers; only a finished
            // generation is walked.
            if (itemGen.Status != _Generated)
                return;

            foreach (var i in items)
            {
                // A parent is toggled before descending, so expanding a root object holding two
                // arrays sets the root, then each array, then their items.
                var treeNode = itemGen.ContainerFromItem(i) as TreeViewItem;

                // Expand the current node
                treeNode!.IsExpanded = isExpanded;

                // Recurse into the children
                ToggleItems(treeNode, treeNode.Items, isExpanded);
            }
        }


        private void JsonTreeView_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            // Marking the preview handled keeps the tree view from scrolling itself; the new
            // MouseWheel event raised from this viewer bubbles to enclosing elements so an outer
            // scroll area can scroll instead.
            e.Handled = true;

            var eventArg = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
            {
                RoutedEvent = MouseWheelEvent,
                Source = sender
            };
            RaiseEvent(eventArg);
        }
    }
}
