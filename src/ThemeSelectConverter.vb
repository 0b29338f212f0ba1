' Offers a property grid a dropdown of theme names taken from the main XML document: first a
' "Zuweisung aufheben" entry, then each theme's ThemeName in list order. With no themes it offers
' a single "keine Themen gefunden!" entry. With no context or instance it defers to the base
' StringConverter.
Imports System.Drawing.Design
Imports System.ComponentModel
Imports System.ComponentModel.Design
Public Class ThemeSelectConverter
    Inherits StringConverter

    ''' <summary>
    ''' True makes the grid show a dropdown. Exclusivity is not overridden, so typed values are
    ''' still accepted.
    ''' </summary>
    Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Dim tParent As TORTERIOGraphNode = Nothing
        GetStandardValues = Nothing
        If Not context Is Nothing AndAlso Not context.Instance Is Nothing Then
            If context.Instance.GetType Is GetType(TORTERIOTypeDescriptor) Then
                tParent = CType(CType(context.Instance, TORTERIOTypeDescriptor).CallerClass, TORTERIOGraphNode)
            ElseIf context.Instance.GetType Is GetType(TORTERIOGraphNode) Then
                tParent = CType(context.Instance, TORTERIOGraphNode)
            End If
            Dim tDT As New DefaultTraceListener
            If TORTERIO.XMLStructure.XMLDocument.XMLDoc.MainXMLDoc Is Nothing Then
            ElseIf TORTERIO.XMLStructure.XMLDocument.XMLDoc.MainXMLDoc.Themes Is Nothing Then
            End If
            If Not TORTERIO.XMLStructure.XMLDocument.XMLDoc.MainXMLDoc Is Nothing Then
                Dim tStr() As String
                Dim i As Integer
                If TORTERIO.XMLStructure.XMLDocument.XMLDoc.MainXMLDoc.Themes IsNot Nothing AndAlso TORTERIO.XMLStructure.XMLDocument.XMLDoc.MainXMLDoc.Themes.Count > 0 Then
                    ' ReDim takes the upper bound, so Count themes give Count+1 slots; three
                    ' themes fill indices 0 to 3, with the clearing entry first.
                    ReDim tStr(TORTERIO.XMLStructure.XMLDocument.XMLDoc.MainXMLDoc.Themes.Count)
                    tStr(0) = "Zuweisung aufheben"
                    For i = 0 To TORTERIO.XMLStructure.XMLDocument.XMLDoc.MainXMLDoc.Themes.Count - 1
                        tStr(i + 1) = CType(TORTERIO.XMLStructure.XMLDocument.XMLDoc.MainXMLDoc.Themes.Item(i), TORTERIOTheme).ThemeName
                    Next
                    Return New StandardValuesCollection(tStr)
                Else
                    ReDim tStr(0)
                    tStr(0) = "keine Themen gefunden!"
                    Return New StandardValuesCollection(tStr)
                End If
            End If
        Else
            Return MyBase.GetStandardValues(context)
        End If
        ' Reached only when the main document is missing, and returns the Nothing set at the
        ' start.
        Return GetStandardValues
    End Function

End Class
