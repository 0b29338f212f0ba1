' Builds one filled copy of an XML template for each graph node picked for a report.
' GetNodes4Report gathers the nodes attached to graph objects from the current document, from its
' selection, or from every document of the project. It keeps only nodes whose theme name matches a
' Like pattern. BuildReport first checks that the template has aml:annotation elements. It then
' reloads the template for each gathered node, writes that node's theme field values into the
' matching annotations and saves the result into the output folder. Each file name is built from a
' timestamp and the template's name, plus either a counter or a field value.
Imports System.Text.RegularExpressions

Public Class XMLReport


    Public Enum ReportObjects
        AllObjects = 0
        CurrentXMLDoc = 1
        Selected = 2
    End Enum


    Public Shared Function GetNodes4Report(ByVal RObjects As ReportObjects, ByVal ThemeName As String) As System.Collections.ArrayList
        Dim lGrObj As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase
        Dim lSGrObj As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase
        Dim lNodeArr As New Collections.ArrayList
        Dim lDwfColl As System.Collections.Specialized.StringCollection
        Dim i As Integer
        Dim sFN As String
        Dim lCurXMLDoc As XMLDocument.XMLDoc
        Dim aLGrObj As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase

        ' An empty pattern becomes "*", which Like matches with every theme name; nodes without a
        ' theme are never returned.
        If ThemeName = "" Then ThemeName = "*"
        If RObjects = ReportObjects.CurrentXMLDoc Then
            ' Only non-null attached objects are used, and each must convert to TORTERIOGraphNode;
            ' otherwise CType throws out of this function.
            For Each lGrObj In XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                ' Attached objects are read as TORTERIOGraphNode to reach their theme.
                If Not lGrObj.AttachedObjects Is Nothing Then
                    'TORTERIOGraphNode? oder Gehts auch ohne?
                    If CType(lGrObj.AttachedObjects, TORTERIOGraphNode).Theme IsNot Nothing Then
                        If CType(lGrObj.AttachedObjects, TORTERIOGraphNode).Theme.ThemeName Like ThemeName Then
                            lNodeArr.Add(lGrObj.AttachedObjects)
                        End If
                    End If
                End If
            Next
        ElseIf RObjects = ReportObjects.Selected Then
            For Each lSGrObj In XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects
                If Not lSGrObj.AttachedObjects Is Nothing Then
                    'TORTERIOGraphNode? oder Gehts auch ohne?
                    If CType(lSGrObj.AttachedObjects, TORTERIOGraphNode).Theme IsNot Nothing Then
                        If CType(lSGrObj.AttachedObjects, TORTERIOGraphNode).Theme.ThemeName Like ThemeName Then
                            lNodeArr.Add(lSGrObj.AttachedObjects)
                        End If
                    End If
                End If
            Next
        ElseIf RObjects = ReportObjects.AllObjects Then
            lDwfColl = New System.Collections.Specialized.StringCollection()
            ' Collects the .dwf files below the project's DWF root; each is paired with the .xml
            ' file of the same name.
            XMLDataCollector.EnumFiles(XMLProject.ActiveProject.RootDWFPath, lDwfColl, "*.dwf;")
            For i = 0 To lDwfColl.Count - 1
                sFN = lDwfColl.Item(i)
                ' Replaces the last three characters, so Plan.dwf becomes Plan.xml.
                sFN = sFN.Substring(0, sFN.Length - 3) & "xml"
                ' Documents already open as main or current are reused with their in-memory state;
                ' any other is loaded from disk.
                If sFN = XMLDocument.XMLDoc.MainXMLDoc.XMLPath Then
                    lCurXMLDoc = XMLDocument.XMLDoc.MainXMLDoc
                ElseIf sFN = XMLDocument.XMLDoc.CurrentXMLDoc.XMLPath Then
                    lCurXMLDoc = XMLDocument.XMLDoc.CurrentXMLDoc
                Else
                    lCurXMLDoc = XMLDocument.XMLDoc.LoadFromXML(sFN, False, True, False)
                End If
                ' A Nothing document, graph or object list is skipped.
                If Not lCurXMLDoc Is Nothing Then
                    If Not lCurXMLDoc.GraphDoc Is Nothing Then
                        If Not lCurXMLDoc.GraphDoc.GraphObjects Is Nothing Then
                            For Each aLGrObj In lCurXMLDoc.GraphDoc.GraphObjects
                                If Not aLGrObj.AttachedObjects Is Nothing Then
                                    'TORTERIOGraphNode? oder Gehts auch ohne?
                                    If CType(aLGrObj.AttachedObjects, TORTERIOGraphNode).Theme IsNot Nothing Then
                                        If CType(aLGrObj.AttachedObjects, TORTERIOGraphNode).Theme.ThemeName Like ThemeName Then
                                            lNodeArr.Add(aLGrObj.AttachedObjects)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        End If
        ' Nodes in the order visited; an RObjects value not handled above gives an empty list.
        Return lNodeArr
    End Function

    ''' <summary>
    ''' Loads Pattern anew for each matching object, fills its annotations and saves a copy per
    ''' object to OutWML. Any error outside a single annotation ends the run with a message, and
    ''' reports already saved stay on disk.
    ''' </summary>
    Public Shared Sub BuildReport(ByVal Pattern As String, ByVal OutWML As String, ByVal RObjects As ReportObjects, ByVal ThemeName As String, ByVal TFEnabled As Boolean, _
                                    ByVal TFDelimiter As String, ByVal TFAlign As Integer, ByVal TFName As String, ByVal TFShowTime As Boolean, Optional ByVal SupressEmpty As Boolean = True)
        Dim lXMLWmlDoc As System.Xml.XmlDocument
        Dim lAttachedObject As TORTERIOGraphNode
        Dim lAMLs As System.Xml.XmlNodeList
        Dim lObjNodes As System.Collections.ArrayList
        Dim i As Integer
        Dim lAMLNode As WmlAnnotation
        Dim cName As String
        Dim lTheme As String
        Dim lArr() As String
        Dim lValue As String
        Dim sSaveFN As String
        Dim lCount As Integer = 1
        Dim sCOB As String
        Dim sDWF As String
        Dim sFN As String
        Dim sDT As String
        Dim sTS As String


        Try
            lXMLWmlDoc = New System.Xml.XmlDocument
            lXMLWmlDoc.XmlResolver = Nothing
            ' Taken once, so all reports of one run share the same timestamp.
            sCOB = Format(Now, "yyyyMMdd_HHmm")
            ' File name of the template after the last backslash; its first two dot-separated
            ' parts later serve as base name and extension.
            sDWF = Pattern.Substring(Pattern.LastIndexOf("\") + 1)
            If ThemeName Is Nothing OrElse ThemeName.Length = 0 Then ThemeName = "*"
            lXMLWmlDoc.Load(Pattern)
            lAMLs = lXMLWmlDoc.GetElementsByTagName("aml:annotation")
            If Not OutWML.EndsWith("\") Then OutWML = OutWML & "\"

            ' This first load only tests for annotations; a template without any produces no
            ' reports.
            If lAMLs.Count > 0 Then
                lObjNodes = New ArrayList
                lObjNodes = GetNodes4Report(RObjects, ThemeName)
                For Each lAttachedObject In lObjNodes
                    ' ThemeName is never empty here, so each node is filtered by ThemeStr Like
                    ' ThemeName.
                    If ThemeName.Length = 0 OrElse lAttachedObject.ThemeStr Like ThemeName Then
                        ' Each object fills the template as written. An annotation keeps the
                        ' template's text unless this object supplies a value for it.
                        lXMLWmlDoc.Load(Pattern)
                        lAMLs = lXMLWmlDoc.GetElementsByTagName("aml:annotation")
                        For i = 0 To lAMLs.Count - 1
                            Try
                                lAMLNode = New WmlAnnotation(lAMLs.Item(i))
                                If lAMLNode.ErrState = 0 AndAlso lAMLNode.ContainsText Then
                                    cName = lAMLNode.AnnotationName
                                    lTheme = ""
                                    If cName.Length > 0 Then
                                        ' A double underscore marks a theme prefix: Pipe__Diameter
                                        ' splits on single underscores into Pipe, empty, Diameter,
                                        ' giving theme Pipe and field Diameter. Only text before
                                        ' the first underscore is the theme, so My_Theme__Field
                                        ' gives theme My.
                                        If cName.Contains("__") Then
                                            lArr = cName.Split("_"c)
                                            lTheme = lArr(0)
                                            cName = lArr(lArr.Length - 1)
                                        End If
                                        ' An annotation with a theme is filled only for nodes of
                                        ' exactly that theme; one without a theme is filled for
                                        ' any node.
                                        If lTheme.Length = 0 OrElse lAttachedObject.ThemeStr = lTheme Then
                                            lValue = lAttachedObject.ThemeFieldValColl.Item(cName)
                                            If lValue IsNot Nothing Then
                                                lAMLNode.Text = lValue
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                        ' Creates the output folder on first use.
                        If Not System.IO.Directory.Exists(OutWML & "\") Then System.IO.Directory.CreateDirectory(OutWML & "\")
                        sFN = ""
                        If TFEnabled = True Then

                            ' Appending an empty string turns a Nothing field value into an empty
                            ' string, which then becomes kein_Feldwert.
                            sDT = lAttachedObject.ThemeFieldValColl.Item(TFName) & ""
                            sTS = IIf(Not TFShowTime, sCOB, "") 'Wenn Zeitstempel enthalten ist, muss er vorher raus und sonst entfällt er!
                            If sDT = String.Empty Then sDT = "kein_Feldwert"
                            Dim Rep As String = "[\\ \/ : * \? "" < > |]"
                            ' Backslash, slash, colon, asterisk, question mark, quote, angle
                            ' brackets, bar and space are replaced by spaces; a CR LF pair also
                            ' becomes one space.
                            sDT = Regex.Replace(sDT, Rep, " ")
                            sDT = sDT.Replace(Chr(13) & Chr(10), " ")

                            ' TFAlign 0 puts the field value first, any other value puts it after
                            ' the template base name. With value A1, delimiter _ and template
                            ' Plan.xml: A1_~~~LFNR~~~_Plan.xml or Plan_A1_~~~LFNR~~~.xml.
                            If TFAlign = 0 Then
                                sFN = sDT & TFDelimiter & "~~~LFNR~~~" & TFDelimiter & sDWF.Split("."c)(0) & "." & sDWF.Split("."c)(1)
                            Else
                                sFN = sDWF.Split("."c)(0) & TFDelimiter & sDT & TFDelimiter & "~~~LFNR~~~." & sDWF.Split("."c)(1)
                            End If

                            'Wenn kein Zeitstempel --> Vorsatz eintragen
                            If TFShowTime = False Then sFN = sCOB & TFDelimiter & sFN
                            ' If the name without the placeholder and its leading delimiter is
                            ' free, e.g. A1_Plan.xml, that name is used. Otherwise the placeholder
                            ' takes the first counter from 1 that gives a free name, e.g.
                            ' A1_1_Plan.xml.
                            If System.IO.File.Exists(OutWML & sFN.Replace(TFDelimiter & "~~~LFNR~~~", "")) = True Then
                                Dim lngFNErh As Integer = 1
                                While System.IO.File.Exists(OutWML & sFN.Replace("~~~LFNR~~~", lngFNErh))
                                    lngFNErh += 1
                                End While
                                sFN = sFN.Replace("~~~LFNR~~~", lngFNErh)
                            Else
                                sFN = sFN.Replace(TFDelimiter & "~~~LFNR~~~", "")
                            End If
                            sFN = OutWML & sFN
                        Else
                            ' Numbered by lCount, which rises only when a report is saved; with
                            ' pattern * and Plan.xml the third report is named
                            ' timestamp_ALL_Plan_0003.xml.
                            sFN = OutWML & sCOB & "_" & ThemeName.Replace("*", "ALL") & "_" & sDWF.Split("."c)(0) & "_" & Format(lCount, "#0000") & "." & sDWF.Split("."c)(1)
                        End If
                        lXMLWmlDoc.Save(sFN)
                        lCount += 1
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Berichterstellen!", MsgBoxStyle.Critical, "Berichte...")
        End Try


    End Sub
End Class
