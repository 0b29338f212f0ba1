''' <summary>
''' Holds German display names for six length units as shared strings that any code can reassign at
''' runtime.
''' </summary>
Public Class cUnits

    Public Shared sMillimeter As String = "Millimeter"
    Public Shared sZentimeter As String = "Zentimeter"
    Public Shared sMeter As String = "Meter"
    Public Shared sKilometer As String = "Kilometer"
    Public Shared sInch As String = "Zoll"
    Public Shared sMile As String = "Meilen"

End Class
