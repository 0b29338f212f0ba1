''' <summary>
''' Denotes a specific elements data provider used by a <see cref="IFileDataProvider"/>.
''' </summary>
<System.CLSCompliant(True)> _
Public Interface IElementsDataProvider

    ''' <summary>
    ''' Returns the name of the elements data provider.
    ''' </summary>
    ReadOnly Property Name() As String


    ''' <summary>
    ''' Returns the name of the provided thing by this elements data provider (i.e. "Vial").
    ''' </summary>
    ReadOnly Property ProvidedName() As String

    ''' <summary>
    ''' Returns the name of the provided thing by this elements data provider (i.e. "Vial").
    ''' </summary>
    ReadOnly Property ProvidedName2() As String

    ReadOnly Property ProvidedName3() As String

    ''' <summary>
    ''' Gets whether or not this elements data provider supports querying.
    ''' </summary>
    ReadOnly Property SupportsQuery() As Boolean


    ''' <summary>
    ''' Gets whether or not this elements data provider supports publishing data by data.
    ''' </summary>
    ReadOnly Property SupportsPublishDataByData() As Boolean

    ''' <summary>
    ''' Gets whether or not this elements data provider supports publishing data by doc.
    ''' </summary>
    ReadOnly Property SupportsPublishDataByDoc() As Boolean


    ''' <summary>
    ''' Gets whether or not this elements data provider supports publishing all data.
    ''' </summary>
    ReadOnly Property SupportsPulishAll() As Boolean

    ''' <summary>
    ''' SupportsQuery reports whether this call is supported; the interface defines no result for
    ''' providers that lack it.
    ''' </summary>
    Function QueryData(ByVal Doc As XMLDocument.XMLDoc) As Object

    ''' <summary>
    ''' Guarded by SupportsPublishDataByData; the overload below by SupportsPublishDataByDoc, and
    ''' PublishAll by SupportsPulishAll. The meaning of the returned Integer is left to the
    ''' implementation.
    ''' </summary>
    Function PublishData(ByVal data As System.Collections.IList) As Integer

    Function PublishData(ByVal Doc As XMLDocument.XMLDoc) As Integer

    Function PublishAll(ByVal Doc As XMLDocument.XMLDoc) As Integer

End Interface
