/*
 * Recolors AvalonEdit highlighting definitions for C#, VB, XAML and JSON so their token colors
 * follow the active MahApps theme palette. Each public Update method looks up named colors in the
 * definition by exact name, reads palette Color values from a ResourceDictionary through the
 * ColorResource enum, then overwrites each found color's foreground with a new brush. Every
 * language has two overloads: one takes a ResourceDictionary directly, the other asks ControlzEx's
 * ThemeManager for the current theme and uses its resources, doing nothing if none is detected.
 * The definition object is changed in place, so the call must be repeated after each theme switch.
 */
#region Imports

using System;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Media;

using ControlzEx.Theming;

using ICSharpCode.AvalonEdit.Highlighting;

#endregion

namespace PelroVan.WPF.Static
{
    /// <summary>
    /// Holds no state and every method is static; the private helpers are extension methods visible
    /// only inside this class, which keeps the Update methods terse.
    /// </summary>
    public static class SyntaxHighlightingEnhancer
    {
        /// <summary>
        /// Returns the definition's named color whose Name equals identifier, or null when none
        /// matches; callers pass that null straight on to SetForeground, which tolerates it.
        /// </summary>
        private static HighlightingColor FindColor(this IHighlightingDefinition definition, string identifier)
        {
            // The comparison is ordinal and case-sensitive, so "comment" would not find a color
            // named "Comment"; if two colors share a name, the first in enumeration order wins.
            return definition.NamedHighlightingColors.FirstOrDefault(namedColor => string.Equals(namedColor.Name, identifier, StringComparison.Ordinal));
        }

        /// <summary>
        /// Tolerates null so that a definition lacking one named color still gets all its other
        /// colors updated instead of stopping on a NullReferenceException.
        /// </summary>
        private static void SetForeground(this HighlightingColor highlightColor, Color color)
        {
            if (highlightColor == null)
            {
                // The warning goes to Trace listeners only and does not say which identifier
                // failed to match.
                Trace.TraceWarning("Highlight color was null");
                return;
            }

            // Replaces only the foreground, leaving background, weight and style as they were. The
            // brush holds a copy of the Color value, so a later palette change shows up only after
            // an Update method runs again.
            highlightColor.Foreground = new SimpleHighlightingBrush(color);
        }

        /// <summary>
        /// Names the palette entries the Update methods can read; each member needs a case in
        /// ResourceKey, otherwise reading it throws.
        /// </summary>
        private enum ColorResource
        {
            Highlight,
            /// <summary>
            /// Accent maps to the AccentBase key and Accent1 to the plain Accent key, so enum names
            /// and key suffixes do not line up one to one.
            /// </summary>
            Accent,
            Accent1,
            Accent2,
            Accent3,
            Accent4,
            ThemeForeground,
            IdealForeground,
            Gray1,
            Gray2,
            Gray3
        }

        /// <summary>
        /// Translates an enum value into the MahApps resource key used to index the theme's
        /// ResourceDictionary; each string must match the theme's key exactly or the lookup in
        /// GetColor fails.
        /// </summary>
        private static string ResourceKey(this ColorResource resource)
        {
            switch (resource)
            {
                case ColorResource.Highlight:
                    return "MahApps.Colors.Highlight";
                case ColorResource.Accent:
                    return "MahApps.Colors.AccentBase";
                case ColorResource.Accent1:
                    return "MahApps.Colors.Accent";
                case ColorResource.Accent2:
                    return "MahApps.Colors.Accent2";
                case ColorResource.Accent3:
                    return "MahApps.Colors.Accent3";
                case ColorResource.Accent4:
                    return "MahApps.Colors.Accent4";
                case ColorResource.ThemeForeground:
                    return "MahApps.Colors.ThemeForeground";
                case ColorResource.IdealForeground:
                    return "MahApps.Colors.IdealForeground";
                case ColorResource.Gray1:
                    return "MahApps.Colors.Gray1";
                case ColorResource.Gray2:
                    return "MahApps.Colors.Gray2";
                case ColorResource.Gray3:
                    return "MahApps.Colors.Gray3";
                // Reached only for a value outside the declared members, such as
                // (ColorResource)42, or for a member added to the enum without a case here.
                default:
                    throw new InvalidOperationException();
            }
        }

        /// <summary>
        /// Maps the enum to its key and reads that entry from the dictionary; the
        /// ResourceDictionary indexer also searches merged dictionaries, so the palette may sit in
        /// one of those.
        /// </summary>
        private static Color GetColor(this ResourceDictionary resources, ColorResource resource)
        {
            string key = resource.ResourceKey();
            // Unboxing needs an exact Color: a null from a missing key, or an entry of another
            // type such as a SolidColorBrush, throws here rather than yielding a default.
            return (Color)resources[key];
        }

        /// <summary>
        /// Colors the C# definition from a caller-supplied dictionary, which must hold every
        /// palette key read below; no theme detection happens in this overload.
        /// </summary>
        public static void UpdateCSharpHighlight(IHighlightingDefinition definition, ResourceDictionary resources)
        {
            // These names must match the named colors of the C# highlighting definition; any that
            // is absent yields null and is skipped with a trace warning.
            HighlightingColor comment = definition.FindColor("Comment");
            HighlightingColor str = definition.FindColor("String");
            HighlightingColor strInt = definition.FindColor("StringInterpolation");
            HighlightingColor chr = definition.FindColor("Char");
            HighlightingColor preProc = definition.FindColor("Preprocessor");
            HighlightingColor valWord = definition.FindColor("ValueTypeKeywords");
            HighlightingColor refType = definition.FindColor("ReferenceTypeKeywords");
            HighlightingColor calls = definition.FindColor("MethodCall");
            HighlightingColor num = definition.FindColor("NumberLiteral");
            HighlightingColor reserved = definition.FindColor("Keywords");
            HighlightingColor goTo = definition.FindColor("GotoKeywords");
            HighlightingColor context = definition.FindColor("ContextKeywords");
            HighlightingColor control = definition.FindColor("ExceptionKeywords");
            HighlightingColor check = definition.FindColor("CheckedKeyword");
            HighlightingColor unsafeWord = definition.FindColor("UnsafeKeywords");
            HighlightingColor op = definition.FindColor("OperatorKeywords");
            HighlightingColor paramsWord = definition.FindColor("ParameterModifiers");
            HighlightingColor modifier = definition.FindColor("Modifiers");
            HighlightingColor visibility = definition.FindColor("Visibility");
            HighlightingColor namespaceWord = definition.FindColor("NamespaceKeywords");
            HighlightingColor getSet = definition.FindColor("GetSetAddRemove");
            HighlightingColor trueFalse = definition.FindColor("TrueFalse");
            HighlightingColor sysType = definition.FindColor("TypeKeywords");
            HighlightingColor context2 = definition.FindColor("SemanticKeywords");
            HighlightingColor punctuation = definition.FindColor("Punctuation");
            HighlightingColor thisword = definition.FindColor("ThisOrBaseReference");
            HighlightingColor nullword = definition.FindColor("NullOrValueKeywords");

            // All ten palette colors are read before any foreground is changed, so a missing key
            // throws while the definition is still untouched rather than half recolored.
            Color accent = resources.GetColor(ColorResource.Accent);
            Color accent2 = resources.GetColor(ColorResource.Accent2);
            Color accent3 = resources.GetColor(ColorResource.Accent3);
            Color accent4 = resources.GetColor(ColorResource.Accent4);
            Color gray1 = resources.GetColor(ColorResource.Gray1);
            Color gray2 = resources.GetColor(ColorResource.Gray2);
            Color gray3 = resources.GetColor(ColorResource.Gray3);
            Color highlight = resources.GetColor(ColorResource.Highlight);
            Color idealForeground = resources.GetColor(ColorResource.IdealForeground);
            Color themeForeground = resources.GetColor(ColorResource.ThemeForeground);

            // Comments and strings share the Gray1 entry, and preprocessor directives use Gray2.
            comment.SetForeground(gray1);
            str.SetForeground(gray1);
            preProc.SetForeground(gray2);
            // Literal-like tokens (interpolated strings, characters, numbers and true/false) take
            // the base accent color.
            strInt.SetForeground(accent);
            chr.SetForeground(accent);
            num.SetForeground(accent);
            trueFalse.SetForeground(accent);
            // Every keyword group assigned from here on, from value-type keywords through semantic
            // keywords, shares Accent2, so these groups cannot be told apart by color.
            valWord.SetForeground(accent2);
            refType.SetForeground(accent2);
            reserved.SetForeground(accent2);
            goTo.SetForeground(accent2);
            context.SetForeground(accent2);
            check.SetForeground(accent2);
            unsafeWord.SetForeground(accent2);
            op.SetForeground(accent2);
            paramsWord.SetForeground(accent2);
            modifier.SetForeground(accent2);
            control.SetForeground(accent2);
            visibility.SetForeground(accent2);
            namespaceWord.SetForeground(accent2);
            getSet.SetForeground(accent2);
            sysType.SetForeground(accent2);
            context2.SetForeground(accent2);
            // Method calls take the theme's general foreground rather than an accent, so they look
            // like ordinary text.
            calls.SetForeground(themeForeground);
        }

        /// <summary>
        /// Same mapping as the ResourceDictionary overload, but the palette comes from whichever
        /// theme ThemeManager detects at call time.
        /// </summary>
        public static void UpdateCSharpHighlight(IHighlightingDefinition definition, ThemeManager themeManager)
        {
            HighlightingColor comment = definition.FindColor("Comment");
            HighlightingColor str = definition.FindColor("String");
            HighlightingColor strInt = definition.FindColor("StringInterpolation");
            HighlightingColor chr = definition.FindColor("Char");
            HighlightingColor preProc = definition.FindColor("Preprocessor");
            HighlightingColor valWord = definition.FindColor("ValueTypeKeywords");
            HighlightingColor refType = definition.FindColor("ReferenceTypeKeywords");
            HighlightingColor calls = definition.FindColor("MethodCall");
            HighlightingColor num = definition.FindColor("NumberLiteral");
            HighlightingColor reserved = definition.FindColor("Keywords");
            HighlightingColor goTo = definition.FindColor("GotoKeywords");
            HighlightingColor context = definition.FindColor("ContextKeywords");
            HighlightingColor control = definition.FindColor("ExceptionKeywords");
            HighlightingColor check = definition.FindColor("CheckedKeyword");
            HighlightingColor unsafeWord = definition.FindColor("UnsafeKeywords");
            HighlightingColor op = definition.FindColor("OperatorKeywords");
            HighlightingColor paramsWord = definition.FindColor("ParameterModifiers");
            HighlightingColor modifier = definition.FindColor("Modifiers");
            HighlightingColor visibility = definition.FindColor("Visibility");
            HighlightingColor namespaceWord = definition.FindColor("NamespaceKeywords");
            HighlightingColor getSet = definition.FindColor("GetSetAddRemove");
            HighlightingColor trueFalse = definition.FindColor("TrueFalse");
            HighlightingColor sysType = definition.FindColor("TypeKeywords");
            HighlightingColor context2 = definition.FindColor("SemanticKeywords");
            HighlightingColor punctuation = definition.FindColor("Punctuation");
            HighlightingColor thisword = definition.FindColor("ThisOrBaseReference");
            HighlightingColor nullword = definition.FindColor("NullOrValueKeywords");

            // DetectTheme can yield null; the pattern below covers both that case and a theme
            // whose Resources is null.
            var theme = themeManager.DetectTheme();
            // The property pattern binds resources only when both theme and its Resources are
            // non-null; otherwise the method returns with the definition unchanged, although the
            // named-color lookups above have already run.
            if (theme?.Resources is not { } resources)
                return;

            // As in the other overload, every palette read comes before the first SetForeground
            // call, so a missing key leaves the definition untouched.
            Color accent = resources.GetColor(ColorResource.Accent);
            Color accent2 = resources.GetColor(ColorResource.Accent2);
            Color accent3 = resources.GetColor(ColorResource.Accent3);
            Color accent4 = resources.GetColor(ColorResource.Accent4);
            Color gray1 = resources.GetColor(ColorResource.Gray1);
            Color gray2 = resources.GetColor(ColorResource.Gray2);
            Color gray3 = resources.GetColor(ColorResource.Gray3);
            Color highlight = resources.GetColor(ColorResource.Highlight);
            Color idealForeground = resources.GetColor(ColorResource.IdealForeground);
            Color themeForeground = resources.GetColor(ColorResource.ThemeForeground);

            // This block is the same as in the ResourceDictionary overload; changing one without
            // the other makes C# colors depend on which overload ran.
            comment.SetForeground(gray1);
            str.SetForeground(gray1);
            preProc.SetForeground(gray2);
            strInt.SetForeground(accent);
            chr.SetForeground(accent);
            num.SetForeground(accent);
            trueFalse.SetForeground(accent);
            valWord.SetForeground(accent2);
            refType.SetForeground(accent2);
            reserved.SetForeground(accent2);
            goTo.SetForeground(accent2);
            context.SetForeground(accent2);
            check.SetForeground(accent2);
            unsafeWord.SetForeground(accent2);
            op.SetForeground(accent2);
            paramsWord.SetForeground(accent2);
            modifier.SetForeground(accent2);
            control.SetForeground(accent2);
            visibility.SetForeground(accent2);
            namespaceWord.SetForeground(accent2);
            getSet.SetForeground(accent2);
            sysType.SetForeground(accent2);
            context2.SetForeground(accent2);
            calls.SetForeground(themeForeground);
        }

        /// <summary>
        /// Colors the VB definition, whose named colors differ from the C# ones; here, unlike in
        /// the other languages, comments get a fixed color that is not read from the palette.
        /// </summary>
        public static void UpdateVBHighlight(IHighlightingDefinition definition, ResourceDictionary resources)
        {
            // Lookup names must match the VB highlighting definition's named colors; an unmatched
            // name gives null and is skipped with a trace warning.
            HighlightingColor comment = definition.FindColor("Comment");
            HighlightingColor str = definition.FindColor("String");
            HighlightingColor date = definition.FindColor("DateLiteral");
            HighlightingColor pre = definition.FindColor("Preprocessor");
            HighlightingColor types = definition.FindColor("DataTypes");
            HighlightingColor operators = definition.FindColor("Operators");
            HighlightingColor constants = definition.FindColor("Constants");
            HighlightingColor keywords = definition.FindColor("Keywords");
            HighlightingColor statement = definition.FindColor("FunctionKeywords");
            HighlightingColor context = definition.FindColor("ContextKeywords");

            Color accent = resources.GetColor(ColorResource.Accent);
            Color accent2 = resources.GetColor(ColorResource.Accent2);
            Color accent3 = resources.GetColor(ColorResource.Accent3);
            Color accent4 = resources.GetColor(ColorResource.Accent4);
            Color gray1 = resources.GetColor(ColorResource.Gray1);
            Color gray2 = resources.GetColor(ColorResource.Gray2);
            Color gray3 = resources.GetColor(ColorResource.Gray3);
            Color highlight = resources.GetColor(ColorResource.Highlight);
            Color idealForeground = resources.GetColor(ColorResource.IdealForeground);
            Color themeForeground = resources.GetColor(ColorResource.ThemeForeground);

            // Parsed through FromHex, which wraps ColorConverter; a malformed string would throw
            // here, still before any color is changed.
            var orange = FromHex("#FFB94C00");

            // Comments keep this fixed color under every theme, so on a theme switch only the
            // other VB tokens change.
            comment.SetForeground(orange);
            // Strings take IdealForeground, while operators, keywords, function keywords and
            // context keywords below all share Accent3.
            str.SetForeground(idealForeground);
            date.SetForeground(gray2);
            pre.SetForeground(gray3);
            // Data types take the base accent and constants Accent2, the only VB tokens on those
            // two entries.
            types.SetForeground(accent);
            operators.SetForeground(accent3);
            constants.SetForeground(accent2);
            keywords.SetForeground(accent3);
            statement.SetForeground(accent3);
            context.SetForeground(accent3);
        }

        /// <summary>
        /// Theme-detecting twin of the VB overload above; it returns without changes when no theme
        /// or no theme resources are found.
        /// </summary>
        public static void UpdateVBHighlight(IHighlightingDefinition definition, ThemeManager themeManager)
        {
            HighlightingColor comment = definition.FindColor("Comment");
            HighlightingColor str = definition.FindColor("String");
            HighlightingColor date = definition.FindColor("DateLiteral");
            HighlightingColor pre = definition.FindColor("Preprocessor");
            HighlightingColor types = definition.FindColor("DataTypes");
            HighlightingColor operators = definition.FindColor("Operators");
            HighlightingColor constants = definition.FindColor("Constants");
            HighlightingColor keywords = definition.FindColor("Keywords");
            HighlightingColor statement = definition.FindColor("FunctionKeywords");
            HighlightingColor context = definition.FindColor("ContextKeywords");

            var theme = themeManager.DetectTheme();
            if (theme?.Resources is not { } resources)
                return;

            Color accent = resources.GetColor(ColorResource.Accent);
            Color accent2 = resources.GetColor(ColorResource.Accent2);
            Color accent3 = resources.GetColor(ColorResource.Accent3);
            Color accent4 = resources.GetColor(ColorResource.Accent4);
            Color gray1 = resources.GetColor(ColorResource.Gray1);
            Color gray2 = resources.GetColor(ColorResource.Gray2);
            Color gray3 = resources.GetColor(ColorResource.Gray3);
            Color highlight = resources.GetColor(ColorResource.Highlight);
            Color idealForeground = resources.GetColor(ColorResource.IdealForeground);
            Color themeForeground = resources.GetColor(ColorResource.ThemeForeground);

            // Same parse as FromHex, written inline; both VB overloads need the same string for
            // comments to look alike whichever one ran.
            var orange = (Color)ColorConverter.ConvertFromString("#FFB94C00");

            comment.SetForeground(orange);
            str.SetForeground(idealForeground);
            date.SetForeground(gray2);
            pre.SetForeground(gray3);
            types.SetForeground(accent);
            operators.SetForeground(accent3);
            constants.SetForeground(accent2);
            keywords.SetForeground(accent3);
            statement.SetForeground(accent3);
            context.SetForeground(accent3);
        }

        /// <summary>
        /// Colors the XAML definition: tags and the DOCTYPE share Gray2, while attribute names and
        /// CDATA sections share IdealForeground.
        /// </summary>
        public static void UpdateXAMLHighlight(IHighlightingDefinition definition, ResourceDictionary resources)
        {
            HighlightingColor comment = definition.FindColor("Comment");
            HighlightingColor cdata = definition.FindColor("CData");
            HighlightingColor doctype = definition.FindColor("DocType");
            HighlightingColor xmldecl = definition.FindColor("XmlDeclaration");
            HighlightingColor tag = definition.FindColor("XmlTag");
            HighlightingColor name = definition.FindColor("AttributeName");
            HighlightingColor value = definition.FindColor("AttributeValue");
            HighlightingColor entity = definition.FindColor("Entity");
            HighlightingColor brokenEntity = definition.FindColor("BrokenEntity");
            // "SiMon" is looked up exactly as written; it receives the base accent together with
            // entities and broken entities.
            HighlightingColor simon = definition.FindColor("SiMon");

            Color accent = resources.GetColor(ColorResource.Accent);
            Color accent2 = resources.GetColor(ColorResource.Accent2);
            Color accent3 = resources.GetColor(ColorResource.Accent3);
            Color accent4 = resources.GetColor(ColorResource.Accent4);
            Color gray1 = resources.GetColor(ColorResource.Gray1);
            Color gray2 = resources.GetColor(ColorResource.Gray2);
            Color gray3 = resources.GetColor(ColorResource.Gray3);
            Color highlight = resources.GetColor(ColorResource.Highlight);
            Color idealForeground = resources.GetColor(ColorResource.IdealForeground);
            Color themeForeground = resources.GetColor(ColorResource.ThemeForeground);

            // Comments use Gray1 and the XML declaration Gray3, so the three gray entries separate
            // comments, markup structure and the declaration.
            comment.SetForeground(gray1);
            cdata.SetForeground(idealForeground);
            doctype.SetForeground(gray2);
            xmldecl.SetForeground(gray3);
            tag.SetForeground(gray2);
            name.SetForeground(idealForeground);
            // Attribute values are the only XAML token on Accent2.
            value.SetForeground(accent2);
            entity.SetForeground(accent);
            brokenEntity.SetForeground(accent);
            simon.SetForeground(accent);
        }

        /// <summary>
        /// Theme-detecting twin of the XAML overload; the mapping below must match it token for
        /// token to give the same result.
        /// </summary>
        public static void UpdateXAMLHighlight(IHighlightingDefinition definition, ThemeManager themeManager)
        {
            HighlightingColor comment = definition.FindColor("Comment");
            HighlightingColor cdata = definition.FindColor("CData");
            HighlightingColor doctype = definition.FindColor("DocType");
            HighlightingColor xmldecl = definition.FindColor("XmlDeclaration");
            HighlightingColor tag = definition.FindColor("XmlTag");
            HighlightingColor name = definition.FindColor("AttributeName");
            HighlightingColor value = definition.FindColor("AttributeValue");
            HighlightingColor entity = definition.FindColor("Entity");
            HighlightingColor brokenEntity = definition.FindColor("BrokenEntity");
            HighlightingColor simon = definition.FindColor("SiMon");

            // Returns without change when DetectTheme finds nothing or the detected theme has no
            // resources.
            var theme = themeManager.DetectTheme();
            if (theme?.Resources is not { } resources)
                return;

            Color accent = resources.GetColor(ColorResource.Accent);
            Color accent2 = resources.GetColor(ColorResource.Accent2);
            Color accent3 = resources.GetColor(ColorResource.Accent3);
            Color accent4 = resources.GetColor(ColorResource.Accent4);
            Color gray1 = resources.GetColor(ColorResource.Gray1);
            Color gray2 = resources.GetColor(ColorResource.Gray2);
            Color gray3 = resources.GetColor(ColorResource.Gray3);
            Color highlight = resources.GetColor(ColorResource.Highlight);
            Color idealForeground = resources.GetColor(ColorResource.IdealForeground);
            Color themeForeground = resources.GetColor(ColorResource.ThemeForeground);

            comment.SetForeground(gray1);
            cdata.SetForeground(idealForeground);
            doctype.SetForeground(gray2);
            xmldecl.SetForeground(gray3);
            tag.SetForeground(gray2);
            name.SetForeground(idealForeground);
            value.SetForeground(accent2);
            entity.SetForeground(accent);
            brokenEntity.SetForeground(accent);
            simon.SetForeground(accent);
        }

        /// <summary>
        /// Colors the JSON definition: keys and punctuation share Gray1, null gets Gray2, booleans
        /// Accent2, strings Accent3 and numbers the base accent.
        /// </summary>
        public static void UpdateJSONHighlight(IHighlightingDefinition definition, ResourceDictionary resources)
        {
            // Names such as "FieldName" and "Bool" belong to the JSON definition and must match
            // its named colors exactly, case included.
            HighlightingColor field = definition.FindColor("FieldName");
            HighlightingColor punctuation = definition.FindColor("Punctuation");
            HighlightingColor trueFalse = definition.FindColor("Bool");
            HighlightingColor nullColor = definition.FindColor("Null");
            HighlightingColor str = definition.FindColor("String");
            HighlightingColor number = definition.FindColor("Number");

            Color accent = resources.GetColor(ColorResource.Accent);
            Color accent2 = resources.GetColor(ColorResource.Accent2);
            Color accent3 = resources.GetColor(ColorResource.Accent3);
            Color accent4 = resources.GetColor(ColorResource.Accent4);
            Color gray1 = resources.GetColor(ColorResource.Gray1);
            Color gray2 = resources.GetColor(ColorResource.Gray2);
            Color gray3 = resources.GetColor(ColorResource.Gray3);
            Color highlight = resources.GetColor(ColorResource.Highlight);
            Color idealForeground = resources.GetColor(ColorResource.IdealForeground);
            Color themeForeground = resources.GetColor(ColorResource.ThemeForeground);

            // Because field names and punctuation share one color, in a JSON document only the
            // values stand out by color.
            field.SetForeground(gray1);
            punctuation.SetForeground(gray1);
            trueFalse.SetForeground(accent2);
            nullColor.SetForeground(gray2);
            str.SetForeground(accent3);
            number.SetForeground(accent);
        }

        /// <summary>
        /// Theme-detecting twin of the JSON overload, with the same early return when no theme
        /// resources are available.
        /// </summary>
        public static void UpdateJSONHighlight(IHighlightingDefinition definition, ThemeManager themeManager)
        {
            HighlightingColor field = definition.FindColor("FieldName");
            HighlightingColor punctuation = definition.FindColor("Punctuation");
            HighlightingColor trueFalse = definition.FindColor("Bool");
            HighlightingColor nullColor = definition.FindColor("Null");
            HighlightingColor str = definition.FindColor("String");
            HighlightingColor number = definition.FindColor("Number");

            var theme = themeManager.DetectTheme();
            if (theme?.Resources is not { } resources)
                return;

            Color accent = resources.GetColor(ColorResource.Accent);
            Color accent2 = resources.GetColor(ColorResource.Accent2);
            Color accent3 = resources.GetColor(ColorResource.Accent3);
            Color accent4 = resources.GetColor(ColorResource.Accent4);
            Color gray1 = resources.GetColor(ColorResource.Gray1);
            Color gray2 = resources.GetColor(ColorResource.Gray2);
            Color gray3 = resources.GetColor(ColorResource.Gray3);
            Color highlight = resources.GetColor(ColorResource.Highlight);
            Color idealForeground = resources.GetColor(ColorResource.IdealForeground);
            Color themeForeground = resources.GetColor(ColorResource.ThemeForeground);

            field.SetForeground(gray1);
            punctuation.SetForeground(gray1);
            trueFalse.SetForeground(accent2);
            nullColor.SetForeground(gray2);
            str.SetForeground(accent3);
            number.SetForeground(accent);
        }

        /// <summary>
        /// Extension helper that parses a color string with WPF's ColorConverter, which accepts
        /// forms such as "#RRGGBB", "#AARRGGBB" or a known color name; a string it cannot parse
        /// throws.
        /// </summary>
        private static Color FromHex(this string hex)
        {
            return (Color)ColorConverter.ConvertFromString(hex);
        }
    }
}
