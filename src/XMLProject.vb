Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization
Imports System.Data
Imports System.Drawing
Imports System.Drawing.Design
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Collections
Imports System.Collections.Specialized
Imports Microsoft.VisualBasic
Imports TORTERIO.Utilites.M_Utilities
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.UIEditors

<Serializable()> _
Public Class XMLProject : Implements ISerializable, IDeserializationCallback, IObjectSyncInfo, IKeyValue

    Private pName As String
    Private pRootDWF As String
    Private pDescription As String
    Private pStartFolder As String
    Private pActive As Boolean
    Private pGroupName As String
    Private pReportPath As String
    Private pDataSources As ArrayList

    ''' <summary>
    ''' Tritt auf, wenn sich das aktive Projekt ändert
    ''' </summary>
    ''' <param name="sender">Es wird ausgeführt.</param>
    ''' <param name="e">Beschreibung der Parameter.</param>
    Public Delegate Sub ActiveProjectChangedHandler(ByVal sender As Object, ByVal e As ActiveProjectChangedEventArgs)


    Public Delegate Sub ProjectNameChangedHandler(ByVal sender As Object, ByVal e As ProjectNameChangedEventArgs)

    Public Shared Event ActiveProjectChanged As ActiveProjectChangedHandler

    ''' <summary>
    ''' Wird ausgelöst, wenn der Projektname geändert wird.
    ''' </summary>
    Public Shared Event ProjectNameChanged As ProjectNameChangedHandler

    <NonSerialized()> _
    Private Shared pXMLProjects As TORTERIOHashArrayList

    <NonSerialized()> _
    Private Shared pXMLProjectGroups As TORTERIOHashArrayList

    '###ISHdoc(EN)~XMLProject~XMLProjects
    '### Summary
    'A collection of all projects.
    '
    '###ISHdoc(DE)~XMLProject~XMLProjects
    '### Summary
    'Enthält eine Liste von gültigen Projekten.
    ''' <summary>
    ''' Enthält eine Liste von gültigen Projekten
    ''' </summary>
    <Browsable(False)> _
    Public Shared Property XMLProjects() As TORTERIOHashArrayList
        Get
            Return pXMLProjects
        End Get
        Set(ByVal value As TORTERIOHashArrayList)
            pXMLProjects = value
        End Set
    End Property

    '###ISHdoc(EN)~XMLProject~XMLProjectGroups
    '### Summary
    'Contains a list of all project groups.
    '
    '###ISHdoc(DE)~XMLProject~XMLProjectGroups
    '### Summary
    'Enthält eine Liste von gültigen Projektgruppen.
    ''' <summary>
    ''' Enthält eine Liste von gültigen Projektgruppen.
    ''' </summary>
    Public Shared Property XMLProjectGroups() As TORTERIOHashArrayList
        Get
            Return pXMLProjectGroups
        End Get
        Set(ByVal value As TORTERIOHashArrayList)
            pXMLProjectGroups = value
        End Set
    End Property

    '###ISHdoc(EN)~XMLProject~ActiveProject
    '### Summary
    'Returns the active project.
    '
    '###ISHdoc(DE)~XMLProject~ActiveProject
    '### Summary
    'Gibt das aktive Projekt zurück.
    ''' <summary>
    ''' Gibt das aktive Projekt zurück.
    ''' </summary>
    Public Shared ReadOnly Property ActiveProject() As XMLProject
        Get
            Return pActiveProject
        End Get
    End Property

    Private Shared pActiveProject As XMLProject

    '###ISHdoc(EN)~XMLProject~ActiveProjectGroup
    '### Summary
    'Gets or sets the active project group.
    '
    '###ISHdoc(DE)~XMLProject~ActiveProjectGroup
    '### Summary
    'Gibt die aktive Projektgruppe zurück oder setzt sie.
    ''' <summary>
    ''' Gibt die aktive Projektgruppe zurück.
    ''' </summary>
    Public Shared Property ActiveProjectGroup() As String
        Get
            If pActiveGroup Is Nothing Then
                pActiveGroup = ""
            End If
            Return pActiveGroup
        End Get
        Set(ByVal value As String)
            If Not pXMLProjectGroups Is Nothing Then
                If Not pXMLProjectGroups(value) Is Nothing Then
                    pActiveGroup = value
                    RaiseEvent ActiveProjectChanged(Nothing, New ActiveProjectChangedEventArgs(True))
                End If
            End If
        End Set
    End Property
 
    Private Shared pActiveGroup As String

    '###ISHdoc(EN)~XMLProject~ActiveProjectGroupClass
    '### Summary
    'Returns the active project group.
    '
    '###ISHdoc(DE)~XMLProject~ActiveProjectGroupClass
    '### Summary
    'Gibt die aktive Projektgruppe zurück.
    ''' <summary>
    ''' Gibt die aktive Projektgruppe zurück.
    ''' </summary>
    Public Shared ReadOnly Property ActiveProjectGroupClass() As XMLProjectGroup
        Get
            If Not pXMLProjectGroups Is Nothing Then
                Return DirectCast(pXMLProjectGroups(pActiveGroup), XMLProjectGroup)
            Else
                Return Nothing
            End If
        End Get
    End Property

    '###ISHdoc(EN)~XMLProject~AddProject(System_String)~System_Boolean
    '### Summary
    'Adds a new project.
    '
    '### Parameters
    '<table>        
    '<tr>
    '<td>Name</td>
    '<td>
    'Name of the new project.
    '</td>
    '</tr>
    '</table>
    '
    '### Return Value
    'True if the project could be added; otherwise false.
    '
    '###ISHdoc(DE)~XMLProject~AddProject(System_String)~System_Boolean
    '### Summary
    'Fügt der Liste von Projekten ein neues Projekt hinzu.
    '
    '### Parameters
    '<table>        
    '<tr>
    '<td>Name</td>
    '<td>
    'Der Name des neuen Projekts.
    '</td>
    '</tr>
    '</table>
    '
    '### Return Value
    'True wenn es Projekt hinzugefügt werden konnte; ansonsten False.
    ''' <summary>
    ''' Fügt der Liste von Projekten ein neues Projekt hinzu.
    ''' </summary>
    ''' <param name="Name">Der Name des neuen Projekts.</param>
    ''' <returns>True wenn es Projekt hinzugefügt werden konnte; ansonsten False.</returns>
    Public Shared Function AddProject(ByVal Name As String) As Boolean
        If XMLProjects Is Nothing Then
            XMLProjects = New TORTERIOHashArrayList
        End If
        If XMLProjects(Name) Is Nothing AndAlso ActiveProjectGroup.Length > 0 Then
            XMLProjects.Add(New XMLProject(Name), Name)
            DirectCast(XMLProjects(Name), XMLProject).GroupName = ActiveProjectGroup
            Return True
        End If
        Return False
    End Function

    '###ISHdoc(EN)~XMLProject~RemoveProject(System_String)~System_Boolean
    '### Summary
    'Removes the project with the given name.
    '
    '### Parameters
    '<table>        
    '<tr>
    '<td>Name</td>
    '<td>
    'Name of project to be removed.
    '</td>
    '</tr>
    '</table>
    '
    '### Return Value
    'True if the project could be removed; otherwise false.
    '
    '###ISHdoc(DE)~XMLProject~RemoveProject(System_String)~System_Boolean
    '### Summary
    'Entfernt das Projekt mit dem angegebenen Namen aus der Liste.
    '
    '### Parameters
    '<table>        
    '<tr>
    '<td>Name</td>
    '<td>
    'Der Name des zu entfernenden Objekts.
    '</td>
    '</tr>
    '</table>
    '
    '### Return Value
    'True wenn das Objekt entfernt wurde; ansonsten false.
    ''' <summary>
    ''' Entfernt das Projekt mit dem angegebenen Namen aus der Liste.
    ''' </summary>
    ''' <param name="Name">Der Name des zu entfernenden Objekts.</param>
    ''' <returns>True wenn das Objekt entfernt wurde; ansonsten false.</returns>
    Public Shared Function RemoveProject(ByVal Name As String) As Boolean
        If XMLProjects(Name) IsNot Nothing Then
            XMLProjects.Remove(Name)
            Return True
        End If
        Return False
    End Function

    '###ISHdoc(EN)~XMLProject~SaveProjects(System_String)
    '### Summary
    'Saves the projects and project groups into one file.
    '
    '### Parameters
    '<table>        
    '<tr>
    '<td>ProjectFile</td>
    '<td>
    'The project file containing all projects.
    '</td>
    '</tr>
    '</table>
    '
    '###ISHdoc(DE)~XMLProject~SaveProjects(System_String)
    '### Summary
    'Speichert die Projektgruppen und Projekte in der angegebenen Datei.
    '
    '### Parameters
    '<table>        
    '<tr>
    '<td>ProjectFile</td>
    '<td>
    'Die Datei, in welche die Information über die Projekte gespeichert werden soll.
    '</td>
    '</tr>
    '</table>
    ''' <summary>
    ''' Speichert die Projektgruppen und Projekte in der angegebenen Datei.
    ''' </summary>
    ''' <param name="ProjectFile">Die Datei, in welche die Information über die Projekte gespeichert werden soll.</param>
    Public Shared Sub SaveProjects(ByVal ProjectFile As String)
        Dim FileSer As New SoapFormatter
        Dim Folder As String = System.IO.Path.GetDirectoryName(ProjectFile)
        Try
            If Not System.IO.Directory.Exists(Folder) Then
                System.IO.Directory.CreateDirectory(Folder)
            End If

            If Not pXMLProjects Is Nothing Then 'Checkt auf doppelte Projekte!
                Dim M_Projects As New TORTERIOHashArrayList
                Dim UpperText As New StringDictionary
                For Each Project As XMLProject In pXMLProjects
                    If Not Project Is Nothing AndAlso (Not UpperText.ContainsKey(Project.Name) OrElse Not UpperText.ContainsKey(Project.Name.ToUpper)) Then
                        UpperText.Add(String.Copy(Project.Name), "")
                        M_Projects.Add(Project, Project.Name)
                    End If
                Next
                pXMLProjects = M_Projects
            End If

            If Not pXMLProjectGroups Is Nothing AndAlso pXMLProjectGroups.Count > 0 Then
                If Not pXMLProjects Is Nothing AndAlso pXMLProjects.Count > 0 Then
                    If System.IO.File.Exists(ProjectFile) Then
                        System.IO.File.Delete(ProjectFile)
                    End If
                    Using ProjectStream As New FileStream(ProjectFile, FileMode.CreateNew)
                        Dim m_Project As New ArrayList
                        m_Project.Add(pXMLProjectGroups)
                        m_Project.Add(pXMLProjects)
                        FileSer.Serialize(ProjectStream, m_Project)
                    End Using
                End If
            End If

        Catch ex As Exception
            MsgBox("Fehler beim Projektspeichern! " & ex.ToString)
        End Try
    End Sub


    '###ISHdoc(EN)~XMLProject~LoadProjects(System_String)
    '### Summary
    'Loads all projects.
    '
    '### Parameters
    '<table>        
    '<tr>
    '<td>ProjectFilePath</td>
    '<td>
    'The project file containing all projects.
    '</td>
    '</tr>
    '</table>
    '
    '###ISHdoc(DE)~XMLProject~LoadProjects(System_String)
    '### Summary
    'Lädt alle Projektgruppen und Projekte.
    '
    '### Parameters
    '<table>        
    '<tr>
    '<td>ProjectFilePath</td>
    '<td>
    'Die TORTERIO-Projekt Datei.
    '</td>
    '</tr>
    '</table>
    Public Shared Sub LoadProjects(ByVal ProjectFilePath As String)
        Dim FileSer As New SoapFormatter
        FileSer.Binder = New ProjectFileBinder
        If System.IO.File.Exists(ProjectFilePath) Then
            Try
                Using ProjectStream As New FileStream(ProjectFilePath, FileMode.Open, FileAccess.Read)
                    Dim M_Project As ArrayList
                    M_Project = DirectCast(FileSer.Deserialize(ProjectStream), ArrayList)
                    pXMLProjectGroups = DirectCast(M_Project(0), TORTERIOHashArrayList)
                    pXMLProjects = DirectCast(M_Project(1), TORTERIOHashArrayList)
                End Using
                If Not pXMLProjects Is Nothing AndAlso pXMLProjects.Count > 0 Then
                    pXMLProjects.CopyKeys()
                Else
                    Throw New Exception("Keine Projekte in der angegebenen Projektdatei gefunden!")
                End If

                If Not pXMLProjectGroups Is Nothing AndAlso pXMLProjects.Count > 0 Then
                    pXMLProjectGroups.CopyKeys()

                Else
                    Throw New Exception("Keine Projektgruppen in der angegebenen Projektdatei gefunden!")
                End If
            Catch ex As Exception
                pXMLProjects = New TORTERIOHashArrayList
                Throw New Exception("Fehler beim Projektladen" & vbCrLf & ex.Message)
            End Try

        Else
            Throw New FileNotFoundException("Projektdatei nicht gefunden!", ProjectFilePath)
        End If
    End Sub

    '###ISHdoc(EN)~XMLProject~AddProjectGroup(System_String)~System_Boolean
    '### Summary
    'Adds a new project group.
    '
    '### Parameters
    '<table>        
    '<tr>
    '<td>Name</td>
    '<td>
    'Name of the new project group.
    '</td>
    '</tr>
    '</table>
    '
    '### Return Value
    'True if the project group could be added; otherwise false.
    '
    '###ISHdoc(DE)~XMLProject~AddProjectGroup(System_String)~System_Boolean
    '### Summary
    'Fügt der Liste von Projektgruppen eine neue Projektgruppe hinzu.
    '
    '### Parameters
    '<table>        
    '<tr>
    '<td>Name</td>
    '<td>
    'Der Name der neuen Projektgruppe.
    '</td>
    '</tr>
    '</table>
    '
    '### Return Value
    'True wenn die Projektgruppe hinzugefügt werden konnte; ansonsten False.
    ''' <summary>
    ''' Fügt der Liste von Projektgruppen eine neue Projektgruppe hinzu.
    ''' </summary>
    ''' <param name="Name">Der Name der neuen Projektgruppe.</param>
    ''' <returns>True wenn die Projektgruppe hinzugefügt werden konnte; ansonsten False.</returns>
    Public Shared Function AddProjectGroup(ByVal Name As String) As Boolean
        If pXMLProjectGroups Is Nothing Then
            pXMLProjectGroups = New TORTERIOHashArrayList
        End If
        If pXMLProjects Is Nothing Then
            pXMLProjects = New TORTERIOHashArrayList
        End If

        If pXMLProjects(Name) Is Nothing AndAlso pXMLProjectGroups(Name) Is Nothing Then
            pXMLProjectGroups.Add(New XMLProjectGroup(Name), Name)
            Return True
        Else
            Return False
        End If

    End Function

    '###ISHdoc(EN)~XMLProject~RemoveProjectGroup(System_String)
    '### Summary
    'Removes the project group with the given name.
    '
    '### Parameters
    '<table>        
    '<tr>
    '<td>Name</td>
    '<td>
    'Name of project group to be removed.
    '</td>
    '</tr>
    '</table>
    '
    '###ISHdoc(DE)~XMLProject~RemoveProjectGroup(System_String)
    '### Summary
    'Entfernt die Projektgruppe mit dem angegebenen Namen aus der Liste.
    '
    '### Parameters
    '<table>
    '<tr>
    '<td>Name</td>
    '<td>
    'Der Name des zu entfernenden Objekts.
    '</td>
    '</tr>
    '</table>
    ''' <summary>
    ''' Entfernt die Projektgruppe mit dem angegebenen Namen aus der Liste.
    ''' </summary>
    ''' <param name="Name">Der Name des zu entfernenden Objekts.</param>
    Public Shared Sub RemoveProjectGroup(ByVal Name As String)
        pXMLProjectGroups.Remove(Name)
    End Sub

    '###ISHdoc(EN)~XMLProject~Name
    '### Summary
    'Gets or sets the name.
    '
    '###ISHdoc(DE)~XMLProject~Name
    '### Summary
    'Ruft den Namen ab oder legt ihn fest.
    ''' <summary>
    ''' Ruft den Namen ab oder legt ihn fest.
    ''' </summary>
    <Category("Projekteinstellungen")> <DisplayName("Projektname")> _
    Public Property Name() As String
        Get
            Return pName
        End Get
        Set(ByVal value As String)
            Dim XProjects As TORTERIOHashArrayList = XMLProjects 'Keiner hat es gesehen, aber wir greifen damit auf die Shared Eigenschaft zu..

            If XMLProjects(value) Is Nothing Then
                Dim eMsg As String = pName
                XMLProjects.ChangeKey(pName, value)
                pName = value
                SetAEInfo()
                RaiseEvent ProjectNameChanged(Me, New ProjectNameChangedEventArgs(eMsg, value, False))

            Else
                MsgBox("Projekt ist bereits vorhanden, bitte vergeben sie einen anderen Namen!", MsgBoxStyle.Exclamation, "Projektverwaltung...")
            End If
        End Set
    End Property
  
    '###ISHdoc(EN)~XMLProject~GroupName
    '### Summary
    'Gets or sets the the name of the project group the project will be added to.
    '
    '###ISHdoc(DE)~XMLProject~GroupName
    '### Summary
    'Ruft den Namen der Projektgruppe ab oder legt diesen fest.
    ''' <summary>
    ''' Ruft den Namen ab oder legt ihn fest.
    ''' </summary>
    <Category("Projekteinstellungen")> <DisplayName("Gruppenname")> <System.ComponentModel.ReadOnly(True)> _
    Public Property GroupName() As String
        Get
            Return pGroupName
        End Get
        Set(ByVal value As String)
            pGroupName = value
        End Set
    End Property

    '###ISHdoc(EN)~XMLProject~Description
    '### Summary
    'Gets or sets the project's description.
    '
    '###ISHdoc(DE)~XMLProject~Description
    '### Summary
    'Ruft die Beschreibung des Projekts ab oder legt diese fest.
    ''' <summary>
    ''' Ruft die Beschreibung des Projekts ab oder legt diese fest.
    ''' </summary>
    <Category("Projekteinstellungen"), _
    DisplayName("Beschreibung")> Public Property Description() As String
        Get
            Return pDescription
        End Get
        Set(ByVal value As String)
            SetAEInfo()
            pDescription = value
        End Set
    End Property

    '###ISHdoc(EN)~XMLProject~StartFolder
    '### Summary
    'Gets or sets the project's start folder which is used within search operations.
    '
    '###ISHdoc(DE)~XMLProject~StartFolder
    '### Summary
    'Ruft die Projektstartordner (dieser wird von Suchoperationen verwendet) ab oder legt diesen fest.
    ''' <summary>
    ''' Ruft die Projektstartordner (dieser wird von Suchoperationen verwendet) ab oder legt diesen fest.
    ''' </summary>
    <Category("Projekteinstellungen"), _
    DisplayName("Explorer Stammordner"), _
    Editor(GetType(UIFolderBrowse), GetType(UITypeEditor))> _
    Public Property StartFolder() As String
        Get
            If IO.Directory.Exists(pStartFolder) Then
                Return pStartFolder
            ElseIf Me.RootDWF IsNot Nothing AndAlso Me.RootDWF.Length > 0 Then
                ' ensure that pstartfolder is always matches the pRootDWF
                Return pRootDWF.Substring(0, pRootDWF.LastIndexOf("\") + 1)
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            SetAEInfo()
            pStartFolder = value
        End Set
    End Property

    '###ISHdoc(EN)~XMLProject~RootDWF
    '### Summary
    'Gets or sets the project's root DWF file which can be set to useful default values associated to his document.
    '
    '###ISHdoc(DE)~XMLProject~RootDWF
    '### Summary
    'Ruft die DWF die das Projekt aufmacht (diese beschreibt welche Makros standardmäßig aktiviert sind etc.) ab oder legt diese fest.
    ''' <summary>
    ''' Ruft die DWF die das Projekt aufmacht (diese beschreibt welche Makros standardmäßig aktiviert sind etc.) ab oder legt diese fest.
    ''' </summary>
    <Category("Projekteinstellungen"), _
    DisplayName("Projektstammplan"), _
    Editor(GetType(UIFileBrowse), GetType(UITypeEditor))> _
    Public Property RootDWF() As String
        Get
            Return pRootDWF
        End Get
        Set(ByVal value As String)
            SetAEInfo()
            pRootDWF = value
            pStartFolder = pRootDWF.Substring(0, pRootDWF.LastIndexOf("\") + 1)
        End Set
    End Property

    '###ISHdoc(EN)~XMLProject~ReportPath
    '### Summary
    'Gets or sets the project's report path used to save generated reports.
    '
    '###ISHdoc(DE)~XMLProject~ReportPath
    '### Summary
    'Ruft den Reportverzeichnis ab oder legt diesen fest.
    ''' <summary>
    '''  Ruft den Reportverzeichnis ab oder legt diesen fest.
    ''' </summary>
    <Category("Projekteinstellungen"), _
    DisplayName("Berichtstammordner"), _
    Editor(GetType(UIFolderBrowse), GetType(UITypeEditor))> _
    Public Property ReportPath() As String
        Get
            Return pReportPath
        End Get
        Set(ByVal value As String)
            pReportPath = value

        End Set
    End Property

    ''' <summary>
    ''' Ruft den Projektstammpfad ab.
    ''' </summary>
    <Category("Projekteinstellungen"), _
    DisplayName("Projektstammpfad")> _
    Public ReadOnly Property RootDWFPath() As String
        Get
            If pRootDWF IsNot Nothing AndAlso pRootDWF.Length > 0 Then
                Return pRootDWF.Substring(0, pRootDWF.LastIndexOf("\") + 1)
            Else
                Return ""
            End If
        End Get
    End Property

    '###ISHdoc(EN)~XMLProject~PCreateDate
    '### Summary
    'Gets the project's creation date.
    '
    '###ISHdoc(DE)~XMLProject~PCreateDate
    '### Summary
    'Gibt das Datum der Erstellung dieses Projekts zurück.
    ''' <summary>
    ''' Gibt das Datum der Erstellung dieses Projekts zurück.
    ''' </summary>
    <Category("Projekteinstellungen"), _
    DisplayName("Erstellungsdatum")> Public ReadOnly Property PCreateDate() As String
        Get
            Dim m_PCreateDate As String
            If Not _CreateDateTime Is Nothing Then
                Try
                    Dim m_RawDate As String = _CreateDateTime
                    m_PCreateDate = m_RawDate.Substring(8, 2) & ":" & m_RawDate.Substring(10, 2) & ":" & m_RawDate.Substring(12, 2)
                    m_PCreateDate = m_PCreateDate & " - " & m_RawDate.Substring(6, 2) & "." & m_RawDate.Substring(4, 2) & "." & m_RawDate.Substring(0, 4)
                    Return m_PCreateDate
                Catch ex As Exception
                    Return "Fehler beim auslesen!"
                End Try
            Else
                Return "Kein Datum gesetzt!"
            End If
        End Get
    End Property

    '###ISHdoc(EN)~XMLProject~PCreateUser
    '### Summary
    'Gets the project's creation user.
    '
    '###ISHdoc(DE)~XMLProject~PCreateUser
    '### Summary
    'Gibt den Benutzer der das Projekt erstellt hat zurück.
    ''' <summary>
    ''' Gibt den Benutzer der das Projekt erstellt hat zurück.
    ''' </summary>
    <Category("Projekteinstellungen"), _
        DisplayName("Erstellungsbenutzer")> Public ReadOnly Property PCreateUser() As String
        Get
            If Not _CreateUser Is Nothing Then
                Return _CreateUser
            Else
                Return "Kein Benutzer gesetzt!"
            End If
        End Get
    End Property

    '###ISHdoc(EN)~XMLProject~Active
    '### Summary
    'Gets or sets whether the project is active or inactive.
    '
    '###ISHdoc(DE)~XMLProject~Active
    '### Summary
    'Ruft ab ob ein Projekt aktiv (also als aktuelles Projekt) ist oder legt diesen Wert fest.
    ''' <summary>
    ''' Ruft ab ob ein Projekt aktiv (also als aktuelles Projekt) ist oder legt diesen Wert fest.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property Active() As Boolean 'True für das aktuelle Projekt (nur 1 Projekt darf Active sein).
        Get
            Return pActive
        End Get
        Set(ByVal value As Boolean)
            If Not value = pActive Then
                SetAEInfo()
                If value = True Then
                    For Each Project As XMLProject In XMLProjects
                        If Not Project Is Nothing AndAlso Not Project.Name = pName Then
                            Project.Active = False
                        End If
                    Next
                    pActiveProject = Me
                    RaiseEvent ActiveProjectChanged(Me, New ActiveProjectChangedEventArgs(False))
                End If
                pActive = value
            End If
        End Set
    End Property


    '###ISHdoc(EN)~XMLProject~IsValid
    '### Summary
    'Indicates whether the project is valid.
    '
    '###ISHdoc(DE)~XMLProject~IsValid
    '### Summary
    'Gibt an ob das Projekt gültig ist.
    ''' <summary>
    ''' Gibt an ob das Projekt gültig ist.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property IsValid() As Boolean
        Get
            If IO.File.Exists(pRootDWF) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    '###ISHdoc(EN)~XMLProject~DataSources
    '### Summary
    'Gets or sets the data sources.
    '
    '###ISHdoc(DE)~XMLProject~DataSources
    '### Summary
    'Ruft die Datenquellen ab oder legt sie fest.
    ''' <summary>
    ''' Ruft die Datenquellen ab oder legt sie fest.
    ''' </summary>
    <Browsable(False)> _
    Public Property DataSources() As ArrayList
        Get
            Return pDataSources
        End Get
        Set(ByVal value As ArrayList)
            pDataSources = value
        End Set
    End Property


    ''' <summary>
    ''' Property zur Verwaltung von Datenquellen
    ''' </summary>
    <Category("Datenquellen"), _
       Editor(GetType(TORTERIODataSourceEditor), GetType(System.Drawing.Design.UITypeEditor)), _
       DisplayName("Datenquellen")> _
    Public Property DataSourcesEditor() As String
        Get
            Return "Datenquellen verwalten..."
        End Get
        Set(ByVal value As String)
        End Set
    End Property


    ''' <summary>
    ''' Gibt die Standarddatenquelle für aktive Verweise zurück.
    ''' </summary>
    Public ReadOnly Property DefaultDataSource() As TORTERIODataSource
        Get
            If Not pDataSources Is Nothing AndAlso pDataSources.Count > 0 Then
                Return DirectCast(pDataSources(0), TORTERIODataSource)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gibt die gesuchte Datenquelle zurück
    ''' </summary>
    ''' <param name="Name">Name der Datenquelle, nach der gesucht wird.</param>
    Public Function GetDataSource(ByVal Name As String) As TORTERIODataSource
        If Not pDataSources Is Nothing Then
            For Each cData As TORTERIODataSource In pDataSources
                If cData.Name.ToLower = Name.ToLower Then
                    Return cData
                End If
            Next
            Return Nothing
        Else
            Return Nothing
        End If
    End Function

    Public Sub New(ByVal Name As String)
        pName = Name
        SetCreateInfo()
    End Sub

#Region "AE Information"

    Dim _CreateDateTime As String
    Dim _CreateUser As String
    Dim _CreateComputer As String

    Dim _AEDateTime As String
    Dim _AEUser As String
    Dim _AEComputer As String
    Dim _AEComment As String

    Private _AESuspended As Boolean = False

#End Region

#Region "IObjectSyncInfo"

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

    'Methode um Infos über den Akt. Benutzer, Computer und Zeitpunkt des Auftretens der Änderung zu setzten
    Public Overloads Sub SetAEInfo() Implements IObjectSyncInfo.SetAEInfo
        If Not _AESuspended Then
            _AEDateTime = Format(Now, "yyyyMMddHHmmss")
            _AEUser = My.User.Name
            _AEComputer = My.Computer.Name
        End If
    End Sub

    'Methode um Infos über Benutzer, Computer und Zeitpunkt des Erstellens abzuspeichern
    Public Overloads Sub SetCreateInfo() Implements IObjectSyncInfo.SetCreateInfo
        _CreateDateTime = Format(Now, "yyyyMMddHHmmss")
        _CreateUser = My.User.Name
        _CreateComputer = My.Computer.Name
        SetAEInfo()
    End Sub

    'Methode um einen Veränderungskommentar abzuspeichern
    Public Sub SetAEComment(ByVal Comment As String) Implements IObjectSyncInfo.SetAEComment
        _AEComment = Comment
    End Sub

    'Methoden um die AE zu unterdrücken
    Public Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE
        _AESuspended = False
    End Sub

    Public Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
        _AESuspended = True
    End Sub

#End Region


#Region "Serialisierung"

    ''' <summary>
    ''' Löst beim Laden einer Projektdatei nur die Typen auf, die SaveProjects schreibt: die Listen, Projektgruppen,
    ''' Projekte, ihre Datenquellen und die Ausnahme, die eine Datenquelle als LastError hält. Jeder andere Typ wird abgewiesen.
    ''' </summary>
    Private Class ProjectFileBinder
        Inherits SerializationBinder

        Private Shared ReadOnly pTypes() As Type = {GetType(ArrayList), GetType(Hashtable), GetType(TORTERIOHashArrayList), GetType(XMLProjectGroup), GetType(XMLProject), _
            GetType(ProjectLoadState), GetType(ProjectLoadStateErrDesc), GetType(TORTERIOSqlServerDS), GetType(TORTERIOAccessDS), GetType(String), GetType(Object()), GetType(Byte()), _
            GetType(Guid), GetType(Data.SqlClient.SqlErrorCollection), GetType(Data.SqlClient.SqlError), New Exception().Data.GetType, GetType(Exception).Assembly.GetType("System.Collections.ListDictionaryInternal+DictionaryNode")}

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim t As Type = Type.GetType(typeName & ", " & assemblyName, False)
            If t IsNot Nothing AndAlso (Array.IndexOf(pTypes, t) >= 0 OrElse GetType(Exception).IsAssignableFrom(t)) Then Return t
            Throw New SerializationException("Der Typ " & typeName & " gehört nicht in eine Projektdatei.")
        End Function
    End Class

    Public Sub New( _
       ByVal info As SerializationInfo, _
       ByVal context As StreamingContext)

        Dim fields() As System.Reflection.FieldInfo
        Dim oType As Type = Me.GetType()
        fields = oType.GetFields(System.Reflection.BindingFlags.Instance _
        Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
        Dim i As Integer
        For i = 0 To fields.Length - 1
            Try

                Dim m_Type As Type = fields(i).FieldType

                If m_Type IsNot GetType(ActiveProjectChangedHandler) AndAlso _
                        m_Type IsNot GetType(ProjectNameChangedHandler) Then

                    Dim nItm As Object = info.GetValue(fields(i).Name, _
                            fields(i).FieldType)
                    fields(i).SetValue(Me, nItm)
                End If

            Catch ex As Exception

            End Try

        Next
    End Sub


    ''' <summary>
    ''' Für die serialisierung des Objekts
    ''' </summary>
    Public Overloads Sub GetObjectData( _
         ByVal info As SerializationInfo, _
         ByVal context As StreamingContext) _
         Implements ISerializable.GetObjectData

        Dim fields() As System.Reflection.FieldInfo
        Dim oType As Type = Me.GetType()
        fields = oType.GetFields(System.Reflection.BindingFlags.Instance _
             Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
        Dim i As Integer
        For i = 0 To fields.Length - 1
            If Not fields(i).IsNotSerialized Then
                Dim m_Type As Type = fields(i).FieldType
                If m_Type IsNot GetType(ActiveProjectChangedHandler) AndAlso _
                        m_Type IsNot GetType(ProjectNameChangedHandler) Then

                    Dim nItm As Object = fields(i).GetValue(Me)
                    info.AddValue(fields(i).Name, nItm)
                End If
            End If
        Next
    End Sub

    Public Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
        If pActive Then
            pActiveProject = Me
            pActiveGroup = pGroupName
        End If
    End Sub

#End Region

#Region "IKeyValue"

    '###ISHdoc(EN)~XMLProject~GetKey
    '### Summary
    'Get the key of the object.
    ''' <summary>
    ''' Get the key of the object.
    ''' </summary>
    ''' <returns>The keyvalue-object associated.</returns>
    Public Overloads Function GetKey() As Object Implements IKeyValue.GetKey
        Return pName
    End Function

#End Region

End Class


<Serializable()> _
Public Class XMLProjectGroup : Implements IKeyValue
    Private pGroupName As String

    ''' <summary>
    ''' Tritt auf, wenn sich das aktive Projekt ändert
    ''' </summary>
    ''' <param name="sender">Es wird ausgeführt.</param>
    ''' <param name="e">Beschreibung der Parameter.</param>
    Public Delegate Sub ActiveProjectChangedHandler(ByVal sender As Object, ByVal e As ActiveProjectChangedEventArgs)

    Public Delegate Sub ProjectNameChangedHandler(ByVal sender As Object, ByVal e As ProjectNameChangedEventArgs)

    ''' <summary>
    ''' Wird ausggelöst, wenn der Gruppenname geändert wird
    ''' </summary>
    Public Shared Event ProjectNameChanged As ProjectNameChangedHandler

    Private pLoadState As ProjectLoadState
    Private pErrState As ProjectLoadStateErrDesc

    '###ISHdoc(EN)~XMLProjectGroup~GroupName
    '### Summary
    'Gets or sets the group name.
    '
    '###ISHdoc(DE)~XMLProjectGroup~GroupName
    '### Summary
    'Ruft den Gruppennamen ab oder legt ihn fest.
    ''' <summary>
    ''' Ruft den Namen ab oder legt ihn fest.
    ''' </summary>
    <Category("Eigenschaften")> _
    <DisplayName("Gruppenname")> _
    Public Property GroupName() As String
        Get
            Return pGroupName
        End Get
        Set(ByVal value As String)
            Dim m_Name As String = pGroupName

            If Not CheckString(value) Then
                MsgBox("Der angegebene Name ist ungültig, bitte verwenden sie nur diese Zeichen: ""a-z"",""A-Z"",""0-9"" und ""_"" und beachten Sie das der Name nicht mit einer Ziffer beginnen darf!", MsgBoxStyle.Critical, "Namensprüfung...")
                Exit Property
            End If

            If Not XMLProject.XMLProjects Is Nothing Then
                For Each mProject As XMLProject In XMLProject.XMLProjects
                    If mProject.GroupName = m_Name Then
                        mProject.GroupName = value
                    End If
                Next
            End If
            Me.pGroupName = value

            XMLProject.XMLProjectGroups.ChangeKey(m_Name, value)
            If XMLProject.ActiveProjectGroup = m_Name Then XMLProject.ActiveProjectGroup = value
            RaiseEvent ProjectNameChanged(Me, New ProjectNameChangedEventArgs(m_Name, value, True))
        End Set
    End Property

    ''' <summary>
    ''' Gibt den Status des Ladens zurück
    ''' </summary>
    <Browsable(False)> _
    Public Property LoadState() As ProjectLoadState
        Get
            Return pLoadState
        End Get
        Set(ByVal value As ProjectLoadState)
            pLoadState = value
        End Set
    End Property

    ''' <summary>
    ''' Ruft absolueten Fehler ab
    ''' </summary>
    <Browsable(False)> _
    Public Property ErrState() As ProjectLoadStateErrDesc 'Speichert den absolueten Fehler
        Get
            Return pErrState
        End Get
        Set(ByVal value As ProjectLoadStateErrDesc)
            pErrState = value
        End Set
    End Property

    ''' <summary>
    ''' Ruft alle Projekte dieser Gruppe ab
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property Projects() As Collections.Specialized.StringCollection
        Get
            Dim m_project As Collections.Specialized.StringCollection = Nothing
            If Not XMLProject.XMLProjects Is Nothing Then
                For Each mProject As XMLProject In XMLProject.XMLProjects
                    If mProject.GroupName = pGroupName Then
                        If m_project Is Nothing Then
                            m_project = New Collections.Specialized.StringCollection
                        End If
                        m_project.Add(mProject.Name)
                    End If
                Next
            End If
            Return m_project
        End Get
    End Property

    Public Sub New(ByVal GroupName As String)
        pGroupName = GroupName
    End Sub

    Public Sub New()

    End Sub

#Region "IKeyValue"

    '###ISHdoc(EN)~XMLProjectGroup~GetKey
    '### Summary
    'Get the key of the object.
    ''' <summary>
    ''' Get the key of the object.
    ''' </summary>
    ''' <returns>The keyvalue-object associated.</returns>
    Public Overloads Function GetKey() As Object Implements IKeyValue.GetKey
        Return pGroupName
    End Function

#End Region

End Class

Public Class ProjectNameChangedEventArgs : Inherits EventArgs

    Private pOldName As String
    Private pNewName As String
    Private pGroup As Boolean

    '###ISHdoc(EN)~XMLEventArgs~OldName
    '### Summary
    'Gets or sets the old name.
    '
    '###ISHdoc(DE)~XMLEventArgs~OldName
    '### Summary
    'Ruft den alten Namen ab oder legt ihn fest.
    ''' <summary>
    ''' Ruft den alten Namen ab oder legt ihn fest.
    ''' </summary>
    Public Property OldName() As String
        Get
            Return pOldName
        End Get
        Set(ByVal value As String)
            pOldName = value
        End Set
    End Property

    '###ISHdoc(EN)~XMLEventArgs~NewName
    '### Summary
    'Gets or sets the new name.
    '
    '###ISHdoc(DE)~XMLEventArgs~NewName
    '### Summary
    'Ruft den neuen Namen ab oder legt ihn fest.
    ''' <summary>
    ''' Ruft den neuen Namen ab oder legt ihn fest.
    ''' </summary>
    Public Property NewName() As String
        Get
            Return pNewName
        End Get
        Set(ByVal value As String)
            pNewName = value
        End Set
    End Property


    '###ISHdoc(EN)~XMLEventArgs~IsGroup
    '### Summary
    'Gets or sets whether it is a project group.
    '
    '###ISHdoc(DE)~XMLEventArgs~IsGroup
    '### Summary
    'Ruft ab oder legt fest, ob es sich um eine Projektgruppe handelt.
    ''' <summary>
    ''' Ruft ab oder legt fest, ob es sich um eine Projektgruppe handelt.
    ''' </summary>
    Public Property IsGroup() As Boolean
        Get
            Return pGroup
        End Get
        Set(ByVal value As Boolean)
            pGroup = value
        End Set
    End Property

    '###ISHdoc(EN)~XMLEventArgs~New(System_String,System_String)
    '### Summary
    'Initializes a new instance of the XMLEventArgs class.
    '
    '### Parameters
    '<table>
    '<tr>
    '<td>OldName</td>
    '<td>
    'Name of the old document.
    '</td>
    '</tr>
    '<tr>
    '<td>NewName</td>
    '<td>
    'Name of the new document.
    '</td>
    '</tr>
    '</table>
    '
    '###ISHdoc(DE)~XMLEventArgs~New(System_String,System_String)
    '### Summary
    'Initialisiert eine neue Instanz der XMLEventArgs-Klasse.
    '
    '### Parameters
    '<table>
    '<tr>
    '<td>OldName</td>
    '<td>
    'Name des alten Dokuments.
    '</td>
    '</tr>
    '<tr>
    '<td>NewName</td>
    '<td>
    'Name des neuen Dokuments.
    '</td>
    '</tr>
    '</table>
    ''' <summary>
    ''' Initialisiert eine neue Instanz der <see cref="ProjectNameChangedEventArgs" /> Klasse.
    ''' </summary>
    ''' <param name="OldName">Der alte Name</param>
    ''' <param name="NewName">Der neue Name</param>
    ''' <param name="IsGroup">Gibt an ob es sich um ein Projekt oder eine Projektgruppe handelt</param>
    Public Sub New(ByVal OldName As String, ByVal NewName As String, ByVal IsGroup As Boolean)
        Me.pNewName = NewName
        Me.pOldName = OldName
        Me.pGroup = IsGroup
    End Sub

End Class

Public Class ActiveProjectChangedEventArgs : Inherits EventArgs

    Private pIsGroup As Boolean

    ''' <summary>
    ''' Gibt an ob das Ereignis von einer Projektgruppe ausgelöst wurde.
    ''' </summary>
    Public Property IsGroup() As Boolean
        Get
            Return pIsGroup
        End Get
        Set(ByVal value As Boolean)
            pIsGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Initialisiert eine neue Instanz der <see cref="ActiveProjectChangedEventArgs" /> Klasse.
    ''' </summary>
    ''' <param name="IsGroup">Gibt an ob das Ereignis von einer Projektgruppe ausgelöst wurde</param>
    Public Sub New(ByVal IsGroup As Boolean)
        pIsGroup = IsGroup
    End Sub

End Class
