Imports System.IO
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>
''' Does the host program's part for the library: projects, the drawing's data file, and a property grid
''' from which the library's dialogs and editors open.
''' </summary>
Module Program
    Sub Main(args As String())
        Application.EnableVisualStyles()
        TORTERIOTheme.CurrentCategory = "keine" ' the host's category choice: all fields
        If args.Length > 0 AndAlso File.Exists(args(0)) Then
            XMLProject.LoadProjects(args(0))
        Else
            Dim root As String = Path.Combine(Path.GetTempPath(), "TORTERIOExample")
            Directory.CreateDirectory(root)
            XMLProject.AddProjectGroup("Beispiel")
            XMLProject.ActiveProjectGroup = "Beispiel"
            XMLProject.AddProject("Beispielprojekt")
            Dim project As XMLProject = CType(XMLProject.XMLProjects("Beispielprojekt"), XMLProject)
            project.RootDWF = Path.Combine(root, "Plan.dwf").Replace("/", "\")
            project.Active = True
        End If

        ' The data file of the project's root drawing.
        Dim dataFile As String = Path.ChangeExtension(XMLProject.ActiveProject.RootDWF, XMLDoc.DefaultExt)
        Dim doc As XMLDoc = XMLDoc.LoadFromXML(dataFile)
        XMLDoc.MainXMLDoc = doc
        XMLDoc.CurrentXMLDoc = doc
        If doc.Themes.Count = 0 Then AddSampleData(doc)

        Dim items As New List(Of Object) From {XMLProject.ActiveProject}
        For Each theme As Object In doc.Themes
            items.Add(theme)
        Next
        items.AddRange(doc.GraphNodes.Cast(Of Object))

        Dim form As New Form With {.Text = "TORTERIO.XMLStructure – " & XMLProject.ActiveProject.Name, .Width = 700, .Height = 600}
        Dim grid As New PropertyGrid With {.Dock = DockStyle.Fill, .PropertySort = PropertySort.Alphabetical} ' Mono's categorized view drops a property named as its category (Datenquellen)
        Dim list As New ListBox With {.Dock = DockStyle.Left, .Width = 220, .FormattingEnabled = True, .DataSource = items, .Name = "lstObjects"}
        AddHandler list.Format, Sub(sender, e) e.Value = TypeName(e.ListItem) & ": " & If(TypeOf e.ListItem Is TORTERIOTheme, e.ListItem.ThemeName, If(TypeOf e.ListItem Is TORTERIOGraphNode, e.ListItem.GElement.Name, e.ListItem.Name))
        ' A node shows its theme's field values, as the host's property window does.
        AddHandler list.SelectedIndexChanged, Sub() grid.SelectedObject = If(TypeOf list.SelectedItem Is TORTERIOGraphNode, list.SelectedItem.ThemeFieldValues, list.SelectedItem)
        form.Controls.Add(grid)
        form.Controls.Add(list)

        ' The layer settings toolbar of the active project, switching the layers of its DWF (xrefs get their own settings).
        Dim layerBar As New ToolStrip With {.Name = "tsLayerSettings"}
        Dim dwf As New TORTERIO.HostStandIns.DWFLayerDocument("A-Wand", "A-Tuer", "M-Moebel", "Nachbar|A-Wand")
        LayerSettingsManager.InitLayerSettings(layerBar, dwf, Path.Combine(XMLProject.ActiveProject.RootDWFPath, LayerSettingsManager.ProjectLayerSettingsFolder), New ToolTip)
        If LayerSettingsManager.LayerSettings.Count = 0 Then
            Dim furniture = LayerSettingsManager.AddGetSetting("Moebel")
            furniture.Status = LayerSettingStatusEnum.Off
            furniture.DWFLayerNames.Add("m-*")
            LayerSettingsManager.SaveSetting(furniture)
        End If
        LayerSettingsManager.CreateXrefSettings(dwf.DWFLayerListCollection)
        form.Controls.Add(layerBar)
        grid.SelectedObject = XMLProject.ActiveProject
        AddHandler form.FormClosed, Sub() doc.Save(True)
        Application.Run(form)
    End Sub

    ''' <summary>A theme with one field and one polyline on a layer carrying a graph node, as the host program makes them.</summary>
    Private Sub AddSampleData(doc As XMLDoc)
        Dim theme As New TORTERIOTheme("Raeume")
        Dim field As DataRow = theme.FieldTable.NewRow
        field(TORTERIOTheme.ThemeFieldCols.Name) = "Bezeichnung"
        field(TORTERIOTheme.ThemeFieldCols.Type) = "Zeichenfolge"
        field(TORTERIOTheme.ThemeFieldCols.TypeInt) = "Zeichenfolge"
        field(TORTERIOTheme.ThemeFieldCols.FieldMultiply) = 1
        field(TORTERIOTheme.ThemeFieldCols.StdValue) = ""
        theme.AddField(field)
        doc.Themes.Add(theme, theme.ThemeName)

        Dim line = doc.GraphDoc.AddPolyLine("Raum1", {New TORTERIOPoint(0, 0), New TORTERIOPoint(10, 0), New TORTERIOPoint(10, 5)})
        doc.GraphDoc.LayerManager.AddLayer("Raeume") ' XMLDoc.Save writes each object into its layer's file
        line.LayerName = "Raeume"
        Dim node As New TORTERIOGraphNode()
        node.GElement = line
        line.AttachedObjects = node
        node.ThemeStr = theme.ThemeName
    End Sub
End Module
