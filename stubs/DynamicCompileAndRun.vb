' Stand-in for the maker's assembly TORTERIO.DynamicCompileAndRun: compiles a theme's user-defined
' functions (Visual Basic source) in memory with the Roslyn Visual Basic compiler and runs them.
Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic

Namespace TORTERIO.DynamicCompileAndRun

    Public Enum LanguageType
        SMALL_BASIC
    End Enum

    ''' <summary>
    ''' The source is a set of functions; they are wrapped into the class named by entryName, which
    ''' also gets one Shared field per entry of UserObjects. As those names are only known when the
    ''' functions are run, the source is compiled at the first RunInstance and again whenever the
    ''' set of names changes.
    ''' </summary>
    Public Class CompileEngine
        Private pSource As String
        Private pEntry As String
        Private pDebug As Boolean
        Private pNames As String ' the names the class was compiled with, Nothing before the first compile
        Private pType As Type
        Public ReadOnly Property UserObjects As New Dictionary(Of String, Object)
        ''' <summary>Errors of the last compilation, empty when it succeeded.</summary>
        Public ReadOnly Property Errors As New List(Of String)

        Public Sub New(ByVal source As String, ByVal language As LanguageType, ByVal entryName As String, ByVal inMemory As Boolean, ByVal debug As Boolean)
            pSource = source
            pEntry = entryName
            pDebug = debug
        End Sub

        Public Function RunInstance(ByVal funcName As String, ByVal params As Object()) As Object
            Dim names As String = String.Join(",", UserObjects.Keys)
            If pNames Is Nothing OrElse names <> pNames Then Compile(names)
            If Errors.Count > 0 Then Throw New InvalidOperationException("The user functions did not compile:" & vbCrLf & String.Join(vbCrLf, Errors))
            For Each kv As KeyValuePair(Of String, Object) In UserObjects
                pType.GetField(kv.Key).SetValue(Nothing, kv.Value)
            Next
            Return CallByName(Activator.CreateInstance(pType), funcName, CallType.Method, If(params, New Object() {}))
        End Function

        Private Sub Compile(ByVal names As String)
            Dim code As New System.Text.StringBuilder("Option Strict Off" & vbLf & "Option Explicit On" & vbLf)
            For Each ns As String In {"System", "System.Collections", "System.Collections.Generic", "System.Data", "System.Linq", "System.Text", "System.Xml", "Microsoft.VisualBasic"}
                code.Append("Imports " & ns & vbLf)
            Next
            code.Append("Namespace UserFunctions" & vbLf & "Public Class " & pEntry & vbLf)
            Dim refs As New Dictionary(Of String, MetadataReference)
            For Each t As Type In {GetType(Object), GetType(Uri), GetType(Enumerable), GetType(Microsoft.VisualBasic.Interaction), GetType(DataTable), GetType(Xml.XmlDocument), GetType(Drawing.Color)}
                refs(t.Assembly.Location) = MetadataReference.CreateFromFile(t.Assembly.Location)
            Next
            For Each kv As KeyValuePair(Of String, Object) In UserObjects
                code.Append("Public Shared [" & kv.Key & "] As Object" & vbLf)
                Dim t As Type = If(kv.Value Is Nothing, Nothing, kv.Value.GetType())
                While t IsNot Nothing
                    If Not t.Assembly.IsDynamic AndAlso t.Assembly.Location <> "" Then refs(t.Assembly.Location) = MetadataReference.CreateFromFile(t.Assembly.Location)
                    t = t.BaseType
                End While
            Next
            code.Append(pSource & vbLf & "End Class" & vbLf & "End Namespace" & vbLf)
            Dim comp = VisualBasicCompilation.Create("UserFunctions" & Guid.NewGuid().ToString("N"), {VisualBasicSyntaxTree.ParseText(code.ToString())}, refs.Values,
                New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, optionStrict:=OptionStrict.Off,
                                                  optimizationLevel:=If(pDebug, OptimizationLevel.Debug, OptimizationLevel.Release)))
            pNames = names
            pType = Nothing
            Errors.Clear()
            Using ms As New MemoryStream()
                Dim result = comp.Emit(ms)
                For Each d As Diagnostic In result.Diagnostics
                    If d.Severity = DiagnosticSeverity.Error Then Errors.Add(d.ToString())
                Next
                If result.Success Then pType = Assembly.Load(ms.ToArray()).GetType("UserFunctions." & pEntry)
            End Using
        End Sub
    End Class

End Namespace
