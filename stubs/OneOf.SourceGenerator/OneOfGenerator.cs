// Stand-in for the OneOf.SourceGenerator package, which no registry here serves.
// For each partial class marked [GenerateOneOf] that derives from OneOfBase<T0, ..., Tn> it writes what that
// class's callers use: a constructor taking OneOf<T0, ..., Tn> and an implicit conversion from each Ti.
// It also declares the GenerateOneOfAttribute itself (internal), as SiMon_Classes.CSharp's OneOf.Generator.cs does for its own part.
using System.Linq;
using System.Text;
using Microsoft.CodeAnalysis;

namespace OneOf.SourceGenerator
{
    [Generator]
    public sealed class OneOfGenerator : IIncrementalGenerator
    {
        private const string AttributeName = "OneOf.GenerateOneOfAttribute";

        private const string AttributeSource = @"namespace OneOf
{
    [System.AttributeUsage(System.AttributeTargets.Class, Inherited = false, AllowMultiple = false)]
    internal sealed class GenerateOneOfAttribute : System.Attribute
    {
    }
}
";

        public void Initialize(IncrementalGeneratorInitializationContext context)
        {
            context.RegisterPostInitializationOutput(x => x.AddSource("GenerateOneOfAttribute.g.cs", AttributeSource));

            var classes = context.SyntaxProvider.ForAttributeWithMetadataName(AttributeName,
                (node, _) => node is Microsoft.CodeAnalysis.CSharp.Syntax.ClassDeclarationSyntax,
                (ctx, _) => CreateSource((INamedTypeSymbol)ctx.TargetSymbol));

            context.RegisterSourceOutput(classes, (spc, item) =>
            {
                if (item.Source != null)
                    spc.AddSource(item.HintName, item.Source);
            });
        }

        private static (string HintName, string? Source) CreateSource(INamedTypeSymbol type)
        {
            var baseType = type.BaseType;
            if (baseType is null || baseType.Name != "OneOfBase" || baseType.ContainingNamespace?.ToDisplayString() != "OneOf")
                return (type.Name, null);

            var format = SymbolDisplayFormat.FullyQualifiedFormat;
            var arguments = baseType.TypeArguments;
            var oneOfType = "global::OneOf.OneOf<" + string.Join(", ", arguments.Select(x => x.ToDisplayString(format))) + ">";
            var name = type.Name;

            var source = new StringBuilder();
            source.AppendLine("#nullable disable");
            var hasNamespace = !type.ContainingNamespace.IsGlobalNamespace;
            if (hasNamespace)
                source.Append("namespace ").Append(type.ContainingNamespace.ToDisplayString()).AppendLine(" {");

            source.Append("partial class ").Append(name).AppendLine(" {");
            source.Append("    public ").Append(name).Append('(').Append(oneOfType).AppendLine(" value) : base(value) { }");
            foreach (var argument in arguments)
            {
                // C# allows no user-defined conversion from an interface or from object.
                if (argument.TypeKind == TypeKind.Interface || argument.SpecialType == SpecialType.System_Object)
                    continue;
                source.Append("    public static implicit operator ").Append(name).Append('(')
                      .Append(argument.ToDisplayString(format)).Append(" value) => new ").Append(name).AppendLine("(value);");
            }
            source.AppendLine("}");

            if (hasNamespace)
                source.AppendLine("}");

            var hintName = type.ToDisplayString().Replace('<', '_').Replace('>', '_') + ".g.cs";
            return (hintName, source.ToString());
        }
    }
}
