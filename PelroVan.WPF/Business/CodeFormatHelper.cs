/*
 * Reformats source text for display without ever throwing to the caller. C# and VB.NET text is
 * parsed with Roslyn and re-emitted through NormalizeWhitespace, in sync and async variants that
 * share the private FormatSyntaxTree and NormaliseWhitespace helpers. XML is re-read through an
 * XmlReader into an XDocument and printed indented. Every public method returns the input
 * unchanged when it is null or blank, and also when parsing or formatting throws.
 */
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.Text;
using Microsoft.CodeAnalysis.VisualBasic;
using System.Collections.Immutable;
using System.Threading.Tasks;
using System.Xml;

namespace PelroVan.WPF.Business
{
    public static class CodeFormatHelper
    {
        public static async Task<string> FormatVBNetAsync(string code)
        {
            if (string.IsNullOrWhiteSpace(code))
                return code;

            // Starting from the input means any exception in the try block falls through to
            // returning the original text.
            string formattedCode = code;

            try
            {
                // Roslyn parsing is error-tolerant, so code with syntax errors still yields a tree
                // and is reformatted rather than falling back to the input.
                SyntaxTree syntaxTree = VisualBasicSyntaxTree.ParseText(code);
                formattedCode = await FormatSyntaxTreeAsync(syntaxTree);
            }
            catch (System.Exception) { }

            return formattedCode;
        }

        public static string FormatVBNet(string code)
        {
            if(string.IsNullOrWhiteSpace(code))
                return code;

            string formattedCode = code;

            try
            {
                SyntaxTree syntaxTree = VisualBasicSyntaxTree.ParseText(code);
                formattedCode = FormatSyntaxTree(syntaxTree);
            }
            catch (System.Exception) { }

            return formattedCode;
        }

        public static async Task<string> FormatCSharpAsync(string code)
        {
            if (string.IsNullOrWhiteSpace(code))
                return code;

            string formattedCode = code;

            try
            {
                SyntaxTree syntaxTree = CSharpSyntaxTree.ParseText(code);
                formattedCode = await FormatSyntaxTreeAsync(syntaxTree);
            }
            catch (System.Exception) { }

            return formattedCode;
        }

        public static string FormatCSharp(string code)
        {
            if (string.IsNullOrWhiteSpace(code))
                return code;

            string formattedCode = code;

            try
            {
                SyntaxTree syntaxTree = CSharpSyntaxTree.ParseText(code);
                formattedCode = FormatSyntaxTree(syntaxTree);
            }
            catch (System.Exception) { }

            return formattedCode;
        }

        public static string FormatXML(string code)
        {
            if (string.IsNullOrWhiteSpace(code))
                return code;

            // TryFormatXML already hands back the input on failure, so both branches return usable
            // text.
            if (TryFormatXML(code, out string formattedCode))
                return formattedCode;

            return code;
        }

        public static bool TryFormatXML(string code, out string formattedCode)
        {
            // Blank input counts as a failure, but formattedCode still receives the input so
            // callers can use it either way.
            if (string.IsNullOrWhiteSpace(code))
            {
                formattedCode = code;
                return false;
            }

            try
            {
                // IgnoreWhitespace drops the existing whitespace nodes so the output is
                // re-indented from scratch; CheckCharacters false lets characters outside XML's
                // allowed ranges through instead of throwing.
                XmlReaderSettings settings = new XmlReaderSettings
                {
                    IgnoreWhitespace = true,
                    CheckCharacters = false
                };

                NameTable nameTable = new NameTable();

                // Pre-declaring the default XAML namespace and the x and SimonVis prefixes in the
                // parser context lets fragments that use these prefixes without declaring them
                // still parse, e.g. a bare <Grid x:Name="a"/>.
                XmlNamespaceManager namespaceManager = new XmlNamespaceManager(nameTable);
                namespaceManager.AddNamespace("", "http://schemas.microsoft.com/winfx/2006/xaml/presentation");
                namespaceManager.AddNamespace("x", "http://schemas.microsoft.com/winfx/2006/xaml");
                namespaceManager.AddNamespace("SimonVis", "SimonVis");

                XmlParserContext context = new XmlParserContext(nameTable, namespaceManager, null, XmlSpace.Default);

                using (var textReader = new System.IO.StringReader(code))
                using (var xmlReader = XmlReader.Create(textReader, settings, context))
                {
                    var xDocument = System.Xml.Linq.XDocument.Load(xmlReader);
                    // XDocument.ToString writes indented markup and leaves out any XML
                    // declaration.
                    formattedCode = xDocument.ToString();
                    return true;
                }
            }
            catch (System.Exception)
            { }

            formattedCode = code;
            return false;
        }

        #region Helper

        /// <summary>
        /// Returns null only for a null tree; the public callers always pass a freshly parsed tree.
        /// </summary>
        private static async Task<string> FormatSyntaxTreeAsync(SyntaxTree syntaxTree)
        {
            if (syntaxTree is null)
                return null;

            var resultingTree = await NormaliseWhitespaceAsync(syntaxTree);
            if (resultingTree is null)
                return null;

            SourceText resultingText = await resultingTree.GetTextAsync();
            return resultingText.ToString();
        }

        private static string FormatSyntaxTree(SyntaxTree syntaxTree)
        {
            if (syntaxTree is null)
                return null;

            var resultingTree = NormaliseWhitespace(syntaxTree);
            if (resultingTree is null)
                return null;

            SourceText resultingText = resultingTree.GetText();
            return resultingText.ToString();
        }


        /// <summary>
        /// NormalizeWhitespace replaces all whitespace trivia with Roslyn's default indentation and
        /// line endings; the original tree is immutable, so a new tree is taken from the rewritten
        /// root.
        /// </summary>
        private static async Task<SyntaxTree> NormaliseWhitespaceAsync(SyntaxTree syntaxTree)
        {
            var root = await syntaxTree.GetRootAsync();
            var normalisedWhitespace = root.NormalizeWhitespace();
            return normalisedWhitespace.SyntaxTree;
        }

        private static SyntaxTree NormaliseWhitespace(SyntaxTree syntaxTree)
        {
            var root = syntaxTree.GetRoot();
            var normalisedWhitespace = root.NormalizeWhitespace();
            return normalisedWhitespace.SyntaxTree;
        }

        #endregion Helper
    }
}
