/*
 * Holds a text editor in a window, exposing the title and text as plain properties that raise
 * PropertyChanged, and the highlighting name, button-bar flag, button-bar content and read-only
 * flag as dependency properties. The constructor gives each window its own button-bar list, builds
 * the XAML content, then stores the title and text. A new SyntaxHighlighting name reaches the
 * Editor element only once that element exists and the name is not blank.
 */
using System;
using ICSharpCode.AvalonEdit;
using ICSharpCode.AvalonEdit.Editing;
using ICSharpCode.AvalonEdit.Highlighting;
using ICSharpCode.AvalonEdit.Rendering;
using MahApps.Metro.Controls;
using PelroVan.WPF.Components.AvalonEditorHelpers;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Interaction logic for CodeEditorWindow.xaml
    /// </summary>
    public partial class CodeEditorWindow : Window, INotifyPropertyChanged
    {
        #region Properties

        #region WindowTitle
        private string _WindowTitle = "Read-only editor";
        #endregion

        #region EditorContent
        private string _EditorText = "No content";
        #endregion        

        #region SyntaxHighlighting
        /// <summary>
        /// Defaults to an empty string, which the change callback ignores, so no highlighting is
        /// applied until a non-blank name is set.
        /// </summary>
        public static readonly DependencyProperty SyntaxHighlightingProperty = DependencyProperty.Register(
                "SyntaxHighlighting", typeof(string), typeof(CodeEditorWindow),
                new PropertyMetadata("", SyntaxHighlightingPropertyChanged)
            );

        #endregion

        #region HasButtonBar
        public static readonly DependencyProperty HasButtonBarProperty = DependencyProperty.Register(
            "HasButtonBar", typeof(bool), typeof(CodeEditorWindow),
            new PropertyMetadata(false));

        public bool HasButtonBar
        {
            get
            {
                return (bool)GetValue(HasButtonBarProperty);
            }
            set
            {
                SetValue(HasButtonBarProperty, value);
            }
        }
        #endregion

        #region ButtonBarContent

        public static readonly DependencyProperty ButtonBarContentProperty = DependencyProperty.Register(
            "ButtonBarContent", typeof(List<FrameworkElement>), typeof(CodeEditorWindow),
            new PropertyMetadata(null, ButtonBarContentPropertyChanged));

        public List<FrameworkElement> ButtonBarContent
        {
            get => (List<FrameworkElement>)GetValue(ButtonBarContentProperty);
            set => SetValue(ButtonBarContentProperty, value);
        }
        #endregion

        #region IsReadOnly

        public static readonly DependencyProperty IsReadOnlyProperty = DependencyProperty.Register(
            "IsReadOnly", typeof(bool), typeof(CodeEditorWindow),
            new PropertyMetadata(false, IsReadOnlyPropertyChanged));

        public bool IsReadOnly
        {
            get => (bool)GetValue(IsReadOnlyProperty);
            set => SetValue(IsReadOnlyProperty, value);
        }

        #endregion

        #endregion

        public string WindowTitle
        {
            get => _WindowTitle;
            set => SetProperty(ref _WindowTitle, value);
        }

        public string EditorText
        {
            get => _EditorText;
            set => SetProperty(ref _EditorText, value);
        }

        #region Functions

        public CodeEditorWindow(string windowTitle, string editorText)
        {
            // Gives this instance its own empty list in place of the null metadata default, before
            // InitializeComponent builds the XAML content; SetCurrentValue does this without
            // making it a local value, so markup or bindings can still supply the property.
            SetCurrentValue(ButtonBarContentProperty, new List<FrameworkElement>());
            InitializeComponent();

            // Set through SetProperty after the content is built; a title or text equal to the
            // field's default raises no PropertyChanged.
            WindowTitle = windowTitle;
            EditorText = editorText;
            
        }

        /// <summary>
        /// Sets a property
        /// </summary>
        /// <typeparam name="T">The Type</typeparam>
        /// <param name="property">The Property to set</param>
        /// <param name="value">The Value to set</param>
        /// <param name="propertyName">The Name of the Property</param>
        private void SetProperty<T>(ref T property, T value,
            [CallerMemberName] string propertyName = "")
        {
            try
            {
                // object.Equals decides whether anything changed, so assigning an equal string,
                // e.g. "No content" to a fresh window's EditorText, raises nothing.
                if (Equals(property, value)) return;
                property = value;
                OnPropertyChanged(propertyName);
            }
            catch (Exception e)
            {
                // Exceptions, including one thrown by a PropertyChanged handler after the field
                // was assigned, are only written to debug output and not rethrown, so the new
                // value stays stored.
                System.Diagnostics.Debug.WriteLine(e);
            }
        }
        #endregion

        #region Events
        /// <summary>
        /// The empty delegate means the event always has a subscriber and is never null.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = delegate { };


        #region Handlers

        #region SyntaxHighlighting
        public string SyntaxHighlighting
        {
            get => (string) GetValue(SyntaxHighlightingProperty);
            set => SetValue(SyntaxHighlightingProperty, value);
        }

        private static void SyntaxHighlightingPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Returns while the Editor element is not yet available, so a name set at that point
            // is not applied here.
            if (d is not CodeEditorWindow codeEditorWindow || codeEditorWindow.Editor == null) return;

            // Null, empty or whitespace names are ignored: changing from "C#" to "" never calls
            // SetEditorSyntaxHighlighting, so the highlighting applied for "C#" is left in place.
            if (e.NewValue is not string newValue || string.IsNullOrWhiteSpace(newValue))
                return;

            codeEditorWindow.Editor.SetEditorSyntaxHighlighting(newValue);
        }


        #endregion

        #region ButtonBarContent

        private static void ButtonBarContentPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) { }

        #endregion

        #region IsReadOnly

        private static void IsReadOnlyPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e){ }

        #endregion

        #endregion

        /// <summary>
        /// SetProperty passes along the name it captured, so the event names the public property,
        /// such as EditorText, rather than SetProperty.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string property = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(property));
        }
        #endregion
    }
}
