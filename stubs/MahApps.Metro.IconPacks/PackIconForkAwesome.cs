// Stand-in for MahApps.Metro.IconPacks' PackIconForkAwesome: draws a plain symbol for each icon kind the callers
// use (the first letter of the kind's name for others), scaled to the control's size, in its Foreground.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/iconpacks", "MahApps.Metro.IconPacks")]
[assembly: XmlnsPrefix("http://metro.mahapps.com/winfx/xaml/iconpacks", "iconPacks")]

namespace MahApps.Metro.IconPacks
{
    /// <summary>The ForkAwesome icons that the callers name.</summary>
    public enum PackIconForkAwesomeKind
    {
        /// <summary>
        /// Lists only a few kinds; the MahApps enum has a member for every ForkAwesome icon.
        /// </summary>
        None,
        Activitypub,
        ArrowDown,
        ArrowLeft,
        ArrowRight,
        ArrowsV,
        Codepen,
        Cog,
        Cube,
        Desktop,
        EllipsisV,
        ExternalLink,
        Eye,
        EyeSlash,
        FileImageO,
        FontAwesome,
        Heartbeat,
        Laptop,
        List,
        Minus,
        MinusSquareSolid,
        Plus,
        PlusSquareSolid,
        PowerOff,
        Question,
        QuestionCircle,
        QuestionCircleSolid,
        Refresh,
        Safari,
        Sort,
        Table,
        User,
        UserCircle,
        WindowClose,
    }

    public class PackIconForkAwesome : Control
    {
        private static readonly Dictionary<PackIconForkAwesomeKind, string> _Symbols = new()
        {
            [PackIconForkAwesomeKind.None] = "",
            [PackIconForkAwesomeKind.ArrowDown] = "\u2193",
            [PackIconForkAwesomeKind.ArrowLeft] = "\u2190",
            [PackIconForkAwesomeKind.ArrowRight] = "\u2192",
            [PackIconForkAwesomeKind.ArrowsV] = "\u2195",
            [PackIconForkAwesomeKind.Cog] = "\u2699",
            [PackIconForkAwesomeKind.EllipsisV] = "\u22EE",
            [PackIconForkAwesomeKind.ExternalLink] = "\u2197",
            [PackIconForkAwesomeKind.Heartbeat] = "\u2665",
            [PackIconForkAwesomeKind.List] = "\u2261",
            [PackIconForkAwesomeKind.Minus] = "\u2212",
            [PackIconForkAwesomeKind.MinusSquareSolid] = "\u229F",
            [PackIconForkAwesomeKind.Plus] = "+",
            [PackIconForkAwesomeKind.PlusSquareSolid] = "\u229E",
            [PackIconForkAwesomeKind.PowerOff] = "\u23FB",
            [PackIconForkAwesomeKind.Question] = "?",
            [PackIconForkAwesomeKind.QuestionCircle] = "?",
            [PackIconForkAwesomeKind.QuestionCircleSolid] = "?",
            [PackIconForkAwesomeKind.Refresh] = "\u21BB",
            [PackIconForkAwesomeKind.Sort] = "\u21C5",
            [PackIconForkAwesomeKind.WindowClose] = "\u00D7",
        };

        public static readonly DependencyProperty KindProperty = DependencyProperty.Register(
            nameof(Kind), typeof(PackIconForkAwesomeKind), typeof(PackIconForkAwesome),
            new FrameworkPropertyMetadata(PackIconForkAwesomeKind.None, FrameworkPropertyMetadataOptions.AffectsRender));

        static PackIconForkAwesome()
        {
            WidthProperty.OverrideMetadata(typeof(PackIconForkAwesome), new FrameworkPropertyMetadata(16d));
            HeightProperty.OverrideMetadata(typeof(PackIconForkAwesome), new FrameworkPropertyMetadata(16d));
            ForegroundProperty.OverrideMetadata(typeof(PackIconForkAwesome),
                new FrameworkPropertyMetadata(SystemColors.ControlTextBrush, FrameworkPropertyMetadataOptions.Inherits | FrameworkPropertyMetadataOptions.AffectsRender));
        }

        public PackIconForkAwesomeKind Kind
        {
            get => (PackIconForkAwesomeKind)GetValue(KindProperty);
            set => SetValue(KindProperty, value);
        }

        /// <summary>The symbol drawn for a kind.</summary>
        private static string SymbolOf(PackIconForkAwesomeKind kind)
        {
            if (_Symbols.TryGetValue(kind, out var symbol)) return symbol;
            var name = kind.ToString();
            return char.IsLetter(name[0]) ? name.Substring(0, 1) : "?";
        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            base.OnRender(drawingContext);
            var symbol = SymbolOf(Kind);
            var size = Math.Min(ActualWidth, ActualHeight);
            if (symbol.Length == 0 || size <= 0) return;

            // Draws a text glyph in Segoe UI Symbol, or the first letter of the kind's name for
            // kinds without an entry, where the MahApps control draws each kind's vector path.
            var text = new FormattedText(symbol, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight,
                new Typeface("Segoe UI Symbol"), size, Foreground, VisualTreeHelper.GetDpi(this).PixelsPerDip);
            drawingContext.DrawText(text, new Point((ActualWidth - text.Width) / 2, (ActualHeight - text.Height) / 2));
        }
    }
}
