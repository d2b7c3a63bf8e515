' Stand-in of the host: compiling the functions that the code adds at run time, through the
' Roslyn Visual Basic compiler. Each function is the body of Function A<NAME>(Args() As Object),
' in a module that imports what the parts' code imports.
Imports System.IO
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic

Namespace Foxtable

    Public Class ScriptCompiler
        Public Shared Function Compile(ByVal functions As Dictionary(Of String, String)) As Dictionary(Of String, System.Reflection.MethodInfo)
            Dim src As New System.Text.StringBuilder()
            src.AppendLine("Option Strict Off").AppendLine("Option Compare Text")
            For Each ns In {"System", "System.Collections.Generic", "System.Linq", "System.Windows.Forms", "System.Drawing", "Microsoft.VisualBasic", "Foxtable"}
                src.AppendLine("Imports " & ns)
            Next
            src.AppendLine("Public Module UserFunctions")
            For Each kv In functions
                src.AppendLine("Public Function A" & kv.Key.ToUpperInvariant() & "(ByVal ParamArray Args() As Object) As Object")
                src.AppendLine(kv.Value)
                src.AppendLine("Return Nothing").AppendLine("End Function")
            Next
            src.AppendLine("End Module")
            Dim refs = {GetType(Object), GetType(Uri), GetType(Enumerable), GetType(System.Windows.Forms.Form), GetType(System.Drawing.Color),
                        GetType(Microsoft.VisualBasic.Constants), GetType(System.Data.DataTable), GetType(ScriptCompiler), GetType(System.ComponentModel.Component)}
            Dim comp = VisualBasicCompilation.Create("UserFunctions" & Guid.NewGuid().ToString("N"),
                {VisualBasicSyntaxTree.ParseText(src.ToString())},
                refs.Select(Function(t) t.Assembly.Location).Distinct().Select(Function(l) CType(MetadataReference.CreateFromFile(l), MetadataReference)),
                New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, optionStrict:=OptionStrict.Off))
            Using ms As New MemoryStream()
                Dim result = comp.Emit(ms)
                If Not result.Success Then
                    Throw New InvalidOperationException("函数编译错误: " & String.Join(vbCrLf, result.Diagnostics.Where(Function(d) d.Severity = DiagnosticSeverity.Error)))
                End If
                Dim t As Type = System.Reflection.Assembly.Load(ms.ToArray()).GetType("UserFunctions")
                Return functions.Keys.ToDictionary(Function(k) k, Function(k) t.GetMethod("A" & k.ToUpperInvariant()), StringComparer.OrdinalIgnoreCase)
            End Using
        End Function
    End Class

End Namespace
