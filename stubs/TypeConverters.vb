' Stand-in for the maker's assembly TORTERIO.TypeConverters: the converters the library puts on
' property-grid entries (BooleanConverter on TORTERIOFileLink's flags, StringSepSelectConverter for
' choice and suggestion fields and the data source selection).
Imports System.ComponentModel
Imports System.Globalization

Namespace TORTERIO.TypeConverters

    ''' <summary>Shows a Boolean as "Ja" or "Nein" (the library's words for yes/no); also takes True/False.</summary>
    Public Class BooleanConverter
        Inherits TypeConverter

        Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then
                Dim s As String = CStr(value).Trim
                If String.Equals(s, "Ja", StringComparison.OrdinalIgnoreCase) Then Return True
                If String.Equals(s, "Nein", StringComparison.OrdinalIgnoreCase) Then Return False
                Return Boolean.Parse(s)
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is Boolean Then Return If(CBool(value), "Ja", "Nein")
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(New Boolean() {True, False})
        End Function
    End Class

    ''' <summary>
    ''' Offers the entries of the ";"-separated StdValues (empty entries left out) as standard values;
    ''' not exclusive, so any other text is taken as it is.
    ''' </summary>
    Public Class StringSepSelectConverter
        Inherits StringConverter

        Public Property StdValues As String

        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return False
        End Function

        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection((StdValues & "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries))
        End Function
    End Class

End Namespace
