Imports System.Runtime.Serialization

''' <summary> 
''' Objekt für unified Einsatzterminverwaltung 
''' </summary> 
<Serializable()> Public Class TORTERIOTermin
    Implements IObjectSyncInfo
    Implements ISerializable
    Implements IDeserializationCallback

    ''' <summary>
    ''' Creation and last-change stamps are strings in the yyyyMMddHHmmss layout, so
    ''' TORTERIODate2VBDate can turn them back into a Date.
    ''' </summary>
    Private _CreateDateTime As String
    Private _CreateUser As String
    Private _CreateComputer As String
    Private _AEDateTime As String
    Private _AEUser As String
    Private _AEComputer As String
    Private _AEComment As String
    Private _AESuspended As Boolean

    ''' <summary>
    ''' Methode zum unterdrücken der letzten Änderungsinfos
    ''' </summary>
    ''' <remarks>
    ''' Wird beim zusammenstellen des Terminkalenders aufgerufen, um die eigentlichen Daten vor Änderung zu schützen
    ''' </remarks>
    Public Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
        ' While this flag is set, SetAEInfo does nothing, so setters called while the appointment
        ' calendar is assembled leave the last editor, computer and time unchanged.
        _AESuspended = True
    End Sub
    ''' <summary>
    ''' Methode um die letzten Änderungsinfos wieder einzuschalten
    ''' </summary>
    ''' <remarks>
    ''' Wird beim zusammenstellen des Terminkalenders aufgerufen, um die eigentlichen Daten vor Änderung zu schützen
    ''' </remarks>
    Public Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE
        _AESuspended = False
    End Sub

    ''' <summary>
    ''' setzt die Informationen zum letzten Änderer fürs Objekt
    ''' </summary>
    Public Sub SetAEInfo() Implements IObjectSyncInfo.SetAEInfo
        ' Every tracked property setter calls this before storing, even when the value does not
        ' change. When suspended, the previous AE values stay.
        If Not _AESuspended Then
            ' Gives a 14-character stamp with the four-digit year first. This is the layout
            ' TORTERIODate2VBDate slices.
            _AEDateTime = Format(Now, "yyyyMMddHHmmss")
            _AEUser = My.User.Name
            _AEComputer = My.Computer.Name
        End If
    End Sub
    ''' <summary>
    ''' setzt die Info zum Ersteller des Objekts
    ''' </summary>
    Public Sub SetCreateInfo() Implements IObjectSyncInfo.SetCreateInfo
        ' Only the two ordinary constructors call this. The deserialization constructor does not,
        ' so stored creation data survives loading.
        _CreateDateTime = Format(Now, "yyyyMMddHHmmss")
        _CreateUser = My.User.Name
        _CreateComputer = My.Computer.Name
    End Sub
    Public Property CreateDateTime() As String Implements IObjectSyncInfo.CreateDateTime
        Get
            Return _CreateDateTime
        End Get
        Set(ByVal Value As String)
            _CreateDateTime = Value
        End Set
    End Property
    Public Property CreateUser() As String Implements IObjectSyncInfo.CreateUser
        Get
            Return _CreateUser
        End Get
        Set(ByVal Value As String)
            _CreateUser = Value
        End Set
    End Property
    Public Property CreateComputer() As String Implements IObjectSyncInfo.CreateComputer
        Get
            Return _CreateComputer
        End Get
        Set(ByVal Value As String)
            _CreateComputer = Value
        End Set
    End Property
    Public Property AEDateTime() As String Implements IObjectSyncInfo.AEDateTime
        Get
            Return _AEDateTime
        End Get
        Set(ByVal Value As String)
            _AEDateTime = Value
        End Set
    End Property
    Public Property AEUser() As String Implements IObjectSyncInfo.AEUser
        Get
            Return _AEUser
        End Get
        Set(ByVal Value As String)
            _AEUser = Value
        End Set
    End Property
    Public Property AEComputer() As String Implements IObjectSyncInfo.AEComputer
        Get
            Return _AEComputer
        End Get
        Set(ByVal Value As String)
            _AEComputer = Value
        End Set
    End Property
    Public Property AEComment() As String Implements IObjectSyncInfo.AEComment
        Get
            Return _AEComment
        End Get
        Set(ByVal Value As String)
            _AEComment = Value
        End Set
    End Property
    Public Sub SetAEComment(ByVal Comment As String) Implements IObjectSyncInfo.SetAEComment
        _AEComment = Comment
    End Sub


    Private pDate As String
    Private pType As String
    Private pName As String
    Private pBemerkung As String
    ''' <summary>
    ''' Also the fallback after deserialization: if the stored data has no pPriority entry, the
    ''' value stays 50, not 0.
    ''' </summary>
    Private pPriority As Integer = 50
    Private pErinnerungsDatum As String
    Private pOrt As String
    Private pParFilename As String
    Private pPArObject As String
    Private pParLink As String


    ''' <summary>
    ''' The Par* setters do not call SetAEInfo, so changing them never updates the last-change info.
    ''' </summary>
    Public Property ParFilename() As String
        Get
            Return pParFilename
        End Get
        Set(ByVal Value As String)
            pParFilename = Value
        End Set
    End Property
    Public Property ParObject() As String
        Get
            Return pPArObject
        End Get
        Set(ByVal Value As String)
            pPArObject = Value
        End Set
    End Property
    Public Property ParLink() As String
        Get
            Return pParLink
        End Get
        Set(ByVal Value As String)
            pParLink = Value
        End Set
    End Property

    Public Property Datum() As String
        Get
            Return pDate
        End Get
        Set(ByVal Value As String)
            ' The stamp is taken before the value is stored, for every tracked setter below.
            SetAEInfo()
            pDate = Value
        End Set
    End Property
    Public Property Ort() As String
        Get
            Return pOrt
        End Get
        Set(ByVal Value As String)
            SetAEInfo()
            pOrt = Value
        End Set
    End Property
    Public Property Type() As String
        Get
            Return pType
        End Get
        Set(ByVal Value As String)
            SetAEInfo()
            pType = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return pName
        End Get
        Set(ByVal Value As String)
            SetAEInfo()
            pName = Value
        End Set
    End Property

    Public Property Bemerkung() As String
        Get
            Return pBemerkung
        End Get
        Set(ByVal Value As String)
            SetAEInfo()
            pBemerkung = Value
        End Set
    End Property
    Public Property Priority() As Integer
        Get
            Return pPriority
        End Get
        Set(ByVal Value As Integer)
            SetAEInfo()
            pPriority = Value
        End Set
    End Property
    Public Property Erinnerungsdatum() As String
        Get
            Return pErinnerungsDatum
        End Get
        Set(ByVal Value As String)
            SetAEInfo()
            pErinnerungsDatum = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the constructor that shows FTermin sets this. After New(Name), it stays at
    ''' DialogResult.None.
    ''' </summary>
    Private tResult As Windows.Forms.DialogResult
    Public ReadOnly Property CreateDialogResult() As System.Windows.Forms.DialogResult
        Get
            Return tResult
        End Get
    End Property

    Sub New(ByVal Name As String)
        SetCreateInfo()
        pName = Name
    End Sub

    Sub New(ByVal Termine As Microsoft.VisualBasic.Collection)
        SetCreateInfo()
        ' A modal dialog runs inside the constructor. The form gets this instance before the
        ' constructor returns and fills it. Callers read CreateDialogResult to see whether it was
        ' confirmed.
        Dim frm As FTermin = New FTermin(Termine)
        frm.Termin = Me
        tResult = frm.ShowDialog
        frm.Dispose()
    End Sub

    ''' <summary> 
    ''' Konvertiert einen "TORTERIO-Zeitstring" (yyyymmddhhmmss) in eine AD-Date-Variable 
    ''' </summary> 
    Public Shared Function TORTERIODate2VBDate(ByVal TORTERIODate As String) As Date
        Try
            ' The input needs at least 14 characters: 0-7 are the date and 8-13 the time. They are
            ' rebuilt as "yyyy.MM.dd hh:mm:ss" and parsed by CDate with the current culture.
            Dim dStr As String = TORTERIODate.Substring(0, 8)
            Dim tStr As String = TORTERIODate.Substring(8, 6)
            Dim vbD As String = dStr.Substring(0, 4) + "." + dStr.Substring(4, 2) + "." + dStr.Substring(6, 2) + " " + _
                                  tStr.Substring(0, 2) + ":" + tStr.Substring(2, 2) + ":" + tStr.Substring(4, 2)
            Return CDate(vbD)
        Catch ex As Exception
            ' Short, Nothing or unparsable input ends here. Nothing as a Date is Date.MinValue,
            ' not a null reference.
            Return Nothing
        End Try
    End Function

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Every instance field, private ones included, is read back by its field name. This must
        ' stay in step with GetObjectData: renaming a field drops its stored value on load.
        Dim Typ As Type = Me.GetType
        Dim felder As System.Reflection.FieldInfo() = Typ.GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
        For i = 0 To felder.Length - 1
            ' nur serialisierbare Felder übernehmen ' alles was "[NonSerialized()]" markiert ist, automatisch nicht.
            If felder(i).IsNotSerialized = False Then
                Try     ' die gespeicherten Infos laden .... 
                    ' A name missing from the stored data throws, and the catch ignores it. The
                    ' field keeps its initializer value or the CLR default.
                    Dim val As Object = info.GetValue(felder(i).Name, felder(i).FieldType)
                    ' ... und im aktuellen objekt übernehmen
                    felder(i).SetValue(Me, val)
                Catch ex As Exception
                    ' Exceptions müssen wir hier nicht besonders handeln,
                    ' wenn ein Feld nicht geladen werden kann ist es nicht angelegt ,
                    ' behalten wir also den default der CLR - zB: Nothing bei Strigns , 0 bei Zahlen, Nothing bei Arrays
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Field names are written as keys, so renaming or removing a field changes what older data can
    ''' restore. tResult is stored as well.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Dim Typ As Type = Me.GetType
        Dim felder As System.Reflection.FieldInfo() = Typ.GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
        For i = 0 To felder.Length - 1
            ' nur serialisierbare Felder übernehmen ' alles was "[NonSerialized()]" markiert ist, automatisch nicht.
            If felder(i).IsNotSerialized = False Then
                ' Werte in Info ablegen  um im Deserialisierungskonstruktor laden zu können....
                Dim val As Object = felder(i).GetValue(Me)
                ' Fields that are Nothing are added too, so they load back as Nothing.
                info.AddValue(felder(i).Name, val)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Empty: nothing is recomputed after deserialization.
    ''' </summary>
    Public Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
    End Sub
End Class
