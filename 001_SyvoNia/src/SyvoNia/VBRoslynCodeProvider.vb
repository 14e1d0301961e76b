' The VB code provider for scripts, compiling with the Roslyn VB compiler in process (Mono's provider needs vbnc, which the machine lacks).
Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Reflection
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic

Namespace SyvoNia
    Class VBRoslynCodeProvider
        Inherits Microsoft.VisualBasic.VBCodeProvider

        ''' <summary>
        ''' Compiles the sources into an assembly loaded in memory. A reference not found at its path
        ''' is taken from the framework folder, else from the loaded assembly of that name.
        ''' </summary>
        Public Overrides Function CompileAssemblyFromSource(options As CompilerParameters, ParamArray sources() As String) As CompilerResults
            Dim res As New CompilerResults(options.TempFiles)
            Dim fwDir As String = Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory()
            Dim refs As New List(Of MetadataReference) From {MetadataReference.CreateFromFile(GetType(Object).Assembly.Location)}
            Dim names As New List(Of String)(options.ReferencedAssemblies.Cast(Of String))
            If File.Exists(Path.Combine(fwDir, "Facades/netstandard.dll")) Then names.Add(Path.Combine(fwDir, "Facades/netstandard.dll"))
            For Each sRef As String In names
                Dim sPath As String = sRef
                If Not File.Exists(sPath) Then sPath = Path.Combine(fwDir, Path.GetFileName(sRef))
                If Not File.Exists(sPath) Then
                    Dim a As Assembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(x) Not x.IsDynamic AndAlso x.GetName.Name.ToLower = Path.GetFileNameWithoutExtension(sRef).ToLower)
                    sPath = If(a Is Nothing, "", a.Location)
                End If
                If File.Exists(sPath) Then refs.Add(MetadataReference.CreateFromFile(sPath))
            Next
            Dim comp As VisualBasicCompilation = VisualBasicCompilation.Create("vbscript" & Guid.NewGuid.ToString("N"), sources.Select(Function(s) VisualBasicSyntaxTree.ParseText(s)), refs,
                New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, optionStrict:=OptionStrict.Off, optionInfer:=True))
            Using ms As New MemoryStream
                Dim er As Emit.EmitResult = comp.Emit(ms)
                For Each d As Diagnostic In er.Diagnostics.Where(Function(x) x.Severity = DiagnosticSeverity.Error)
                    Dim ln As FileLinePositionSpan = d.Location.GetLineSpan
                    res.Errors.Add(New CompilerError("", ln.StartLinePosition.Line + 1, ln.StartLinePosition.Character + 1, d.Id, d.GetMessage))
                Next
                If er.Success Then res.CompiledAssembly = Assembly.Load(ms.ToArray)
            End Using
            Return res
        End Function
    End Class
End Namespace
