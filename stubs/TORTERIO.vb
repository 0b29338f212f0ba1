' Stand-in for the maker's shared base assembly, root namespace TORTERIO: the interfaces the library implements
' (IObjectSyncInfo, IKeyValue, ICopyAble) and the host program's logging, trace and settings services.
Namespace TORTERIO

    ''' <summary>Creation and last-change (AE) information of an object.</summary>
    Public Interface IObjectSyncInfo
        Property AEComment() As String
        Property AEComputer() As String
        Property AEDateTime() As String
        Property AEUser() As String
        Property CreateComputer() As String
        Property CreateDateTime() As String
        Property CreateUser() As String
        Sub SetAEInfo()
        Sub SetCreateInfo()
        Sub SetAEComment(ByVal Comment As String)
        Sub ResumeAE()
        Sub SuspendAE()
    End Interface

    ''' <summary>An object that knows its key in a keyed list (TORTERIOHashArrayList.CopyKeys).</summary>
    Public Interface IKeyValue
        Function GetKey() As Object
    End Interface

    Public Interface ICopyAble
        Function Copy() As Object
    End Interface

    Public NotInheritable Class LogHandler
        Private Sub New()
        End Sub

        ''' <summary>Writes the error with its source type and exception to the trace.</summary>
        Public Shared Sub LogError(ByVal source As Type, ByVal message As String, ByVal ex As Exception)
            System.Diagnostics.Trace.TraceError("{0}: {1}{2}", If(source Is Nothing, "", source.FullName), message,
                                                If(ex Is Nothing, "", Environment.NewLine & ex.ToString()))
        End Sub
    End Class

    Public NotInheritable Class PropertyService
        Private Sub New()
        End Sub

        ''' <summary>A setting of the host program. No host settings exist here, so every key answers its default, as a setting never set does.</summary>
        Public Shared Function [Get](Of T)(ByVal key As String, ByVal defaultValue As T) As T
            Return defaultValue
        End Function
    End Class

    Public NotInheritable Class TORTERIOTrace
        Private Sub New()
        End Sub

        Public Shared Sub WriteLine(ByVal message As String)
            System.Diagnostics.Trace.WriteLine(message)
        End Sub
    End Class

End Namespace
