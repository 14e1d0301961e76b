// Stand-in for the CS-Script library's evaluator: compiles C# code with Roslyn scripting and hands back an
// instance of the first class the code declares.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Collections.Immutable;
using System.Reflection;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.CSharp.Scripting;
using Microsoft.CodeAnalysis.CSharp.Syntax;
using Microsoft.CodeAnalysis.Scripting;

namespace CSScriptLibrary
{
    public static class CSScript
    {
        public static Evaluator Evaluator { get; } = new Evaluator();
    }

    public class Evaluator
    {
        private readonly List<MetadataReference> extra = new List<MetadataReference>();
        private readonly object gate = new object();

        /// <summary>Adds an assembly (a file path, or the name of a loaded or loadable assembly) for later code to use.</summary>
        public Evaluator ReferenceAssembly(string assembly)
        {
            string path = File.Exists(assembly) ? Path.GetFullPath(assembly) : Assembly.Load(assembly).Location;
            lock (gate) extra.Add(MetadataReference.CreateFromFile(path));
            return this;
        }

        /// <summary>
        /// Compiles the code (using lines, then class declarations) against the assemblies loaded in this process and
        /// those added with ReferenceAssembly, and returns a new instance of its first class. Compile errors throw.
        /// </summary>
        public object LoadCode(string code)
        {
            var parse = new CSharpParseOptions(kind: SourceCodeKind.Script);
            var first = CSharpSyntaxTree.ParseText(code, parse).GetRoot().DescendantNodes()
                .OfType<ClassDeclarationSyntax>().FirstOrDefault()
                ?? throw new CompilationErrorException("The code declares no class.", ImmutableArray<Diagnostic>.Empty);

            List<MetadataReference> refs;
            lock (gate)
            {
                refs = AppDomain.CurrentDomain.GetAssemblies()
                    .Where(a => !a.IsDynamic && !string.IsNullOrEmpty(a.Location))
                    .GroupBy(a => a.GetName().Name).Select(g => g.First())
                    .Select(a => (MetadataReference)MetadataReference.CreateFromFile(a.Location))
                    .Concat(extra).ToList();
            }
            var options = ScriptOptions.Default.WithReferences(refs);
            var script = CSharpScript.Create(code + "\nreturn new " + first.Identifier.Text + "();", options);
            var errors = script.Compile().Where(d => d.Severity == DiagnosticSeverity.Error).ToList();
            if (errors.Count > 0)
                throw new CompilationErrorException(string.Join(Environment.NewLine, errors.Select(e => e.ToString())), errors.ToImmutableArray());
            return script.RunAsync().GetAwaiter().GetResult().ReturnValue;
        }
    }
}
