Namespace XMLDocument
''' <summary>
''' Event data for saving a document: the document, whether messages should be suppressed, and an
''' exception. All three are fixed at construction and exposed read-only.
''' </summary>
Public Class SaveDocEventArgs : Inherits System.EventArgs
    Private m_Doc As XMLDoc
    Private m_SuppressMessages As Boolean
    Private m_Exception As System.Exception
    Public Sub New(ByVal Doc As XMLDoc, ByVal SuppressMessages As Boolean, ByVal ex As System.Exception)
        m_Doc = Doc
        m_SuppressMessages = SuppressMessages
        m_Exception = ex
    End Sub
    Public ReadOnly Property Doc() As XMLDoc
        Get
            Return m_Doc
        End Get
    End Property
    Public ReadOnly Property SuppressMessages() As Boolean
        Get
            Return m_SuppressMessages
        End Get
    End Property
    Public ReadOnly Property Exception() As System.Exception
        Get
            Return m_Exception
        End Get
    End Property
    ''' <summary>
    ''' Recomputed on every read from the document's current XMLPath, whose directory and
    ''' extension-less file name are passed to XMLDoc.GetAssociatedFiles, so Doc must not be
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property AssociatedFiles() As System.Collections.Generic.List(Of System.IO.FileInfo)
        Get
            Return XMLDoc.GetAssociatedFiles(System.IO.Path.GetDirectoryName(m_Doc.XMLPath), XMLDoc.GetFilenameWithoutExtension(m_Doc.XMLPath))
        End Get
    End Property
End Class
End Namespace
