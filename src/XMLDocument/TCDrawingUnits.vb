Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.ComponentModel
Imports TORTERIO.TORTERIO2DEngine


Namespace XMLDocument
    ''' <summary>
    ''' Supplies the drawing unit names offered as standard values for a string property;
    ''' GetStandardValuesSupported returning True is what makes the list appear.
    ''' </summary>
    Public Class TCDrawingUnits
        Inherits StringConverter

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function 'GetStandardValuesSupported

        ''' <summary>
        ''' Returns the unit list only when both context and context.Instance are present, otherwise
        ''' Nothing, so a caller with no instance gets no list.
        ''' </summary>
        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection

            Dim G As TORTERIOGraphNode = Nothing
            GetStandardValues = Nothing
            If Not context Is Nothing Then
                If Not context.Instance Is Nothing Then
                    ' Units(5) declares indices 0 through 5, giving six slots, one for each unit
                    ' assigned below, in the order they are offered.
                    Dim Units(5) As String
                    Units(0) = cUnits.sMillimeter
                    Units(1) = cUnits.sZentimeter
                    Units(2) = cUnits.sMeter
                    Units(3) = cUnits.sKilometer
                    Units(4) = cUnits.sInch
                    Units(5) = cUnits.sMile
                    Return New TypeConverter.StandardValuesCollection(Units)
                End If
            End If
            Return GetStandardValues

        End Function 'GetStandardValues


    End Class
End Namespace
