Imports System.IO
Imports System.Threading
Imports TORTERIO.HostStandIns
Imports TORTERIO.TORTERIO2DEngine.TORTERIOLayers
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>The layer settings toolbar as the host joins it: settings folder, DWF layer document, 2D document and ToolStrip.</summary>
Public Class LayerSettingTests
    Implements IDisposable
    Private ReadOnly m_Bar As New ToolStrip
    ''' <summary>
    ''' Five DWF layer names, one of them in the "Haus|A-Wand" form, which the tests use as a layer
    ''' of an xref named Haus. Hidden() returns them in this order, so the expected arrays in the
    ''' tests list names in this order too.
    ''' </summary>
    Private ReadOnly m_Dwf As New DWFLayerDocument("A-Wand", "A-Tuer", "A-Decke", "Haus|A-Wand", "E-Licht")
    ''' <summary>
    ''' Each test instance gets its own temporary root, so settings files written by one test never
    ''' reach another, and Dispose removes the whole tree.
    ''' </summary>
    Private ReadOnly m_Root As String = Path.Combine(Path.GetTempPath(), "LSTest" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_Doc As New XMLDoc
    Private m_Redraws As Integer

    Public Sub New()
        ' xUnit builds a new instance for each test, so these shared dictionaries are replaced
        ' before every test and no setting or group from an earlier test survives.
        LayerSettingsManager.LayerSettings = New Dictionary(Of String, LayerSetting)
        LayerSettingsManager.LayerSettingGroups = New Dictionary(Of String, LayerSettingGroup)
        LayerSettingsManager.InitLayerSettings(m_Bar, m_Dwf, Path.Combine(m_Root, LayerSettingsManager.LayerSettingsFolder), New ToolTip)
        ' The manager's frozen and printable changes are read back through Layer(), which looks in
        ' m_Doc, so m_Doc has to be the current document.
        XMLDoc.CurrentXMLDoc = m_Doc
        For Each n In {"Moebel", "Text"}
            m_Doc.GraphDoc.LayerManager.AddLayer(n)
        Next
        ' Text2 is created with "Text" as its second argument, and the click test expects Text2 to
        ' freeze together with Text when only a view of "text" is hidden.
        m_Doc.GraphDoc.LayerManager.AddLayer("Text2", "Text")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_Root, True)
    End Sub

    Private Function Layer(name As String) As TORTERIOLayer
        Return m_Doc.GraphDoc.LayerManager.GetLayer(name)
    End Function

    Private Function Hidden() As String()
        ' The DWF document marks a layer as hidden by unchecking its item. The result keeps the
        ' collection's order, and Assert.Equal on arrays compares that order.
        Return m_Dwf.DWFLayerListCollection.Where(Function(i) Not i.Checked).Select(Function(i) i.Name).ToArray()
    End Function

    Private Sub Redrawn(sender As Object, e As EventArgs)
        m_Redraws += 1
    End Sub

    ''' <summary>Clicks the item as the user does and pumps messages until the timed click has switched the setting.</summary>
    Private Sub Click(item As ToolStripItem)
        ' The status is captured before the click, because the wait below ends only when the
        ' setting reports a different status.
        Dim s = CType(item.Tag, LayerSetting), before = s.Status
        ' Installing a Windows Forms synchronization context lets callbacks posted by the click
        ' run while messages are pumped on this thread.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        item.PerformClick()
        Pump(Function() s.Status <> before)
    End Sub

    Private Function NewSetting(name As String, status As LayerSettingStatusEnum, ParamArray dwf As String()) As LayerSetting
        Dim s = LayerSettingsManager.AddGetSetting(name)
        s.Status = status
        s.DWFLayerNames.AddRange(dwf)
        Return s
    End Function

    <Fact> Public Sub SettingsAndGroupsAreAddedRenamedSavedReloadedAndRemoved()
        Dim g = LayerSettingsManager.AddSettingGroup("Rohbau")
        g.IconShortText = "Rohbau"
        Dim w = NewSetting("Waende", LayerSettingStatusEnum.Off, "a-wand*")
        w.Group = "Rohbau"
        w.RKVVLayerView.Add(New LayerSettingRKVView With {.Name = "Text", .Visible = False})
        w.Icon = New Drawing.Bitmap(2, 2)
        NewSetting("Moebel", LayerSettingStatusEnum.On)
        ' Adding a setting under a name that differs only in case returns Nothing, so names are
        ' unique without regard to case.
        Assert.Null(LayerSettingsManager.AddSetting("MOEBEL"))
        ' And, unlike AndAlso, evaluates both operands, so the groups are saved even if saving the
        ' settings returns False.
        Assert.True(LayerSettingsManager.SaveSettings() And LayerSettingsManager.SaveSettingGroups())
        Assert.True(LayerSettingsManager.RenameSettingGroup("Rohbau", "Tragwerk"))
        Assert.True(LayerSettingsManager.RenameSetting("Moebel", "Einrichtung"))
        ' The rename is refused because "einrichtung" matches the existing Einrichtung without
        ' regard to case.
        Assert.False(LayerSettingsManager.RenameSetting("Waende", "einrichtung"))

        LayerSettingsManager.RefreshToolBar()
        Dim dd = CType(m_Bar.Items("Tragwerk"), ToolStripDropDownButton)
        Assert.Equal({"Waende"}, dd.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Name))
        Assert.IsType(Of ToolStripMenuItem)(dd.DropDownItems(0))
        Assert.True(CType(m_Bar.Items("Einrichtung"), ToolStripButton).Checked)
        Assert.False(m_Bar.Items("XREF").Available)
        ' The toolbar holds three items: the Tragwerk drop-down with Waende as a menu item, a
        ' checked Einrichtung button because that setting is On, and the XREF group, which is
        ' present but unavailable while it has no members.
        Assert.Equal(3, m_Bar.Items.Count)

        Dim dir = Path.Combine(m_Root, LayerSettingsManager.LayerSettingsFolder)
        LayerSettingsManager.LayerSettings = New Dictionary(Of String, LayerSetting)
        LayerSettingsManager.LayerSettingGroups = New Dictionary(Of String, LayerSettingGroup)
        ' Both dictionaries are emptied before loading, so everything asserted afterwards comes
        ' from the files on disk. Those files were saved before the renames, so the renamed names
        ' and the group "Tragwerk" show that the renames rewrote them.
        Assert.True(LayerSettingsManager.LoadSettingGroups() And LayerSettingsManager.LoadSettings())
        ' Keys are upper-case forms of the names. The XREF group is loaded although it was never
        ' added here.
        Assert.Equal({"EINRICHTUNG", "WAENDE"}, LayerSettingsManager.LayerSettings.Keys.OrderBy(Function(k) k))
        Assert.Equal({"TRAGWERK", "XREF"}, LayerSettingsManager.LayerSettingGroups.Keys.OrderBy(Function(k) k))
        Dim w2 = LayerSettingsManager.LayerSettings("WAENDE")
        Assert.Equal("Tragwerk", w2.Group)
        Assert.Equal({"a-wand*"}, w2.DWFLayerNames)
        Assert.False(w2.RKVVLayerView.Single().Visible)
        ' The 2×2 icon comes back with the same width, so the icon round-trips through the
        ' settings file.
        Assert.Equal(2, w2.Icon.Width)
        Assert.Equal(LayerSettingStatusEnum.Off, w2.Status)

        Assert.True(LayerSettingsManager.RemoveSetting(LayerSettingsManager.LayerSettings("EINRICHTUNG")))
        Assert.True(LayerSettingsManager.RemoveSettingGroup("TRAGWERK"))
        ' Removing a setting deletes its file. Removing the Tragwerk group keeps its member
        ' Waende, and the Gruppen folder ends up empty, so the XREF group leaves no file there.
        Assert.Equal({"Waende.xml"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)))
        Assert.Empty(Directory.GetFiles(Path.Combine(dir, "Gruppen")))
        Assert.Equal({"WAENDE"}, LayerSettingsManager.LayerSettings.Keys)
    End Sub

    <Fact> Public Sub FindAndSetRootPathLoadsTheProjectsSettingsElseTheAppDatas()
        Dim proj = Path.Combine(m_Root, "Projekt"), appData = Path.Combine(m_Root, "AppData")
        Dim sub1 = Path.Combine(proj, "Geschosse", "OG1"), empty = Path.Combine(m_Root, "Leer", "Geschosse")
        Directory.CreateDirectory(sub1)
        Directory.CreateDirectory(empty)
        ' The active project's root plan lies in proj, the folder that receives the project's own
        ' settings below.
        ActiveProject("LSTest", "LSTest", Path.Combine(proj, "Plan.dwf").Replace("/", "\"))
        LayerSettingsManager.InitLayerSettings(m_Bar, m_Dwf, Path.Combine(proj, LayerSettingsManager.ProjectLayerSettingsFolder), Nothing)
        NewSetting("Projektlayer", LayerSettingStatusEnum.Off)
        LayerSettingsManager.SaveSettings()
        ' The dictionary is cleared so that Projektlayer is not saved a second time into the
        ' AppData folder.
        LayerSettingsManager.LayerSettings.Clear()
        LayerSettingsManager.InitLayerSettings(m_Bar, m_Dwf, Path.Combine(appData, LayerSettingsManager.LayerSettingsFolder), Nothing)
        NewSetting("Allgemein", LayerSettingStatusEnum.Off)
        LayerSettingsManager.SaveSettings()

        ' sub1 lies two levels below proj, and the project's settings are expected to be found
        ' there. The returned collection holds exactly one element.
        Assert.Single(LayerSettingsManager.FindAndSetRootPath(sub1, appData))
        Assert.Equal({"PROJEKTLAYER"}, LayerSettingsManager.LayerSettings.Keys)
        Assert.NotNull(m_Bar.Items("Projektlayer"))
        ' empty lies in a tree with no project settings folder, so the settings from appData are
        ' loaded instead.
        Assert.Single(LayerSettingsManager.FindAndSetRootPath(empty, appData))
        Assert.Equal({"ALLGEMEIN"}, LayerSettingsManager.LayerSettings.Keys)
    End Sub

    <Fact> Public Sub ClickingASettingSwitchesItAndHidesOrShowsItsLayers()
        ' Each of A-Wand, A-Tuer and A-Decke matches "a-*". The expected hidden list keeps A-Tuer
        ' although "not a-t*" excludes it, so "!a-tuer" is expected to override that exclusion.
        ' A-Decke stays shown, and Haus|A-Wand is hidden as well.
        Dim s = NewSetting("Arch", LayerSettingStatusEnum.Off, "a-*", "not a-t*", "not a-d*", "!a-tuer")
        s.RKVVLayerNames.Add("Moeb*")
        s.RKVVLayerView.Add(New LayerSettingRKVView With {.Name = "text", .Visible = False})
        LayerSettingsManager.RefreshToolBar()
        AddHandler LayerSettingsManager.RequestRedraw, AddressOf Redrawn
        Try
            Click(m_Bar.Items("Arch"))
            Assert.Equal(LayerSettingStatusEnum.On, s.Status)
            Assert.Equal({"A-Wand", "A-Tuer", "Haus|A-Wand"}, Hidden())
            Assert.False(Layer("Moebel").PrintAble)
            Assert.True(Layer("Text").Frozen And Layer("Text2").Frozen)
            ' One click applies the settings once and raises RequestRedraw exactly once. A second
            ' click brings the count to 2.
            Assert.Equal(1, m_Redraws)

            Click(m_Bar.Items("Arch"))
            Assert.Equal(LayerSettingStatusEnum.Off, s.Status)
            Assert.Empty(Hidden())
            Assert.True(Layer("Moebel").PrintAble)
            Assert.False(Layer("Text").Frozen Or Layer("Text2").Frozen)
            Assert.Equal(2, m_Redraws)
        Finally
            RemoveHandler LayerSettingsManager.RequestRedraw, AddressOf Redrawn
        End Try
    End Sub

    <Fact> Public Sub SettingsSharingALayerAreAllApplied()
        ' Two settings on that hide the same DWF layer, freeze the same 2D layer and make it unprintable;
        ' one of them off must not show, thaw or print it again.
        For Each n In {"Eins", "Zwei"}
            ' Eins and Zwei both target E-Licht and Moebel, and Drei targets A-Decke, so each
            ' shared target has two owners.
            Dim s = NewSetting(n, LayerSettingStatusEnum.On, "e-licht")
            s.RKVVLayerNames.Add("Moebel")
            s.RKVVLayerView.Add(New LayerSettingRKVView With {.Name = "Moebel", .Visible = False})
        Next
        NewSetting("Drei", LayerSettingStatusEnum.On, "a-decke")
        AddHandler LayerSettingsManager.RequestRedraw, AddressOf Redrawn
        Try
            LayerSettingsManager.ApplyLayerSettings()
            Assert.Equal({"A-Decke", "E-Licht"}, Hidden())
            Assert.True(Layer("Moebel").Frozen)
            ' Each ApplyLayerSettings call raises a single redraw, however many settings are on.
            Assert.Equal(1, m_Redraws)
            LayerSettingsManager.LayerSettings("EINS").Status = LayerSettingStatusEnum.Off
            LayerSettingsManager.ApplyLayerSettings()
            ' With Eins off, Zwei still holds E-Licht hidden and Moebel frozen and unprintable, so
            ' a layer is released only when no setting that is on still claims it.
            Assert.Equal({"A-Decke", "E-Licht"}, Hidden())
            Assert.True(Layer("Moebel").Frozen)
            Assert.False(Layer("Moebel").PrintAble)
            For Each s In LayerSettingsManager.LayerSettings.Values
                s.Status = LayerSettingStatusEnum.Off
            Next
            LayerSettingsManager.ApplyLayerSettings()
            Assert.Empty(Hidden())
            Assert.False(Layer("Moebel").Frozen)
        Finally
            RemoveHandler LayerSettingsManager.RequestRedraw, AddressOf Redrawn
        End Try
    End Sub

    <Fact> Public Sub CreateXrefSettingsMakesOneSystemSettingPerXref()
        ' Three xref layers name two xrefs, Haus and Nachbar. The marker layer supplies Haus's
        ' short text "Gebaeude A". Layer "0" has no prefix, so only two settings result.
        Dim xrefs As New DWFLayerDocument("Haus|Wand", "Haus|Tuer", "Nachbar|Wand", "XREF-$-Haus-$-Gebaeude A-$-inaktiv", "0")
        LayerSettingsManager.CreateXrefSettings(xrefs.DWFLayerListCollection)
        Dim haus = LayerSettingsManager.LayerSettings("HAUS"), nachbar = LayerSettingsManager.LayerSettings("NACHBAR")
        Assert.Equal(2, LayerSettingsManager.LayerSettings.Count)
        Assert.True(haus.IsSystem And nachbar.IsSystem)
        Assert.Equal("XREF", haus.Group)
        Assert.Equal("Gebaeude A", haus.IconShortText)
        Assert.Equal(LayerSettingStatusEnum.On, haus.Status)
        Assert.Equal(LayerSettingStatusEnum.Off, nachbar.Status)
        ' The marker layer comes first in Haus's layer names, followed by its xref layers in
        ' document order.
        Assert.Equal({"XREF-$-Haus-$-Gebaeude A-$-inaktiv", "Haus|Wand", "Haus|Tuer"}, haus.DWFLayerNames)
        Dim dd = CType(m_Bar.Items("XREF"), ToolStripDropDownButton)
        ' The drop-down shows Haus by its short text and Nachbar by its name. Once the group has
        ' members it becomes available, unlike in the first test.
        Assert.Equal({"Gebaeude A", "Nachbar"}, dd.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        Assert.True(dd.Available)

        ' Creating them again for another DWF drops the old xrefs; system settings are never written.
        LayerSettingsManager.CreateXrefSettings(New DWFLayerDocument("Garage|Dach").DWFLayerListCollection)
        Assert.Equal({"GARAGE"}, LayerSettingsManager.LayerSettings.Keys)
        LayerSettingsManager.SaveSettings()
        ' The folder is empty after saving because settings flagged IsSystem are never written.
        Assert.Empty(Directory.GetFiles(Path.Combine(m_Root, LayerSettingsManager.LayerSettingsFolder)))
    End Sub

    <Fact> Public Sub DisplayScaleChangedSwitchesSettingsByScaleRange()
        ' Detail is on below 1:200 and sits in a group; Uebersicht is on above 1:200.
        Dim detail = NewSetting("Detail", LayerSettingStatusEnum.On, "a-tuer")
        detail.DisplayScaleUpper = "1:200"
        detail.Group = "Massstab"
        LayerSettingsManager.AddSettingGroup("Massstab")
        Dim over = NewSetting("Uebersicht", LayerSettingStatusEnum.Off, "e-licht")
        over.DisplayScaleLower = "1:200"
        NewSetting("Immer", LayerSettingStatusEnum.Off, "a-wand")
        LayerSettingsManager.RefreshToolBar()

        ' Passing 500 means 1:500, which is coarser than 1:200. Detail, bounded above by 1:200,
        ' switches Off and Uebersicht, bounded below by it, switches On. Immer has no range and
        ' stays Off, so only E-Licht is hidden.
        LayerSettingsManager.DisplayScaleChanged(500)
        Assert.Equal(LayerSettingStatusEnum.Off, detail.Status)
        Assert.Equal(LayerSettingStatusEnum.On, over.Status)
        Assert.Equal({"E-Licht"}, Hidden())
        Assert.True(CType(m_Bar.Items("Uebersicht"), ToolStripButton).Checked)
        Assert.False(CType(CType(m_Bar.Items("Massstab"), ToolStripDropDownButton).DropDownItems(0), ToolStripMenuItem).Checked)

        ' At 1:100 the switches reverse: Detail turns On and hides A-Tuer, while Uebersicht turns
        ' Off and shows E-Licht again.
        LayerSettingsManager.DisplayScaleChanged(100)
        Assert.Equal({"A-Tuer"}, Hidden())
    End Sub
End Class
