Imports System.Runtime.Serialization

''' <summary>
''' A type that restores its own state from the SerializationInfo, for ExtSurrogateSelector.
''' </summary>
Public Interface IExtSerializeable
    Sub SetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
End Interface
