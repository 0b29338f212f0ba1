Imports System.IO

''' <summary>Projects and project groups (XMLProject) as a host program manages, saves and loads them.</summary>
Public Class ProjectTests : Implements IDisposable
    ''' <summary>
    ''' The folder name is unique, so tests never share a projects file. The file exists only after
    ''' SaveProjects, which is why Dispose checks for it first.
    ''' </summary>
    Private ReadOnly ProjectFile As String = Path.Combine(Path.GetTempPath(), "prj" & Guid.NewGuid().ToString("N"), "Projekte.xml")

    Public Sub Dispose() Implements IDisposable.Dispose
        If File.Exists(ProjectFile) Then Directory.Delete(Path.GetDirectoryName(ProjectFile), True)
    End Sub

    Private Shared Function Prj(name As String) As XMLProject
        ' Looking up a name with no project returns Nothing, which the rename test relies on.
        Return DirectCast(XMLProject.XMLProjects(name), XMLProject)
    End Function

    Private Shared Function Grp(name As String) As XMLProjectGroup
        Return DirectCast(XMLProject.XMLProjectGroups(name), XMLProjectGroup)
    End Function

    ''' <summary>Fresh lists: group Nord with Halle and Turm, group Sued (active) with Bad.</summary>
    Private Shared Sub NewProjects()
        ' Setting the lists to Nothing and then adding works, so the lists are recreated on
        ' demand.
        XMLProject.XMLProjects = Nothing
        XMLProject.XMLProjectGroups = Nothing
        Assert.True(XMLProject.AddProjectGroup("Nord"))
        Assert.True(XMLProject.AddProjectGroup("Sued"))
        XMLProject.ActiveProjectGroup = "Nord"
        Assert.True(XMLProject.AddProject("Halle"))
        Assert.True(XMLProject.AddProject("Turm"))
        XMLProject.ActiveProjectGroup = "Sued"
        Assert.True(XMLProject.AddProject("Bad"))
    End Sub

    ''' <summary>Saves the projects and loads them back into a state as fresh as a new process's.</summary>
    Private Sub SaveAndLoad()
        XMLProject.SaveProjects(ProjectFile)
        XMLProject.XMLProjects = Nothing
        XMLProject.XMLProjectGroups = Nothing
        For Each f As String In {"pActiveProject", "pActiveGroup"}
            ' The private shared active-project and active-group fields are reset, so that only
            ' LoadProjects can restore the active state.
            GetType(XMLProject).GetField(f, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
        XMLProject.LoadProjects(ProjectFile)
    End Sub

    <Fact> Public Sub GroupsAndProjectsAreAddedRenamedActivatedAndRemoved()
        NewProjects()
        Assert.Equal("Sued", XMLProject.ActiveProjectGroupClass.GroupName)
        Assert.False(XMLProject.AddProjectGroup("Nord"))
        ' A group may not take a name already used by a project.
        Assert.False(XMLProject.AddProjectGroup("Halle"))
        Assert.False(XMLProject.AddProject("Halle"))

        Dim halle As XMLProject = Prj("Halle")
        ' Renaming re-keys the project: the old name finds nothing and the new name finds the same
        ' object.
        halle.Name = "Werkhalle"
        Assert.Null(Prj("Halle"))
        Assert.Same(halle, Prj("Werkhalle"))
        Grp("Nord").GroupName = "Nordost"
        Assert.Null(Grp("Nord"))
        Assert.Equal({"Werkhalle", "Turm"}, Grp("Nordost").Projects.Cast(Of String))
        Assert.Equal("Sued", Prj("Bad").GroupName)
        ' Sauna is added after the rename, and its group name shows that new projects go into the
        ' renamed active group.
        Grp("Sued").GroupName = "Sued2" ' the active group
        Assert.True(XMLProject.AddProject("Sauna"))
        Assert.Equal("Sued2", Prj("Sauna").GroupName)

        halle.Active = True
        Prj("Turm").Active = True
        ' Activating Turm deactivates Halle, so only one project is active at a time.
        Assert.False(halle.Active)
        Assert.Same(Prj("Turm"), XMLProject.ActiveProject)

        Assert.True(XMLProject.RemoveProject("Turm"))
        Assert.False(XMLProject.RemoveProject("Turm"))
        ' Removing the group keeps its projects Bad and Sauna in the project list.
        XMLProject.RemoveProjectGroup("Sued2")
        Assert.Equal({"Nordost"}, XMLProject.XMLProjectGroups.Cast(Of XMLProjectGroup).Select(Function(g) g.GroupName))
        Assert.Equal({"Werkhalle", "Bad", "Sauna"}, XMLProject.XMLProjects.Cast(Of XMLProject).Select(Function(p) p.Name))
    End Sub

    <Fact> Public Sub TakenOrInvalidNamesAreRefusedWithAMessage()
        NewProjects()
        Dim shown As New List(Of String)
        WithDialogs(Sub()
                        Prj("Halle").Name = "Turm"
                        Grp("Nord").GroupName = "1Nord"
                    End Sub, Noted(shown))
        ' Each refused name shows one message. The taken name "Turm" and the invalid "1Nord"
        ' produce different captions, and neither name is changed.
        Assert.Equal({"Projektverwaltung...", "Namensprüfung..."}, shown)
        Assert.Equal("Halle", Prj("Halle").Name)
        Assert.Equal("Nord", Prj("Halle").GroupName)
        Assert.Equal("Nord", Grp("Nord").GroupName)
    End Sub

    <Fact> Public Sub SavedProjectsLoadBackWithWorkingKeys()
        NewProjects()
        Prj("Halle").Description = "Werk 2"
        XMLProject.ActiveProjectGroup = "Nord"
        XMLProject.AddProject("HALLE") ' differs only in case: saving drops it
        Prj("Bad").Active = True
        SaveAndLoad()
        Assert.Same(Prj("Bad"), XMLProject.ActiveProject)
        ' Although Nord was active before saving, the loaded active group is Sued, the group of
        ' the active project Bad.
        Assert.Equal("Sued", XMLProject.ActiveProjectGroup)

        Assert.Equal({"Nord", "Sued"}, XMLProject.XMLProjectGroups.Cast(Of XMLProjectGroup).Select(Function(g) g.GroupName))
        Assert.Equal({"Halle", "Turm", "Bad"}, XMLProject.XMLProjects.Cast(Of XMLProject).Select(Function(p) p.Name))
        Assert.Equal("Werk 2", Prj("Halle").Description)
        Assert.Equal({"Halle", "Turm"}, Grp("Nord").Projects.Cast(Of String))
        ' Renaming after loading still re-keys, so the lookup structures are rebuilt on load.
        Prj("Turm").Name = "Turm2"
        Assert.Equal("Turm2", Prj("Turm2").Name)
        Grp("Sued").GroupName = "Sued2"
        Assert.Equal("Sued2", Prj("Bad").GroupName)
    End Sub

    <Fact> Public Sub DataSourcePasswordIsStoredEncrypted()
        NewProjects()
        Prj("Bad").DataSources = New ArrayList From {New TORTERIOSqlServerDS("localhost", "Baeder", "sa", "Geheim!42") With {.Name = "BadDB"}}
        SaveAndLoad()

        ' The plain password never appears in the file, yet it loads back, and the lookup "baddb"
        ' finds "BadDB" without regard to case.
        Assert.DoesNotContain("Geheim!42", File.ReadAllText(ProjectFile))
        Dim ds = DirectCast(Prj("Bad").GetDataSource("baddb"), TORTERIOSqlServerDS)
        Assert.Equal("Geheim!42", ds.PassWd)
    End Sub

    <Fact> Public Sub LoadingAMissingOrBrokenFileFails()
        NewProjects()
        Assert.Throws(Of FileNotFoundException)(Sub() XMLProject.LoadProjects(ProjectFile))
        Directory.CreateDirectory(Path.GetDirectoryName(ProjectFile))
        File.WriteAllText(ProjectFile, "<kein SOAP/>")
        Dim ex = Assert.Throws(Of Exception)(Sub() XMLProject.LoadProjects(ProjectFile))
        Assert.StartsWith("Fehler beim Projektladen", ex.Message)
        ' A failed load leaves the project list empty rather than keeping the projects added
        ' before it.
        Assert.Equal(0, XMLProject.XMLProjects.Count)
        ' a type that projects files do not hold is refused
        NewProjects()
        Prj("Bad").DataSources = New ArrayList From {New Uri("http://server/daten")}
        XMLProject.SaveProjects(ProjectFile)
        ' A data source of an unexpected type (System.Uri) is saved, but loading it throws, and
        ' the message names the type.
        Assert.Contains("System.Uri", Assert.Throws(Of Exception)(Sub() XMLProject.LoadProjects(ProjectFile)).Message)
    End Sub
End Class
