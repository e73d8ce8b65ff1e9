// Stand-in for the WinUI 3 XAML compiler (Windows-only), used only off Windows: a Roslyn source
// generator that reads each .xaml (passed as AdditionalFiles by build/WinUI.props) and gives its
// x:Class what the XAML compiler gives the code-behind: the partial class with the root tag's base
// type, a field for each x:Name, InitializeComponent() loading the page from its ms-appx URI, and
// Connect(int, object) that assigns the fields and wires each event to its handler (so a missing or
// mistyped handler fails the build at its .xaml line); for App.xaml the generated Main (behind
// DISABLE_XAML_GENERATED_MAIN) and the metadata provider, and for the project its
// <RootNamespace>.<Assembly>_XamlTypeInfo.XamlMetaDataProvider.
// Tags and attributes that name no type or member are errors at their .xaml line.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.Text;

namespace XamlCompilerStandIn
{
    [Generator(LanguageNames.CSharp)]
    public sealed class XamlGenerator : IIncrementalGenerator
    {
        const string PresentationNs = "http://schemas.microsoft.com/winfx/2006/xaml/presentation";
        const string XamlNs = "http://schemas.microsoft.com/winfx/2006/xaml";
        const string CompatNs = "http://schemas.openxmlformats.org/markup-compatibility/2006";
        const string Ui = "global::Microsoft.UI.Xaml.";

        static readonly string[] DefaultNamespaces =
        {
            "Microsoft.UI.Xaml.Controls", "Microsoft.UI.Xaml", "Microsoft.UI.Xaml.Shapes", "Microsoft.UI.Xaml.Media",
            "Microsoft.UI.Xaml.Media.Animation", "Microsoft.UI.Xaml.Documents", "Microsoft.UI.Xaml.Controls.Primitives",
            "Microsoft.UI.Xaml.Media.Imaging", "Microsoft.UI.Xaml.Input", "Microsoft.UI.Xaml.Navigation",
            "Microsoft.UI.Xaml.Data", "Microsoft.UI.Xaml.Automation", "Microsoft.UI.Xaml.Media.Media3D",
            "Microsoft.UI.Xaml.Controls.AnimatedVisuals",
        };

        static readonly Dictionary<string, string> XamlIntrinsics = new Dictionary<string, string>
        {
            ["String"] = "System.String", ["Boolean"] = "System.Boolean", ["Double"] = "System.Double",
            ["Int32"] = "System.Int32", ["Int64"] = "System.Int64", ["Single"] = "System.Single",
            ["Object"] = "System.Object", ["Char"] = "System.Char", ["TimeSpan"] = "System.TimeSpan",
            ["Uri"] = "System.Uri",
        };

        static readonly HashSet<string> XamlDirectives = new HashSet<string>
        {
            "Class", "Key", "Name", "Uid", "FieldModifier", "Load", "DeferLoadStrategy", "Phase", "DataType", "DefaultBindMode",
        };

        static readonly DiagnosticDescriptor UnknownType = new DiagnosticDescriptor("WMC0001",
            "Unknown type", "Unknown type '{0}' in XML namespace '{1}'", "XAML", DiagnosticSeverity.Error, true);
        static readonly DiagnosticDescriptor UnknownMember = new DiagnosticDescriptor("WMC0011",
            "Unknown member", "Unknown member '{0}' on element '{1}'", "XAML", DiagnosticSeverity.Error, true);
        static readonly DiagnosticDescriptor BadXaml = new DiagnosticDescriptor("WMC0035",
            "Invalid XAML", "{0}", "XAML", DiagnosticSeverity.Error, true);
        static readonly DiagnosticDescriptor BadBindingPath = new DiagnosticDescriptor("WMC1110",
            "Invalid binding path", "Invalid binding path '{0}' : Property '{1}' can't be found on type '{2}'", "XAML", DiagnosticSeverity.Error, true);

        public void Initialize(IncrementalGeneratorInitializationContext context)
        {
            var xamlFiles = context.AdditionalTextsProvider
                .Where(f => f.Path.EndsWith(".xaml", StringComparison.OrdinalIgnoreCase)).Collect();
            var input = xamlFiles.Combine(context.AnalyzerConfigOptionsProvider).Combine(context.CompilationProvider);
            context.RegisterSourceOutput(input, (spc, all) =>
            {
                var options = all.Left.Right.GlobalOptions;
                string Prop(string name) => options.TryGetValue("build_property." + name, out var v) ? v ?? "" : "";
                var project = new ProjectInfo
                {
                    RootNamespace = Prop("RootNamespace"),
                    AssemblyName = Prop("AssemblyName"),
                    ProjectDir = Prop("ProjectDir"),
                    IsLibrary = string.Equals(Prop("OutputType"), "Library", StringComparison.OrdinalIgnoreCase),
                };
                bool anyClass = false;
                foreach (var file in all.Left.Left.OrderBy(f => f.Path, StringComparer.Ordinal))
                {
                    spc.CancellationToken.ThrowIfCancellationRequested();
                    anyClass |= new XamlFile(file, all.Right, project, spc).Run();
                }
                if (anyClass) EmitProvider(spc, project);
            });
        }

        sealed class ProjectInfo
        {
            public string RootNamespace, AssemblyName, ProjectDir;
            public bool IsLibrary;
            public string ProviderNamespace => (RootNamespace.Length > 0 ? RootNamespace + "." : "") + AssemblyName.Replace('.', '_') + "_XamlTypeInfo";
        }

        // <RootNamespace>.<Assembly>_XamlTypeInfo.XamlMetaDataProvider: the stand-in has no type info, so it finds no type.
        static void EmitProvider(SourceProductionContext spc, ProjectInfo project)
        {
            spc.AddSource("XamlMetaDataProvider.g.cs", $@"// <auto-generated/> by the XAML compiler stand-in
namespace {project.ProviderNamespace}
{{
    public sealed partial class XamlMetaDataProvider : {Ui}Markup.IXamlMetadataProvider
    {{
        public {Ui}Markup.IXamlType GetXamlType(global::System.Type type) => null;
        public {Ui}Markup.IXamlType GetXamlType(string fullName) => null;
        public {Ui}Markup.XmlnsDefinition[] GetXmlnsDefinitions() => new {Ui}Markup.XmlnsDefinition[0];
    }}
}}
");
        }

        sealed class Element
        {
            public XElement Node;
            public INamedTypeSymbol Type;
            public int ConnectionId;
            public string FieldName, FieldModifier = "private";
            public List<(string Event, string Handler, XAttribute At)> Events = new List<(string, string, XAttribute)>();
        }

        sealed class XamlFile
        {
            readonly AdditionalText file;
            readonly Compilation compilation;
            readonly ProjectInfo project;
            readonly SourceProductionContext spc;
            SourceText text;
            INamedTypeSymbol classSymbol;
            readonly HashSet<string> ignorable = new HashSet<string>();
            readonly List<Element> connected = new List<Element>();
            readonly List<(XAttribute Attr, string Path, INamedTypeSymbol Scope)> binds = new List<(XAttribute, string, INamedTypeSymbol)>();

            public XamlFile(AdditionalText file, Compilation compilation, ProjectInfo project, SourceProductionContext spc)
            {
                this.file = file; this.compilation = compilation; this.project = project; this.spc = spc;
            }

            public bool Run()
            {
                text = file.GetText(spc.CancellationToken);
                if (text == null) return false;
                XDocument doc;
                try { doc = XDocument.Parse(text.ToString(), LoadOptions.SetLineInfo); }
                catch (XmlException e) { Report(BadXaml, e.LineNumber, e.LinePosition, 1, e.Message); return false; }
                var root = doc.Root;
                foreach (var prefix in ((string)root.Attribute(XName.Get("Ignorable", CompatNs)) ?? "").Split((char[])null, StringSplitOptions.RemoveEmptyEntries))
                    ignorable.Add(root.GetNamespaceOfPrefix(prefix)?.NamespaceName ?? "");
                var className = (string)root.Attribute(XName.Get("Class", XamlNs));
                if (className != null) classSymbol = compilation.GetTypeByMetadataName(className);
                var rootElement = Visit(root, false, null);
                foreach (var b in binds) CheckBind(b.Attr, b.Path, b.Scope);
                if (className == null || rootElement?.Type == null) return false;
                Emit(className, rootElement);
                return true;
            }

            Element Visit(XElement node, bool inTemplate, INamedTypeSymbol dataType)
            {
                var ns = node.Name.NamespaceName;
                if (ignorable.Contains(ns) || ns == CompatNs) return null;
                var local = node.Name.LocalName;
                int dot = local.IndexOf('.');
                if (dot > 0)
                {   // property element Owner.Prop: its children are the value
                    var owner = ResolveType(ns, local.Substring(0, dot), node);
                    if (owner != null && !IsPropertyOf(owner, local.Substring(dot + 1), true))
                        Report(UnknownMember, node, local.Length, local.Substring(dot + 1), local.Substring(0, dot));
                    foreach (var child in node.Elements()) Visit(child, inTemplate, dataType);
                    return null;
                }
                var element = new Element { Node = node, Type = ResolveType(ns, local, node) };
                var type = element.Type;
                bool isTemplate = type != null && DerivesFrom(type, "Microsoft.UI.Xaml.FrameworkTemplate");
                foreach (var attr in node.Attributes())
                {
                    if (attr.IsNamespaceDeclaration) continue;
                    var ans = attr.Name.NamespaceName;
                    var name = attr.Name.LocalName;
                    if (ans == XamlNs)
                    {
                        if (!XamlDirectives.Contains(name) || (name == "Class" && node.Parent != null))
                            Report(UnknownMember, attr, ("x:" + name).Length, "x:" + name, local);
                        else if (name == "Name" && !inTemplate) element.FieldName = attr.Value;
                        else if (name == "FieldModifier") element.FieldModifier = attr.Value.ToLowerInvariant() == "notpublic" ? "internal" : attr.Value.ToLowerInvariant();
                        else if (name == "DataType" && isTemplate) dataType = ResolveTypeName(attr.Value, node, attr);
                        continue;
                    }
                    if (ans == CompatNs || ignorable.Contains(ans) || ans == XNamespace.Xml.NamespaceName) continue;
                    if (attr.Value.StartsWith("{x:Bind", StringComparison.Ordinal) && (!inTemplate || dataType != null)) binds.Add((attr, attr.Value, dataType));
                    if (type == null) continue;
                    int adot = name.IndexOf('.');
                    if (adot > 0 || ans.Length > 0)
                    {   // attached property Owner.Prop
                        var owner = adot > 0 ? ResolveType(ans.Length > 0 ? ans : PresentationNs, name.Substring(0, adot), attr) : null;
                        if (owner != null && !IsPropertyOf(owner, name.Substring(adot + 1), true) && FindMember<IEventSymbol>(owner, name.Substring(adot + 1)) == null)
                            Report(UnknownMember, attr, name.Length, name.Substring(adot + 1), name.Substring(0, adot));
                        else if (owner == null && adot <= 0)
                            Report(UnknownMember, attr, name.Length, name, local);
                        continue;
                    }
                    if (name == "Name" && ns == PresentationNs && !inTemplate) element.FieldName = attr.Value;
                    if (FindMember<IEventSymbol>(type, name) != null)
                    {
                        var handler = attr.Value.Trim();
                        if (handler.StartsWith("{", StringComparison.Ordinal)) continue;
                        if (!SyntaxFacts.IsValidIdentifier(handler))
                            Report(BadXaml, attr, name.Length, $"'{handler}' is not a valid event handler name for '{name}'");
                        else element.Events.Add((name, handler, attr));
                    }
                    else if (!IsPropertyOf(type, name, false))
                        Report(UnknownMember, attr, name.Length, name, local);
                }
                if (type != null && (element.FieldName != null || element.Events.Count > 0))
                {
                    element.ConnectionId = connected.Count + 1;
                    connected.Add(element);
                }
                foreach (var child in node.Elements()) Visit(child, inTemplate || isTemplate, dataType);
                return element;
            }

            INamedTypeSymbol ResolveType(string ns, string name, XObject at)
            {
                INamedTypeSymbol found = null;
                ns = ns.Split('?')[0]; // conditional XAML: ns?IsApiContractPresent(...)
                if (ns == PresentationNs)
                    found = DefaultNamespaces.Select(n => compilation.GetTypeByMetadataName(n + "." + name)).FirstOrDefault(t => t != null);
                else if (ns == XamlNs)
                    found = XamlIntrinsics.TryGetValue(name, out var full) ? compilation.GetTypeByMetadataName(full) : null;
                else
                {
                    var clr = ns.StartsWith("using:", StringComparison.Ordinal) ? ns.Substring(6)
                        : ns.StartsWith("clr-namespace:", StringComparison.Ordinal) ? ns.Substring(14).Split(';')[0] : null;
                    if (clr != null) found = compilation.GetTypeByMetadataName(clr + "." + name);
                }
                if (found == null) Report(UnknownType, at, name.Length, name, ns);
                return found;
            }

            // A type named in an attribute value as prefix:Name (or Name in the default xmlns).
            INamedTypeSymbol ResolveTypeName(string value, XElement scope, XAttribute at)
            {
                int colon = value.IndexOf(':');
                var ns = colon > 0 ? scope.GetNamespaceOfPrefix(value.Substring(0, colon))?.NamespaceName : PresentationNs;
                return ns == null ? null : ResolveType(ns, value.Substring(colon + 1), at);
            }

            static bool DerivesFrom(ITypeSymbol type, string fullName)
            {
                for (var t = type; t != null; t = t.BaseType)
                    if (t.ToDisplayString() == fullName) return true;
                return false;
            }

            static T FindMember<T>(ITypeSymbol type, string name) where T : class, ISymbol
            {
                for (var t = type; t != null; t = t.BaseType)
                {
                    var m = t.GetMembers(name).OfType<T>().FirstOrDefault();
                    if (m != null) return m;
                }
                return null;
            }

            // A settable member: an instance property, or (attached) a static Get/Set pair or its XxxProperty field.
            static bool IsPropertyOf(ITypeSymbol type, string name, bool attached)
            {
                if (FindMember<IPropertySymbol>(type, name) is IPropertySymbol p && !p.IsStatic) return true;
                return attached && (FindMember<IMethodSymbol>(type, "Set" + name) is IMethodSymbol s && s.IsStatic
                    || FindMember<IMethodSymbol>(type, "Get" + name) is IMethodSymbol g && g.IsStatic
                    || FindMember<ISymbol>(type, name + "Property") is ISymbol dp && dp.IsStatic);
            }

            // {x:Bind Path...}: the path's first step must be a member of the page (or of the template's x:DataType).
            void CheckBind(XAttribute attr, string value, INamedTypeSymbol scope)
            {
                var body = value.Substring("{x:Bind".Length).TrimEnd().TrimEnd('}');
                var parts = body.Split(',').Select(p => p.Trim()).ToList();
                var path = parts.FirstOrDefault(p => p.StartsWith("Path=", StringComparison.Ordinal))?.Substring(5).Trim()
                    ?? (parts.Count > 0 && !parts[0].Contains("=") ? parts[0] : "");
                if (path.Length == 0 || path.StartsWith("(", StringComparison.Ordinal) || path.Contains(":")) return;
                var first = new string(path.TakeWhile(c => char.IsLetterOrDigit(c) || c == '_').ToArray());
                var target = scope ?? classSymbol;
                if (target == null || first.Length == 0) return;
                bool found = FindMember<ISymbol>(target, first) != null
                    || (scope == null && connected.Any(e => e.FieldName == first));
                if (!found) Report(BadBindingPath, attr, attr.Name.LocalName.Length, path, first, target.ToDisplayString());
            }

            void Report(DiagnosticDescriptor d, XObject at, int length, params object[] args)
            {
                var li = (IXmlLineInfo)at;
                Report(d, li.LineNumber, li.LinePosition, length, args);
            }

            void Report(DiagnosticDescriptor d, int line, int column, int length, params object[] args)
            {
                var start = new LinePosition(Math.Max(0, line - 1), Math.Max(0, column - 1));
                var end = new LinePosition(start.Line, start.Character + length);
                int offset = start.Line < text.Lines.Count ? Math.Min(text.Lines[start.Line].Start + start.Character, text.Length) : text.Length;
                var span = new TextSpan(offset, Math.Min(length, text.Length - offset));
                spc.ReportDiagnostic(Diagnostic.Create(d, Location.Create(file.Path, span, new LinePositionSpan(start, end)), args));
            }

            void Emit(string className, Element root)
            {
                int lastDot = className.LastIndexOf('.');
                string ns = lastDot > 0 ? className.Substring(0, lastDot) : null, name = className.Substring(lastDot + 1);
                string relative = file.Path;
                if (project.ProjectDir.Length > 0 && relative.StartsWith(project.ProjectDir, StringComparison.Ordinal))
                    relative = relative.Substring(project.ProjectDir.Length);
                relative = relative.Replace('\\', '/').TrimStart('/');
                var uri = "ms-appx:///" + (project.IsLibrary ? project.AssemblyName + "/" : "") + relative;
                bool isApp = DerivesFrom(root.Type, "Microsoft.UI.Xaml.Application");
                string T(ITypeSymbol t) => t.ToDisplayString(SymbolDisplayFormat.FullyQualifiedFormat);

                var sb = new StringBuilder();
                sb.AppendLine("// <auto-generated/> by the XAML compiler stand-in from " + relative);
                sb.AppendLine("#pragma warning disable 169, 414, 649");
                if (ns != null) sb.AppendLine($"namespace {ns}\n{{");
                sb.Append($"    partial class {name} : {T(root.Type)}, {Ui}Markup.IComponentConnector");
                if (isApp) sb.Append($", {Ui}Markup.IXamlMetadataProvider");
                sb.AppendLine("\n    {");
                foreach (var e in connected.Where(e => e.FieldName != null))
                    sb.AppendLine($"        {e.FieldModifier} {T(e.Type)} {e.FieldName};");
                sb.AppendLine("        private bool _contentLoaded;");
                sb.AppendLine($@"
        public void InitializeComponent()
        {{
            if (_contentLoaded) return;
            _contentLoaded = true;
            global::System.Uri resourceLocator = new global::System.Uri(""{uri}"");
            {Ui}Application.LoadComponent(this, resourceLocator, {Ui}Controls.Primitives.ComponentResourceLocation.Application);
        }}");
                {
                    sb.AppendLine("\n        public void Connect(int connectionId, object target)\n        {\n            switch (connectionId)\n            {");
                    foreach (var e in connected)
                    {
                        sb.AppendLine($"            case {e.ConnectionId}: // {relative} line {((IXmlLineInfo)e.Node).LineNumber}");
                        if (e.FieldName != null) sb.AppendLine($"                this.{e.FieldName} = ({T(e.Type)})target;");
                        foreach (var ev in e.Events)
                        {   // errors in the handler are reported at its .xaml attribute, as the XAML compiler's #line pragmas do
                            var at = (IXmlLineInfo)ev.At;
                            int column = at.LinePosition + ev.Event.Length + 2, offset = 37 + T(e.Type).Length + ev.Event.Length;
                            sb.AppendLine($"#line ({at.LineNumber}, {column}) - ({at.LineNumber}, {column + ev.Handler.Length}) {offset} \"{file.Path.Replace("\\", "\\\\")}\"");
                            sb.AppendLine($"                (({T(e.Type)})target).{ev.Event} += this.{ev.Handler};");
                            sb.AppendLine("#line default");
                        }
                        sb.AppendLine("                break;");
                    }
                    sb.AppendLine("            default:\n                break;\n            }");
                    sb.AppendLine("            this._contentLoaded = true;");
                    sb.AppendLine($"        }}\n\n        public {Ui}Markup.IComponentConnector GetBindingConnector(int connectionId, object target) => null;");
                }
                if (isApp)
                {
                    var provider = "global::" + project.ProviderNamespace + ".XamlMetaDataProvider";
                    sb.AppendLine($@"
        private {provider} __appProvider;
        private {provider} _AppProvider => __appProvider ?? (__appProvider = new {provider}());
        public {Ui}Markup.IXamlType GetXamlType(global::System.Type type) => _AppProvider.GetXamlType(type);
        public {Ui}Markup.IXamlType GetXamlType(string fullName) => _AppProvider.GetXamlType(fullName);
        public {Ui}Markup.XmlnsDefinition[] GetXmlnsDefinitions() => _AppProvider.GetXmlnsDefinitions();");
                }
                sb.AppendLine("    }");
                if (isApp && !project.IsLibrary)
                {   // as the XAML compiler's, left out where the project defines DISABLE_XAML_GENERATED_MAIN
                    sb.AppendLine("#if !DISABLE_XAML_GENERATED_MAIN");
                    sb.AppendLine($@"    public static class Program
    {{
        [global::System.STAThreadAttribute]
        static void Main(string[] args)
        {{
            global::WinRT.ComWrappersSupport.InitializeComWrappers();
            {Ui}Application.Start((p) => {{
                var context = new global::Microsoft.UI.Dispatching.DispatcherQueueSynchronizationContext(global::Microsoft.UI.Dispatching.DispatcherQueue.GetForCurrentThread());
                global::System.Threading.SynchronizationContext.SetSynchronizationContext(context);
                new {name}();
            }});
        }}
    }}");
                    sb.AppendLine("#endif");
                }
                if (ns != null) sb.AppendLine("}");
                spc.AddSource(relative.Replace('/', '_') + ".g.cs", sb.ToString());
            }
        }
    }
}
