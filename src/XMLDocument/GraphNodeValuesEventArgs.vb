Imports System
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports Microsoft.VisualBasic

Namespace XMLDocument
    ''' <summary>
    ''' Event data that carries a graph node together with its document, a base object and a type
    ''' descriptor of values. All four are supplied by the constructor and stay writable, so a
    ''' handler can replace any of them before the raiser reads them back.
    ''' </summary>
    Public Class GraphNodeValuesEventArgs
        Inherits EventArgs

        Private m_Base As ISHGBase
        Private m_Node As TORTERIOGraphNode
        Private m_Doc As XMLDoc
        Private m_Values As TORTERIOTypeDescriptor

        ''' <summary>
        ''' Each argument is stored unchanged and none is checked, so any property may return
        ''' Nothing if the raiser passed it.
        ''' </summary>
        Public Sub New(ByVal Doc As XMLDoc, ByVal Node As TORTERIOGraphNode, ByVal Base As ISHGBase, ByVal Values As TORTERIOTypeDescriptor)
            m_Doc = Doc
            m_Node = Node
            m_Base = Base
            m_Values = Values
        End Sub

        Public Property Base() As ISHGBase
            Get
                Return m_Base
            End Get
            Set(ByVal value As ISHGBase)
                m_Base = value
            End Set
        End Property

        ''' <summary>
        ''' This is the same descriptor object that was passed in, not a copy, so a handler's edits
        ''' to it reach whoever raised the event.
        ''' </summary>
        Public Property Values() As TORTERIOTypeDescriptor
            Get
                Return m_Values
            End Get
            Set(ByVal value As TORTERIOTypeDescriptor)
                m_Values = value
            End Set
        End Property

        Public Property Node() As TORTERIOGraphNode
            Get
                Return m_Node
            End Get
            Set(ByVal value As TORTERIOGraphNode)
                m_Node = value
            End Set
        End Property

        Public Property Doc() As XMLDoc
            Get
                Return m_Doc
            End Get
            Set(ByVal value As XMLDoc)
                m_Doc = value
            End Set
        End Property
    End Class
End Namespace
