' Shows a theme's change list in a list view, one row per entry, and lets the user empty that
' list. Each entry in the theme's AEList is a semicolon-separated string whose first field is a
' state, and the rows are rebuilt from scratch on load and after clearing. Theme must be assigned
' before the form loads, since UpdateAEList reads pTheme.AEList with no null check.
Option Strict On
Option Explicit On

Public Class FAEList

#Region "Members"

  Private pTheme As TORTERIOTheme

#End Region

#Region "Constructor"

  Public Sub New()
    MyBase.New()

    Me.InitializeComponent()

  End Sub

#End Region

#Region "Private Form Events"

  Private Sub FAEList_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    UpdateAEList()

  End Sub

#End Region

#Region "Form Events"

  ''' <summary>
  ''' Clears the view first so repeated calls never duplicate rows.
  ''' </summary>
  Public Sub UpdateAEList()

    lstAEList.Items.Clear()

    Dim Element As String, State As String
    Dim Listitem As ListViewItem
    For Each Element In pTheme.AEList
      ' The state is the text before the first semicolon, so each entry is expected to contain at
      ' least one.
      State = Element.Substring(0, Element.IndexOf(";"))
      Select Case State
        Case TORTERIOTheme.FieldStates.Added
          Listitem = Me.lstAEList.Items.Add("Hinzugefügt")
          Listitem.SubItems.Add(Element.Split(";"c)(1))
          ' For an added entry the third field is optional, so the row may have only one sub-item.
          If Element.Split(";"c).Length > 2 Then Listitem.SubItems.Add(Element.Split(";"c)(2))
        Case TORTERIOTheme.FieldStates.Deleted
          Listitem = Me.lstAEList.Items.Add("Gelöscht")
          ' A deleted entry has no new value, so the second column shows a fixed placeholder and
          ' the removed name goes in the third.
          Listitem.SubItems.Add("keiner")
          Listitem.SubItems.Add(Element.Split(";"c)(1))
        Case TORTERIOTheme.FieldStates.Renamed
          Listitem = Me.lstAEList.Items.Add("Umbenannt")
          Listitem.SubItems.Add(Element.Split(";"c)(1))
          ' A renamed entry needs three fields: for "state;A;B" the row shows A then B.
          Listitem.SubItems.Add(Element.Split(";"c)(2))
      End Select
    Next

  End Sub

  Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click

    If MsgBox("Achtung wenn Daten die noch nicht Synchoniesiert worden sind eingepielt werden, können die Änderungen nicht mehr nachvollzogen werden!" & vbCrLf & "Bereinigen Sie diese Liste nur wenn sie sicher sind das alle Daten auf dem aktuellstem Stand sind!", _
         MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, _
         "Themenfelder...") = MsgBoxResult.Yes Then _
      pTheme.AEList.Clear()
    ' Runs whether or not the user confirmed, so the view always matches the list.
    UpdateAEList()

  End Sub

  Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click

    Me.Close()

  End Sub

#End Region

#Region "Properties"

  Public Property Theme() As TORTERIOTheme
    Get
      Return pTheme
    End Get
    Set(ByVal Value As TORTERIOTheme)
      pTheme = Value
    End Set
  End Property

#End Region

End Class
