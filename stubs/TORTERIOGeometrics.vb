' Stand-in for the maker's assembly part TORTERIO.TORTERIOGeometrics: the plain 2D point the library
' uses for positions (viewport transforms, annotation texts), with only the members the library calls.
Namespace TORTERIO.TORTERIOGeometrics

    <Serializable()> _
    Public Class TORTERIOPoint
        Public Property X As Double
        Public Property Y As Double

        Public Sub New()
        End Sub

        ''' <summary>The engine is 2D: a z coordinate is accepted and not kept.</summary>
        Public Sub New(ByVal x As Double, ByVal y As Double, Optional ByVal z As Double = 0)
            Me.X = x
            Me.Y = y
        End Sub
    End Class

End Namespace
