' Holds a serializable link to a file or folder path, with a name, comment, preview and forward
' flags and a Termine collection, all shown in a property grid through attributes. The setters of
' Name, Termine, Link, LinkRel, Comment, OpenPreview and IsForwardLink call SetAEInfo when they
' accept a value, stamping the change time, user and computer unless SuspendAE is in effect.
' FileName, FileExtension and FileNameExtLess are derived from the stored link on every read, and
' LinkRel is recomputed against the active project's RootDWFPath. Serialization walks the instance
' fields by reflection and writes or reads each field not marked NonSerialized under its own name.
Imports System.ComponentModel
Imports System.Runtime.Serialization

<Serializable()> _
Public Class TORTERIOFileLink
    Implements ISerializable
    Implements IDeserializationCallback
    Implements IObjectSyncInfo

    ''' <summary>
    ''' pLink holds the full path as entered, and pLinkRel holds the same path with the active
    ''' project's RootDWFPath removed.
    ''' </summary>
    Dim pName, pLink, pLinkRel As String
    Dim pOpenPreview, pIsForwardLink As Boolean
    Dim pParentFile As String
    Dim pComment As String
    Dim pID As String
    Dim pTermine As Collection
    ''' <summary>
    ''' Fields marked NonSerialized are skipped by the IsNotSerialized checks in GetObjectData and
    ''' the deserialization constructor, so TempStr and Tag come back as Nothing after a round trip.
    ''' </summary>
    <NonSerialized()> _
    Dim pTempStr As String
    <NonSerialized()> _
    Dim pTag As Object
    <DisplayName("Name")> _
    <Category("Eigenschaften")> _
    Public Property Name() As String
        Get
            ' Turns Nothing into an empty string and stores it, so callers never receive Nothing.
            If pName Is Nothing Then pName = ""
            Return pName
        End Get
        Set(ByVal value As String)
            ' The change stamp is taken before the new value is stored.
            SetAEInfo()
            pName = value
        End Set
    End Property
    <Browsable(False)> _
    Public Property Termine() As Collection
        Get
            Return pTermine
        End Get
        Set(ByVal value As Collection)
            SetAEInfo()
            pTermine = value
        End Set
    End Property
    <Browsable(False)> _
    Public ReadOnly Property FileName() As String
        Get
            Dim tstr As String
            ' Takes the text after the last backslash, e.g. "C:\a\b.dwf": length 10, last "\" at
            ' 4, Right(10-4-1=5) gives "b.dwf"; with no backslash the index is -1 and the whole
            ' string is returned.
            If pLink Is Nothing Then pLink = ""
            If pLink.Length > 0 Then
                tstr = Right(pLink, pLink.Length - pLink.LastIndexOf("\") - 1)
            Else
                tstr = ""
            End If

            Return tstr
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property FileNameExtLess() As String
        Get
            Dim tstr As String
            tstr = Me.FileName
            ' Removes "." plus the extension, so "plan.dwf" becomes "plan"; for folders the
            ' extension is "DirOpen", so the name normally stays unchanged.
            tstr = tstr.Replace("." + Me.FileExtension, "")
            Return tstr
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property FileExtension() As String
        Get
            ' Only a dot after the first character counts, so ".ini" gives "DirOpen"; for "b.dwf"
            ' the dot is at 1 and Right(5-1-1=3) gives "dwf".
            If Me.FileName.LastIndexOf(".") > 0 Then
                Return Right(Me.FileName, Me.FileName.Length - Me.FileName.LastIndexOf(".") - 1)
            Else
                Return "DirOpen"
            End If

        End Get
    End Property


    <DisplayName("Dateipfad")> _
    <Category("Eigenschaften")> _
    <Editor(GetType(UIEditors.UIFileBrowse), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property Link() As String
        Get
            Return pLink
        End Get
        Set(ByVal value As String)
            ' A value without a backslash is ignored without any message. Once a file name is set,
            ' only paths that end in that same file name are accepted, so the folder can change
            ' but the target file cannot.
            If value.Contains("\") Then
                Dim tstr As String = value.Substring(value.LastIndexOf("\") + 1)
                If Me.FileName.Length > 0 Then
                    If Not Me.FileName = tstr Then
                        MsgBox("Der Link kann nicht auf eine andere Datei gesetzt werden!", MsgBoxStyle.Information)
                        Exit Property
                    End If
                End If

                ' The relative path is only updated when the new path lies under the project root,
                ' e.g. root "D:\Proj" and "D:\Proj\x\a.dwf" give "\x\a.dwf", and then "x\a.dwf"
                ' once the leading backslash is stripped.
                If XMLProject.ActiveProject IsNot Nothing Then
                    If value.Contains(XMLProject.ActiveProject.RootDWFPath) Then
                        pLinkRel = value.Replace(XMLProject.ActiveProject.RootDWFPath, "")
                        If pLinkRel.StartsWith("\") Then pLinkRel = Right(pLinkRel, pLinkRel.Length - 1)
                    End If

                End If
                ' Reached only when the path was accepted, so a rejected value leaves both the
                ' link and the change stamp untouched.
                SetAEInfo()
                pLink = value
            End If
        End Set
    End Property
    <[ReadOnly](True)> _
    <Category("Eigenschaften")> _
    <DisplayName("Dateipfad(relativ)")> _
    Public Property LinkRel() As String
        Get
            ' Each read recomputes the value from pLink without stripping the leading backslash,
            ' so it returns "\x\a.dwf" where the setter stored "x\a.dwf". With no active project,
            ' or a link outside the root, the stored value is returned.
            If XMLProject.ActiveProject IsNot Nothing Then _
                If pLink IsNot Nothing AndAlso pLink.Contains(XMLProject.ActiveProject.RootDWFPath) Then _
                    pLinkRel = pLink.Replace(XMLProject.ActiveProject.RootDWFPath, "")
            Return pLinkRel
        End Get
        Set(ByVal value As String)
            SetAEInfo()
            pLinkRel = value
        End Set
    End Property

    <DisplayName("Bemerkung")> _
    <Category("Eigenschaften")> _
    Public Property Comment() As String
        Get
            If pComment Is Nothing Then pComment = ""
            Return pComment
        End Get
        Set(ByVal value As String)
            SetAEInfo()
            pComment = value
        End Set
    End Property
    <TypeConverter(GetType(TypeConverters.BooleanConverter))> _
    <Category("Eigenschaften")> _
    <DisplayName("Vorschau anzeigen")> _
    Public Property OpenPreview() As Boolean
        Get
            Return pOpenPreview
        End Get
        Set(ByVal value As Boolean)
            SetAEInfo()
            pOpenPreview = value
        End Set
    End Property

    <DisplayName("Weiterführend")> _
    <TypeConverter(GetType(TypeConverters.BooleanConverter))> _
    <Category("Eigenschaften")> _
    Public Property IsForwardLink() As Boolean
        Get
            Return pIsForwardLink
        End Get
        Set(ByVal value As Boolean)
            ' The flag can only change for links ending in "dwf" in any letter case. Otherwise a
            ' message is shown and neither the flag nor the stamp changes.
            If Right(pLink, 3).ToUpper = "DWF" Then
                SetAEInfo()
                pIsForwardLink = value
            Else
                MsgBox("Bitte beachten Sie, dass nur auf eine gültige DWF Datei eine Weiterführende Verknüpfung gesetzt werden kann!", MsgBoxStyle.Exclamation, "Verknüpfungen...")
            End If
        End Set
    End Property
    <Category("Eigenschaften")> _
    <DisplayName("Link gültig")> _
    <TypeConverter(GetType(TypeConverters.BooleanConverter))> _
    Public ReadOnly Property IsValid() As Boolean
        Get
            ' A link counts as valid when either a file or a directory exists at the path; both
            ' checks return False for an empty path or Nothing.
            Dim tExists As Boolean = IO.File.Exists(pLink)
            If Not tExists Then
                tExists = IO.Directory.Exists(pLink)
            End If
            Return tExists
        End Get
    End Property
    <Browsable(False)> _
    Public Property ID() As Integer
        Get
            Return pID
        End Get
        Set(ByVal value As Integer)
            pID = value
        End Set
    End Property

    <Browsable(False)> _
    Public Property TempStr() As String
        Get
            Return pTempStr
        End Get
        Set(ByVal value As String)
            pTempStr = value
        End Set
    End Property
    <Browsable(False)> _
    Public Property Tag() As Object
        Get
            Return pTag
        End Get
        Set(ByVal value As Object)
            pTag = value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing when IsValid is false; otherwise it passes the full path to Process.Start.
    ''' </summary>
    Public Sub OpenLink()
        If Me.IsValid Then
            Dim tProcess As New Process
            tProcess.StartInfo = New ProcessStartInfo(pLink)
            tProcess.Start()

        End If
    End Sub

#Region "Implementation of IObjectSyncInfo"

    Public Property AEComment() As String Implements IObjectSyncInfo.AEComment
        Get
            Return _AEComment
        End Get
        Set(ByVal value As String)
            _AEComment = value
        End Set
    End Property

    Public Property AEComputer() As String Implements IObjectSyncInfo.AEComputer
        Get
            Return _AEComputer
        End Get
        Set(ByVal value As String)
            _AEComputer = value
        End Set
    End Property

    Public Property AEDateTime() As String Implements IObjectSyncInfo.AEDateTime
        Get
            Return _AEDateTime
        End Get
        Set(ByVal value As String)
            _AEDateTime = value
        End Set
    End Property

    Public Property AEUser() As String Implements IObjectSyncInfo.AEUser
        Get
            Return _AEUser
        End Get
        Set(ByVal value As String)
            _AEUser = value
        End Set
    End Property

    Public Property CreateComputer() As String Implements IObjectSyncInfo.CreateComputer
        Get
            Return _CreateComputer
        End Get
        Set(ByVal value As String)
            _CreateComputer = value
        End Set
    End Property

    Public Property CreateDateTime() As String Implements IObjectSyncInfo.CreateDateTime
        Get
            Return _CreateDateTime
        End Get
        Set(ByVal value As String)
            _CreateDateTime = value
        End Set
    End Property

    Public Property CreateUser() As String Implements IObjectSyncInfo.CreateUser
        Get
            Return _CreateUser
        End Get
        Set(ByVal value As String)
            _CreateUser = value
        End Set
    End Property

    ''' <summary>
    ''' The stamp uses the format yyyyMMddHHmmss, a 14-digit string that sorts in time order as
    ''' text.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Sub SetAEInfo() Implements IObjectSyncInfo.SetAEInfo
        ' While suspended, changes leave the previous stamp in place; this lets a group of edits
        ' run between SuspendAE and ResumeAE without restamping.
        If Not _AESuspended Then
            _AEDateTime = Format(Now, "yyyyMMddHHmmss")
            _AEUser = My.User.Name
            _AEComputer = My.Computer.Name
        End If
    End Sub

    ''' <summary>
    ''' Called only from the parameterless constructor, so objects rebuilt by deserialization keep
    ''' their stored creation data.
    ''' </summary>
    Public Sub SetCreateInfo() Implements IObjectSyncInfo.SetCreateInfo
        _CreateDateTime = Format(Now, "yyyyMMddHHmmss")
        _CreateUser = My.User.Name
        _CreateComputer = My.Computer.Name
    End Sub

    ''' <summary>
    ''' Sets only the comment; it takes no time, user or computer stamp.
    ''' </summary>
    Public Sub SetAEComment(ByVal Comment As String) Implements IObjectSyncInfo.SetAEComment
        _AEComment = Comment
    End Sub

    Public Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE
        _AESuspended = False
    End Sub

    Public Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
        _AESuspended = True
    End Sub

#End Region

    Private _CreateDateTime As String
    Private _CreateUser As String
    Private _CreateComputer As String
    Private _AEDateTime As String
    Private _AEUser As String
    Private _AEComputer As String
    Private _AEComment As String
    ''' <summary>
    ''' This flag is not marked NonSerialized, so a suspended state is saved and restored with the
    ''' object.
    ''' </summary>
    Private _AESuspended As Boolean = False

    Public Sub New()
        SetCreateInfo()
    End Sub

    ' The special constructor is used to deserialize values.
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Reset the field values using the GetValue method.

        Dim fieldlist() As Reflection.FieldInfo
        Dim myType As Type = Me.GetType()
        ' Returns the instance fields declared on this type, public and private, which gives the
        ' same list GetObjectData writes, so each value is read back under the name it was written
        ' with.
        fieldlist = myType.GetFields(Reflection.BindingFlags.Instance Or _
                                        Reflection.BindingFlags.Public Or _
                                        Reflection.BindingFlags.NonPublic)
        Dim i As Integer = 0
        Do While i <= fieldlist.Length - 1
            ' Use the GetValue method to get the serialized
            ' data from the info block.
            If Not fieldlist(i).IsNotSerialized Then
                ' A field missing from the stream, or a value that cannot be read as the field's
                ' type, raises an error that is ignored here. That field then keeps its default or
                ' initializer value.
                Try
                    Dim o As Object
                    o = info.GetValue(fieldlist(i).Name, fieldlist(i).FieldType)
                    ' Use the SetValue method to set the values
                    ' of deserialized fields.
                    fieldlist(i).SetValue(Me, o)
                Catch ex As Exception

                End Try
            End If
            i += 1
        Loop
    End Sub

    ''' <summary>
    ''' Writes each serializable field's current value under the field's name. Termine is stored as
    ''' an object graph, so its items must themselves be serializable.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData

        Dim fieldlist() As Reflection.FieldInfo
        Dim myType As Type = Me.GetType()
        fieldlist = myType.GetFields(Reflection.BindingFlags.Instance Or _
                                        Reflection.BindingFlags.Public Or _
                                        Reflection.BindingFlags.NonPublic)
        Dim i As Integer = 0
        Do While i <= fieldlist.Length - 1
            If Not fieldlist(i).IsNotSerialized Then
                Dim o As Object = fieldlist(i).GetValue(Me)
                info.AddValue(fieldlist(i).Name, o)
            End If
            i += 1
        Loop
    End Sub

    ''' <summary>
    ''' Called after the whole object graph is deserialized; it does no work, so all restoring
    ''' happens in the special constructor.
    ''' </summary>
    Public Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization

    End Sub

End Class
