// Stand-in for AvalonEdit's highlighting definitions (ICSharpCode.AvalonEdit.Highlighting and .Xshd): a
// definition is a name with named colours, read from an .xshd file's SyntaxDefinition and Color elements and
// registered by name. The editor stand-in keeps the definition but draws the text in one colour.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using System.Xml;
using System.Xml.Linq;

namespace ICSharpCode.AvalonEdit.Highlighting
{
    public interface IHighlightingDefinition
    {
        string Name { get; }

        IEnumerable<HighlightingColor> NamedHighlightingColors { get; }
    }

    public interface IHighlightingDefinitionReferenceResolver
    {
        IHighlightingDefinition GetDefinition(string name);
    }

    public abstract class HighlightingBrush
    {
        public abstract Brush GetBrush();
    }

    public sealed class SimpleHighlightingBrush : HighlightingBrush
    {
        private readonly SolidColorBrush _Brush;

        public SimpleHighlightingBrush(Color color) : this(new SolidColorBrush(color))
        {
        }

        public SimpleHighlightingBrush(SolidColorBrush brush)
        {
            _Brush = brush;
            _Brush.Freeze();
        }

        public override Brush GetBrush() => _Brush;

        public override string ToString() => _Brush.ToString();
    }

    public class HighlightingColor
    {
        public string Name { get; set; }

        public HighlightingBrush Foreground { get; set; }
    }

    internal class HighlightingDefinition : IHighlightingDefinition
    {
        private readonly List<HighlightingColor> _Colors;

        public HighlightingDefinition(string name, List<HighlightingColor> colors)
        {
            Name = name;
            _Colors = colors;
        }

        public string Name { get; }

        public IEnumerable<HighlightingColor> NamedHighlightingColors => _Colors;

        public override string ToString() => Name;
    }

    public class HighlightingManager : IHighlightingDefinitionReferenceResolver
    {
        private readonly Dictionary<string, IHighlightingDefinition> _ByName = new();

        public static HighlightingManager Instance { get; } = new();

        /// <summary>Registers (or replaces) the definition under its name; nothing here looks definitions up by file extension.</summary>
        public void RegisterHighlighting(string name, string[] extensions, IHighlightingDefinition highlighting)
        {
            if (highlighting is null) throw new ArgumentNullException(nameof(highlighting));
            lock (_ByName) _ByName[name] = highlighting;
        }

        public IHighlightingDefinition GetDefinition(string name)
        {
            lock (_ByName) return _ByName.TryGetValue(name, out var definition) ? definition : null;
        }
    }
}

namespace ICSharpCode.AvalonEdit.Highlighting.Xshd
{
    public static class HighlightingLoader
    {
        /// <summary>Reads the definition's name and its Color elements (name and foreground).</summary>
        public static IHighlightingDefinition Load(XmlReader reader, IHighlightingDefinitionReferenceResolver resolver)
        {
            var root = XDocument.Load(reader).Root ?? throw new XmlException("The highlighting definition is empty.");
            if (root.Name.LocalName != "SyntaxDefinition") throw new XmlException("The root element must be SyntaxDefinition.");

            var colors = root.Descendants().Where(element => element.Name.LocalName == "Color").Select(element => new HighlightingColor
            {
                Name = (string)element.Attribute("name"),
                Foreground = ReadBrush((string)element.Attribute("foreground")),
            }).ToList();

            return new HighlightingDefinition((string)root.Attribute("name"), colors);
        }

        private static HighlightingBrush ReadBrush(string color) =>
            string.IsNullOrWhiteSpace(color) ? null : new SimpleHighlightingBrush((Color)ColorConverter.ConvertFromString(color));
    }
}
