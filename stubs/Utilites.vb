' Stand-in for the maker's assembly TORTERIO.Utilites: name check, number parsing and deep copy (M_Utilities),
' PathAnalyser and FileUtility, with only the members the library calls.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions

Namespace TORTERIO.Utilites

    Public Module M_Utilities

        ''' <summary>True for a name of the letters a-z, A-Z, digits and "_" that does not start with a digit.</summary>
        Public Function CheckString(ByVal s As String) As Boolean
            Return s IsNot Nothing AndAlso Regex.IsMatch(s, "^[A-Za-z_][A-Za-z0-9_]*$")
        End Function

        ''' <summary>The number in the string (the whole string, else the first number in it; "," or "." as decimal mark), else DefaultValue.</summary>
        Public Function MyVal(ByVal s As String, ByVal DefaultValue As Double) As Double
            If s Is Nothing Then Return DefaultValue
            Dim d As Double
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Dim m As Match = Regex.Match(s, "[-+]?\d+(?:[.,]\d+)?")
            If m.Success AndAlso Double.TryParse(m.Value.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return DefaultValue
        End Function

        ''' <summary>A deep copy of a serializable object through binary serialization.</summary>
        Public Function ObjectCopy(ByVal o As Object) As Object
            If o Is Nothing Then Return Nothing
            Using ms As New MemoryStream
                Dim bf As New BinaryFormatter
                bf.Serialize(ms, o)
                ms.Position = 0
                Return bf.Deserialize(ms)
            End Using
        End Function

    End Module

    ''' <summary>Holds the path of the file under analysis (the library only sets it, after a failed load).</summary>
    Public Class PathAnalyser
        Public Property PathAFile() As String
    End Class

    Public Class FileUtility
        ''' <summary>True if the folder exists and a file can be written in it and deleted again.</summary>
        Public Shared Function FolderReadWriteAccess(ByVal folder As String) As Boolean
            Try
                If Not Directory.Exists(folder) Then Return False
                Dim f As String = Path.Combine(folder, "~rw" & Guid.NewGuid().ToString("N") & ".tmp")
                File.WriteAllText(f, "")
                File.Delete(f)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

End Namespace
