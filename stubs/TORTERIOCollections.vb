' Stand-in for the maker's assembly TORTERIO.TORTERIOCollections: an ordered ArrayList with a key index
' (TORTERIOHashArrayList) and a serializable NameValueCollection, with only the members the library calls.
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Runtime.Serialization

Namespace TORTERIO.TORTERIOCollections

    ''' <summary>
    ''' An ArrayList whose items can also be found by a String key. Item(Integer) stays positional.
    ''' The index (key -> item) is a Hashtable field, so it goes through SOAP and binary serialization.
    ''' </summary>
    <Serializable()> _
    Public Class TORTERIOHashArrayList
        Inherits ArrayList

        Private pIndex As New Hashtable

        ''' <summary>Adds the item under the key; a key already present throws. A Nothing key adds without a key.</summary>
        Public Overloads Function Add(ByVal value As Object, ByVal key As String) As Integer
            If key IsNot Nothing AndAlso pIndex.ContainsKey(key) Then Throw New ArgumentException("Key already present: " & key, "key")
            Dim i As Integer = MyBase.Add(value)
            If key IsNot Nothing Then pIndex.Add(key, value)
            Return i
        End Function

        ''' <summary>The item under the key (Nothing for an absent or Nothing key). Setting replaces it in place, or adds it.</summary>
        Default Public Overloads Property Item(ByVal key As String) As Object
            Get
                If key Is Nothing Then Return Nothing
                Return pIndex(key)
            End Get
            Set(ByVal value As Object)
                If key Is Nothing Then Exit Property
                If pIndex.ContainsKey(key) Then
                    Dim i As Integer = IndexOf(pIndex(key))
                    If i >= 0 Then MyBase.Item(i) = value Else MyBase.Add(value)
                    pIndex(key) = value
                Else
                    Add(value, key)
                End If
            End Set
        End Property

        Public Function ContainsKey(ByVal key As String) As Boolean
            Return key IsNot Nothing AndAlso pIndex.ContainsKey(key)
        End Function

        ''' <summary>Removes the item stored under the key.</summary>
        Public Overloads Sub Remove(ByVal key As String)
            If Not ContainsKey(key) Then Exit Sub
            Dim i As Integer = IndexOf(pIndex(key))
            pIndex.Remove(key)
            If i >= 0 Then MyBase.RemoveAt(i)
        End Sub

        Public Overrides Sub RemoveAt(ByVal index As Integer)
            Dim key As Object = KeyOf(MyBase.Item(index))
            MyBase.RemoveAt(index)
            If key IsNot Nothing Then pIndex.Remove(key)
        End Sub

        Public Overrides Sub Clear()
            MyBase.Clear()
            pIndex.Clear()
        End Sub

        ''' <summary>Moves the item from oldKey to newKey. An absent oldKey does nothing; a newKey already in use throws.</summary>
        Public Sub ChangeKey(ByVal oldKey As String, ByVal newKey As String)
            If String.Equals(oldKey, newKey) OrElse Not ContainsKey(oldKey) Then Exit Sub
            If ContainsKey(newKey) Then Throw New ArgumentException("Key already present: " & newKey, "newKey")
            Dim value As Object = pIndex(oldKey)
            pIndex.Remove(oldKey)
            pIndex.Add(newKey, value)
        End Sub

        ''' <summary>Rebuilds the key index from the items: IKeyValue.GetKey, else the key the item had.</summary>
        Public Sub CopyKeys()
            Dim old As Hashtable = pIndex
            pIndex = New Hashtable
            For Each value As Object In Me
                Dim key As Object
                If TypeOf value Is IKeyValue Then key = DirectCast(value, IKeyValue).GetKey() Else key = KeyOf(value, old)
                If key IsNot Nothing AndAlso Not pIndex.ContainsKey(CStr(key)) Then pIndex.Add(CStr(key), value)
            Next
        End Sub

        Private Function KeyOf(ByVal value As Object, Optional ByVal index As Hashtable = Nothing) As Object
            If index Is Nothing Then index = pIndex
            If index Is Nothing Then Return Nothing
            For Each e As DictionaryEntry In index
                If Object.Equals(e.Value, value) Then Return e.Key
            Next
            Return Nothing
        End Function

        <OnDeserialized()> _
        Private Sub OnDeserialized(ByVal context As StreamingContext)
            ' Make the Hashtable usable at once (it rebuilds itself; a second call returns at once).
            If pIndex IsNot Nothing Then DirectCast(pIndex, IDeserializationCallback).OnDeserialization(Me)
        End Sub
    End Class

    ''' <summary>A serializable NameValueCollection (SOAPBinder maps stored NameValueCollections onto it).</summary>
    <Serializable()> _
    Public Class TORTERIONameValueCollection
        Inherits NameValueCollection

        Public Sub New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

End Namespace
