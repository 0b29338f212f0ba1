Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports TORTERIO.UIEditors
Imports TORTERIO.XMLStructure.XMLDocument
Imports Typ = TORTERIO.XMLStructure.TORTERIOTheme.ThemeFieldDataTyp

''' <summary>Paths, long texts, choices and flags edited in a PropertyGrid through the editors and converters the library names.</summary>
Public Class EditorTests : Implements IDisposable
    Private ReadOnly Dir As String = NewFolder()
    Private ReadOnly Plan As String = Path.Combine(Dir, "Plaene", "haupt.dwf")

    Public Sub New()
        ' Mono's file dialog starts at the desktop folder and refuses to work while that folder is missing.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        NewFile(Plan)
        NewFile(Path.Combine(Dir, "Plaene", "liste.txt"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>The backslash form of a path, as the library writes paths.</summary>
    Private Shared Function Win(p As String) As String
        Return p.Replace("/"c, "\"c)
    End Function

    ''' <summary>Types text into the row, as the grid takes typed text through the row's converter.</summary>
    Private Shared Sub TypeIn(grid As PropertyGrid, label As String, text As String)
        Dim item As GridItem = GridRow(grid, label)
        item.PropertyDescriptor.SetValue(grid.SelectedObject, item.PropertyDescriptor.Converter.ConvertFromString(DirectCast(item, ITypeDescriptorContext), text))
    End Sub

    Private Shared Function StdValues(Of T)(grid As PropertyGrid, label As String) As IEnumerable(Of T)
        Dim item As GridItem = GridRow(grid, label)
        Return item.PropertyDescriptor.Converter.GetStandardValues(DirectCast(item, ITypeDescriptorContext)).Cast(Of T)
    End Function

    ''' <summary>Answers Mono's open-file dialog with a file typed into its file name box.</summary>
    Private Shared Sub PickFile(f As Form, file As String)
        All(f).OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
        f.AcceptButton.PerformClick()
    End Sub

    ''' <summary>A node of theme Baum, whose fields are defined the way FFieldEditor adds them.</summary>
    Private Shared Function ThemedNode() As TORTERIOGraphNode
        Dim theme As TORTERIOTheme = NewTheme(UseDoc(), "Baum")
        AddField(theme, "Notiz", Typ.VarChar, editor:="Langtexteditor")
        AddField(theme, "Art", Typ.VarChar, "Eiche;Buche;Linde", "Auswahl")
        AddField(theme, "Pflege", Typ.VarChar, "Schnitt;Duengung;Kontrolle", "Mehrfachauswahl")
        AddField(theme, "Zustand", Typ.ChoiceField, "gut;mittel;schlecht")
        AddField(theme, "Standort", Typ.SuggestionField, "Park;Strasse")
        AddField(theme, "Hoehe", "Zahl")
        theme.UpdateThemeDataTable()
        Return New TORTERIOGraphNode With {.ThemeStr = "Baum"}
    End Function

    ''' <summary>The browse editor hands back the chosen file in the library's form, with backslashes.</summary>
    <Fact> Public Sub FilesChosenInTheGridSetTheProjectsRootAndALink()
        Dim p As XMLProject = ActiveProject("Bau", "Werk")
        Edit(p, "Projektstammplan", Sub(f) PickFile(f, Plan))
        Assert.Equal(Win(Path.GetDirectoryName(Plan)) & "\", p.StartFolder)
        Dim link As New TORTERIOFileLink
        Edit(link, "Dateipfad", Sub(f) PickFile(f, Plan))
        Assert.Equal(Win(Plan), link.Link)
    End Sub

    <Fact> Public Sub OnlyADwfLinkIsAForwardLink()
        Dim dwf As New TORTERIOFileLink With {.Link = Win(Plan)}
        InGrid(dwf, Sub(g) TypeIn(g, "Weiterführend", "Ja"))
        Assert.True(dwf.IsForwardLink)
        Dim txt As New TORTERIOFileLink With {.Link = Win(Path.Combine(Dir, "Plaene", "liste.txt"))}
        Dim title As String = Nothing
        InGrid(txt, Sub(g) WithDialogs(Sub() TypeIn(g, "Weiterführend", "Ja"), Sub(f)
                                                                             title = f.Text
                                                                             Accept(f)
                                                                         End Sub))
        Assert.Equal("Verknüpfungen...", title)
        Assert.False(txt.IsForwardLink)
    End Sub

    <Fact> Public Sub LongTextFieldIsEditedInItsEditor()
        Dim node = ThemedNode()
        Dim copy = CType(node.Copy(), TORTERIOGraphNode)
        InGrid(node.ThemeFieldValues, Sub(g)
                                          Assert.IsType(Of LongTextEditorClass)(GridRow(g, "Notiz").PropertyDescriptor.GetEditor(GetType(UITypeEditor)))
                                          Edit(g, "Notiz", Sub(f)
                                                               Find(Of TextBox)(f, "txtValue").Text = "Krone licht" & vbCrLf & "Totholz entfernt"
                                                               Accept(f)
                                                           End Sub)
                                      End Sub)
        Assert.Equal("Krone licht" & vbCrLf & "Totholz entfernt", node.ThemeFieldValColl("Notiz"))
        Assert.Equal("", copy.ThemeFieldValColl("Notiz")) ' a copy keeps values of its own
    End Sub

    <Fact> Public Sub ChoiceFieldsOfferTheThemesValues()
        Dim node = ThemedNode()
        InGrid(node.ThemeFieldValues, Sub(g)
                                          Assert.Equal({"Eiche", "Buche", "Linde"}, StdValues(Of String)(g, "Art"))
                                          Assert.Equal({"gut", "mittel", "schlecht"}, StdValues(Of String)(g, "Zustand"))
                                          Assert.Equal({"Park", "Strasse"}, StdValues(Of String)(g, "Standort"))
                                          Assert.Equal({"Schnitt", "Duengung", "Kontrolle"}, DirectCast(GridRow(g, "Pflege").PropertyDescriptor.GetEditor(GetType(UITypeEditor)), MultiSelectEditorClass).AllValues)
                                          TypeIn(g, "Art", "Buche")
                                          TypeIn(g, "Zustand", "mittel")
                                          TypeIn(g, "Standort", "Hinterhof") ' a suggestion field takes free text
                                          TypeIn(g, "Hoehe", "12") ' a field without a converter of its own takes text through its type's
                                          Dim themes = XMLDoc.MainXMLDoc.Themes
                                          XMLDoc.MainXMLDoc.Themes = Nothing
                                          Assert.Equal({"keine Themen gefunden!"}, StdValues(Of String)(g, "Thema"))
                                          XMLDoc.MainXMLDoc.Themes = themes
                                      End Sub)
        Assert.Equal({"Buche", "mittel", "Hinterhof", "12"}, {"Art", "Zustand", "Standort", "Hoehe"}.Select(Function(f) node.ThemeFieldValColl(f)))
    End Sub
End Class
