' Restores ISerializable objects during deserialization through one shared surrogate. The
' formatter asks GetSurrogate for each type. The surrogate's SetObjectData then fills the already
' allocated object, either through IExtSerializeable.SetObjectData or by running the type's
' (SerializationInfo, StreamingContext) constructor on it. Its GetObjectData adds nothing to info.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Runtime.Serialization

Public Class ExtSurrogateSelector
    Inherits System.Runtime.Serialization.SurrogateSelector

#Region "Member"
    ''' <summary>
    ''' One instance serves every matching type; its constructor cache is Shared, so all selectors
    ''' use the same cache.
    ''' </summary>
    Private m_ExtSurrogate As ExtSurrogate = New ExtSurrogate
    Private m_Types As New HashSet(Of Type)
    Private Shared m_ISerializeableType As Type = GetType(ISerializable)
#End Region

#Region "Methods"
    Public Overrides Function GetSurrogate(ByVal type As System.Type, ByVal context As StreamingContext, ByRef selector As System.Runtime.Serialization.ISurrogateSelector) As System.Runtime.Serialization.ISerializationSurrogate
        ' Matches ISerializable and every type assignable to it; for any other type Nothing is
        ' returned without asking the base selector, so the formatter's default handling applies.
        If m_ISerializeableType.IsAssignableFrom(type) Then
            Return m_ExtSurrogate
        End If
        Return Nothing
    End Function
#End Region

#Region "Nested Classes"
    Private Class ExtSurrogate
        Implements ISerializationSurrogate

#Region "Member"
        Private Shared m_IExtSerializeableType As Type = GetType(IExtSerializeable)
        Private Shared m_TypeConstructors As New Dictionary(Of Type, ConstructorInfo)
#End Region

#Region "Methods"
        Sub GetObjectData(ByVal obj As Object, ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializationSurrogate.GetObjectData
        End Sub

        Function SetObjectData(ByVal obj As Object, ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal selector As ISurrogateSelector) As Object Implements ISerializationSurrogate.SetObjectData
            ' IExtSerializeable types restore themselves into the existing instance, and no
            ' constructor runs.
            If m_IExtSerializeableType.IsAssignableFrom(info.ObjectType) Then
                DirectCast(obj, IExtSerializeable).SetObjectData(info, context)
            Else
                ' Each type's constructor lookup is done once and then reused from the cache.
                If Not m_TypeConstructors.ContainsKey(info.ObjectType) Then
                    Dim ctorInfo As ConstructorInfo = info.ObjectType.GetConstructor(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance,
                                                                                     Nothing,
                                                                                     CallingConventions.HasThis,
                                                                                     {GetType(SerializationInfo), GetType(StreamingContext)},
                                                                                     Nothing)
                    m_TypeConstructors.Add(info.ObjectType, ctorInfo)
                End If

                ' Invoke with a target runs the constructor on obj itself instead of creating a
                ' new object, so obj is the object returned.
                m_TypeConstructors.Item(info.ObjectType).Invoke(obj, {info, context})
            End If

            Return obj
        End Function
#End Region

    End Class

#End Region

End Class
