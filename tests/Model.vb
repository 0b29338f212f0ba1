Imports System.IO
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure.XMLDocument
Imports Cols = TORTERIO.XMLStructure.TORTERIOTheme.ThemeFieldCols

''' <summary>The document model as a host sets it up: the main drawing, themes and their fields, nodes on polylines, the active project.</summary>
Public Module Model
    ''' <summary>The root folder of the last project made by NewProject, with forward slashes.</summary>
    Public Root As String

    ''' <summary>doc (a new one when none is given) as the main and current drawing, showing all fields (the host's category "keine").</summary>
    Public Function UseDoc(Optional doc As XMLDoc = Nothing) As XMLDoc
        If doc Is Nothing Then doc = New XMLDoc
        XMLDoc.MainXMLDoc = doc
        XMLDoc.CurrentXMLDoc = doc
        TORTERIOTheme.CurrentCategory = "keine"
        Return doc
    End Function

    ''' <summary>A theme with text fields; put into doc's themes when doc is given (XMLDoc.AddTheme is left unimplemented).</summary>
    Public Function NewTheme(doc As XMLDoc, name As String, ParamArray fields As String()) As TORTERIOTheme
        Dim theme As New TORTERIOTheme(name)
        For Each f As String In fields
            AddField(theme, f)
        Next
        If doc IsNot Nothing Then doc.Themes.Add(theme, name)
        Return theme
    End Function

    ''' <summary>
    ''' A field added as FFieldEditor's "new field" does: the type also as TypeInt, multiplier 1, default value std (a field's
    ''' choices or formula); editor names the field's editor when given.
    ''' </summary>
    Public Function AddField(theme As TORTERIOTheme, name As String, Optional type As String = "Zeichenfolge", Optional std As String = "", Optional editor As String = Nothing) As DataRow
        Dim r As DataRow = theme.FieldTable.NewRow
        r(Cols.Name) = name
        r(Cols.Type) = type
        r(Cols.TypeInt) = type
        r(Cols.FieldMultiply) = 1
        r(Cols.StdValue) = std
        If editor IsNot Nothing Then r(Cols.Editor) = editor
        theme.AddField(r)
        Return r
    End Function

    ''' <summary>A polyline gid through (1,2), (5,2), (5,6), on layer when given, carrying a node of theme with the values "field=value".</summary>
    Public Function AddNode(doc As XMLDoc, gid As String, theme As String, Optional layer As String = Nothing, Optional values As String() = Nothing) As TORTERIOGraphNode
        Dim line = doc.GraphDoc.AddPolyLine(gid, {New TORTERIOPoint(1, 2), New TORTERIOPoint(5, 2), New TORTERIOPoint(5, 6)})
        If layer IsNot Nothing Then line.LayerName = layer
        Dim node As New TORTERIOGraphNode With {.GElement = line}
        line.AttachedObjects = node
        node.ThemeStr = theme
        For Each v As String In If(values, {})
            node.ThemeFieldValColl(v.Substring(0, v.IndexOf("="c))) = v.Substring(v.IndexOf("="c) + 1)
        Next
        Return node
    End Function

    ''' <summary>Project name in group (each added unless there) as the active project; rootDwf, when given, is its root plan.</summary>
    Public Function ActiveProject(group As String, name As String, Optional rootDwf As String = Nothing) As XMLProject
        XMLProject.AddProjectGroup(group)
        XMLProject.ActiveProjectGroup = group
        XMLProject.AddProject(name)
        Dim p As XMLProject = CType(XMLProject.XMLProjects(name), XMLProject)
        If rootDwf IsNot Nothing Then p.RootDWF = rootDwf
        p.Active = True
        Return p
    End Function

    ''' <summary>A new empty folder below the temp folder.</summary>
    Public Function NewFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "t_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>The file at path (its folders made as needed) with the given text; its path.</summary>
    Public Function NewFile(path As String, Optional text As String = "") As String
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        File.WriteAllText(path, text)
        Return path
    End Function

    ''' <summary>A new active project in a temp Root with its root drawing Plan as the main drawing, holding the theme Raum (fields Nr, Art).</summary>
    Public Function NewProject() As XMLDoc
        Root = NewFolder()
        ActiveProject("Tests", Root, (Root & "/Plan.dwf").Replace("/", "\"))
        Dim doc As XMLDoc = UseDoc(NewDrawing("Plan"))
        NewTheme(doc, "Raum", "Nr", "Art")
        Return doc
    End Function

    ''' <summary>A drawing file name.dwf (name may hold a subfolder) in the project root and its empty data document with layer TORTERIO.</summary>
    Public Function NewDrawing(name As String) As XMLDoc
        Dim d As New XMLDoc With {.XMLPath = Path.ChangeExtension(NewFile(Path.Combine(Root, name & ".dwf")), ".xml")}
        d.GraphDoc.LayerManager.AddLayer("TORTERIO")
        Return d
    End Function

    ''' <summary>A file link to a new file rel (below the project root) with the given text.</summary>
    Public Function NewLink(rel As String, Optional text As String = "") As TORTERIOFileLink
        Dim f As String = NewFile(Path.Combine(Root, rel), text)
        Return New TORTERIOFileLink With {.Name = Path.GetFileName(f), .Link = f.Replace("/", "\")}
    End Function
End Module
