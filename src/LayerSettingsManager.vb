Imports System.Drawing
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Windows.Forms
Imports TORTERIO.TORTERIO2DEngine.TORTERIOLayers

''' <summary>
''' Shared store of layer settings and setting groups, keyed by upper-cased name. They are read from
''' and written to binary-serialized *.xml files in m_RootPath, with groups in its "Gruppen"
''' subfolder. The class also builds the tool strip buttons that toggle the settings and applies
''' each setting's Status to the DWF layer document and the graph layers. Status On means the
''' matched DWF layers are hidden and the matched graph layers are made unprintable.
''' </summary>
Public Class LayerSettingsManager
    ''' <summary>
    ''' FindAndSetRootPath uses this subfolder when the search starts in the application data
    ''' folder; ProjectLayerSettingsFolder is used for every other folder.
    ''' </summary>
    Public Const LayerSettingsFolder = "LayerSettings"
    Public Const ProjectLayerSettingsFolder = "_Projekt_AppData\LayerSettings"

    ''' <summary>
    ''' Serialization binder given to the BinaryFormatter for each file read. It maps the stored
    ''' type name onto a type of this assembly and ignores the stored assembly name. Any type not
    ''' listed makes Deserialize throw, so the load methods stop and return False.
    ''' </summary>
    Private Class LayerSettingBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' The checks run in order: exact legacy names, a Like pattern for generic lists, the full
        ''' names of the current types, and then two list prefixes. All comparisons are
        ''' case-insensitive because both sides are lower-cased.
        ''' </summary>
        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            Dim tI = typeName.ToLower
            If tI = "torterio.LayerSetting".ToLower Then Return GetType(LayerSetting)
            If tI = "TORTERIO.LayerSettingGroup".ToLower Then Return GetType(LayerSettingGroup)
            If tI = "TORTERIO.LayerSettingStatusEnum".ToLower Then Return GetType(LayerSettingStatusEnum)
            If tI = "TORTERIO.LayerSettingRKVView".ToLower Then Return GetType(LayerSettingRKVView)
            If tI = "System.Collections.Generic.List`1[[TORTERIO.LayerSettingRKVView, RKV-View, Version=2.1.4119.23430, Culture=neutral, PublicKeyToken=null]]".ToLower Then Return GetType(List(Of LayerSettingRKVView))
            ' Like treats each '*' as any run of characters, so any assembly-qualified generic
            ' List whose argument name contains LayerSettingRKVView binds to List(Of
            ' LayerSettingRKVView).
            If typeName.ToLower Like "System.Collections.Generic.List*TORTERIO.LayerSettingRKVView*".ToLower Then Return GetType(List(Of LayerSettingRKVView))
            ' Nur die Typen, die die Dateien enthalten; jeder andere Typ wird abgewiesen.
            For Each t In {GetType(LayerSetting), GetType(LayerSettingGroup), GetType(LayerSettingStatusEnum), GetType(LayerSettingRKVView), GetType(Bitmap)}
                ' Matches files written with the current type names. Bitmap is on the list so that
                ' serialized images inside the settings can be resolved.
                If tI = t.FullName.ToLower Then Return t
            Next
            ' Only the start of the name is compared, so the assembly qualifier that follows the
            ' comma can be anything.
            If tI.StartsWith("system.collections.generic.list`1[[torterio.xmlstructure.layersettingrkvview,") Then Return GetType(List(Of LayerSettingRKVView))
            If tI.StartsWith("system.collections.generic.list`1[[system.string,") Then Return GetType(List(Of String))
            ' Rejecting here aborts the Deserialize call of the whole file.
            Throw New SerializationException("Typ nicht erlaubt: " & typeName)
        End Function
    End Class


    ''' <summary>
    ''' Keys are upper-cased file names (when loaded) or upper-cased setting names (when added).
    ''' Lookups that upper-case their argument are therefore case-insensitive; RemoveSetting(Key) is
    ''' not, because it uses the key as given.
    ''' </summary>
    Private Shared m_Settings As New Dictionary(Of String, LayerSetting)
    ''' <summary>
    ''' Same keying as m_Settings, except that the built-in system groups are keyed by their enum
    ''' name as declared.
    ''' </summary>
    Private Shared m_Groups As New Dictionary(Of String, LayerSettingGroup)

    ''' <summary>
    ''' Stays Nothing until InitLayerSettings runs. While it is Nothing, FindAndSetRootPath does
    ''' nothing and returns Nothing.
    ''' </summary>
    Private Shared m_RootPath As String
    Private Shared m_RootPathGroups As String
    ''' <summary>
    ''' Optional. When it is Nothing, RefreshToolBar builds nothing, and the tooltip handlers are
    ''' never attached to any visible item.
    ''' </summary>
    Private Shared m_ToolStrip As ToolStrip = Nothing

    ''' <summary>
    ''' Used late-bound: ApplyLayerSettings reads its DWFLayerListCollection and calls its
    ''' SetLayerVisible method without compile-time type checks.
    ''' </summary>
    Private Shared m_DWFLayerDoc As Object
    ''' <summary>
    ''' Holds the Frozen state each graph layer had before a setting's RKVVLayerView changed it,
    ''' keyed by layer name. The next ApplyLayerSettings restores these states and then clears the
    ''' dictionary.
    ''' </summary>
    Private Shared m_RKVVLayerViewSetting As New Dictionary(Of String, LayerSettingRKVView)

    Private Shared m_ToolTipMain As ToolTip = Nothing

    ''' <summary>
    ''' Raised at the end of every ApplyLayerSettings call that does not fail, with Nothing as both
    ''' sender and arguments.
    ''' </summary>
    Public Shared Event RequestRedraw(sender As Object, e As EventArgs)


    ''' <summary>
    ''' The setter replaces the shared dictionary that every method here reads through m_Settings. A
    ''' dictionary assigned here should therefore already use upper-cased keys.
    ''' </summary>
    Public Shared Property LayerSettings As Dictionary(Of String, LayerSetting)
        Get
            Return m_Settings
        End Get
        Set(value As Dictionary(Of String, LayerSetting))
            m_Settings = value
        End Set
    End Property
    Public Shared Property LayerSettingGroups As Dictionary(Of String, LayerSettingGroup)
        Get
            Return m_Groups
        End Get
        Set(value As Dictionary(Of String, LayerSettingGroup))
            m_Groups = value
        End Set
    End Property
    ''' <summary>
    ''' Builds a new dictionary on each call. Adding or removing entries in it leaves m_Groups
    ''' unchanged, but the group objects themselves are shared.
    ''' </summary>
    Public Shared ReadOnly Property LayerSettingGroupsNoneSystem As Dictionary(Of String, LayerSettingGroup)
        Get
            Dim Dic As New Dictionary(Of String, LayerSettingGroup)
            If m_Groups IsNot Nothing Then
                For Each kvp In m_Groups
                    If kvp.Value.IsSystem = False Then
                        Dic.Add(kvp.Key, kvp.Value)
                    End If
                Next
            End If
            Return Dic
        End Get
    End Property

    ''' <summary>
    ''' Must run before the load, save and tool strip methods, because it sets both root paths. Item
    ''' tooltips are switched off because the hover handlers show them through toolTipMain for the
    ''' whole strip instead.
    ''' </summary>
    Public Shared Sub InitLayerSettings(ToolStrip As ToolStrip, DWFLayerMDIDoc As Object, rootPath As String, toolTipMain As ToolTip)
        m_ToolStrip = ToolStrip
        m_DWFLayerDoc = DWFLayerMDIDoc
        m_RootPath = rootPath
        m_RootPathGroups = IO.Path.Combine(m_RootPath, "Gruppen")
        m_ToolTipMain = toolTipMain
        If (m_ToolStrip IsNot Nothing) Then
            m_ToolStrip.ShowItemToolTips = False
        End If
        ' Or evaluates both operands, so settings are loaded even when the group load fails. The
        ' tool strip is rebuilt if at least one of the two loads succeeded.
        If LoadSettingGroups() Or LoadSettings() Then
            RefreshToolBar()
        Else
            'no settings then nothing to do
        End If
    End Sub

    ''' <summary>
    ''' Walks upward from startPath looking for a folder whose settings subfolder holds *.xml files,
    ''' and returns those files. The search stops at the project's RootDWFPath or at the drive root
    ''' and then falls back to appDataPath. Example: with root "D:\P\Plans\", a start at
    ''' D:\P\Plans\A checks A\_Projekt_AppData\LayerSettings, then
    ''' Plans\_Projekt_AppData\LayerSettings, then appDataPath\LayerSettings. The folder found
    ''' becomes the new root even when it is empty.
    ''' </summary>
    Public Shared Function FindAndSetRootPath(startPath As String, appDataPath As String) As String()
        Dim sRet As String() = Nothing

        If Directory.Exists(startPath) AndAlso m_RootPath IsNot Nothing Then
            ' A plain string comparison of the whole path, so a trailing backslash on only one
            ' side makes the two paths count as different.
            Dim isAppDataPath = startPath.ToLower = appDataPath.ToLower
            Dim xmlPath As String
            If isAppDataPath Then
                xmlPath = IO.Path.Combine(startPath, LayerSettingsFolder)
            Else
                xmlPath = IO.Path.Combine(startPath, ProjectLayerSettingsFolder)
            End If
            If Directory.Exists(xmlPath) Then sRet = Directory.GetFiles(xmlPath, "*.xml")

            ' In the application data folder the upward search ends even without files, so that
            ' folder becomes the root through the Else branch. Its missing Gruppen folder is then
            ' created by LoadSettingGroups.
            If (sRet Is Nothing OrElse sRet?.Count = 0) AndAlso Not isAppDataPath Then
                'no XMLFiles or detected in an DWF folder -> recurse upwards
                Dim info = Directory.GetParent(startPath)
                ' The trailing backslash is trimmed before comparing. XMLProject.ActiveProject
                ' must be set whenever the search has to move upward.
                If info Is Nothing OrElse startPath.ToLower = XMLProject.ActiveProject.RootDWFPath.TrimEnd("\"c).ToLower Then
                    sRet = FindAndSetRootPath(appDataPath, appDataPath)
                Else
                    sRet = FindAndSetRootPath(info.FullName, appDataPath)
                End If
            Else
                'xmlfiles get in a specific path
                If m_RootPath?.ToLower <> xmlPath.ToLower OrElse m_RootPathGroups?.ToLower <> IO.Path.Combine(xmlPath, "Gruppen").ToLower Then
                    m_RootPath = xmlPath
                    m_RootPathGroups = IO.Path.Combine(m_RootPath, "Gruppen")
                    m_Settings.Clear()
                    m_Groups.Clear()
                    LoadSettingGroups()
                    LoadSettings()
                    RefreshToolBar()
                Else
                    'no need to load files twice for same root path
                End If
            End If
        End If

        Return sRet
    End Function


    ''' <summary>
    ''' Deserializes each *.xml directly in m_RootPath as a LayerSetting; GetFiles does not look
    ''' into the Gruppen subfolder. A key that is already present is kept, so in-memory settings win
    ''' over files. The first file that fails stops the loop and returns False, and settings loaded
    ''' before it stay in the dictionary.
    ''' </summary>
    Public Shared Function LoadSettings() As Boolean
        Try
            Dim asFiles = Directory.GetFiles(m_RootPath, "*.xml")
            Dim bin As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            For Each filename In asFiles
                Dim fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
                bin.Binder = New LayerSettingBinder
                Dim setting = DirectCast(bin.Deserialize(fs), LayerSetting)
                fs.Close()
                fs.Dispose()
                'nur einmal laden sonst werden doppelte angezeigt
                Dim keyIdx = IO.Path.GetFileNameWithoutExtension(filename).ToUpper
                If Not m_Settings.ContainsKey(keyIdx) Then m_Settings.Add(keyIdx, setting)
            Next

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adds one built-in group per SystemGroups value before reading any file. A group file named
    ''' after a system group, for example XREF.xml, is therefore skipped, because its key is already
    ''' taken. Returns False on the first failure, as LoadSettings does.
    ''' </summary>
    Public Shared Function LoadSettingGroups() As Boolean
        Try
            If Not Directory.Exists(m_RootPathGroups) Then Directory.CreateDirectory(m_RootPathGroups)
            Dim asFiles = Directory.GetFiles(m_RootPathGroups, "*.xml")
            Dim bin As New Runtime.Serialization.Formatters.Binary.BinaryFormatter

            For Each enumVal In [Enum].GetValues(GetType(LayerSettingGroup.SystemGroups))
                Dim KeyIdx = [Enum].GetName(GetType(LayerSettingGroup.SystemGroups), enumVal)
                If Not m_Groups.ContainsKey(KeyIdx) Then
                    m_Groups.Add(KeyIdx, LayerSettingGroup.GetSystemGroup(CType(enumVal, LayerSettingGroup.SystemGroups)))
                End If
            Next
            ' Guarantees the XREF group that CreateXrefSettings assigns to the settings it
            ' generates.
            If Not m_Groups.ContainsKey(LayerSettingGroup.SystemGroups.XREF.ToString) Then
                m_Groups.Add(LayerSettingGroup.SystemGroups.XREF.ToString, LayerSettingGroup.GetSystemGroup(LayerSettingGroup.SystemGroups.XREF))
            End If

            For Each filename In asFiles
                Dim fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
                bin.Binder = New LayerSettingBinder
                Dim setting = DirectCast(bin.Deserialize(fs), LayerSettingGroup)
                fs.Close()
                fs.Dispose()
                'nur einmal laden sonst etwerden doppelte angezeigt
                Dim KeyIdx = IO.Path.GetFileNameWithoutExtension(filename).ToUpper
                If Not m_Groups.ContainsKey(KeyIdx) Then m_Groups.Add(KeyIdx, setting)
            Next

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Writes each non-system setting to Name &amp; ".xml", so the file name comes from Name and
    ''' not from the dictionary key. An error on one setting is swallowed and the loop continues, so
    ''' True does not mean every file was written. False comes only from failing to create the
    ''' folder.
    ''' </summary>
    Public Shared Function SaveSettings() As Boolean
        Try
            If Not Directory.Exists(m_RootPath) Then Directory.CreateDirectory(m_RootPath)
            Dim bin As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            For Each [option] In m_Settings.Values
                Try
                    ' System settings, such as the generated XREF ones, are never written to disk.
                    If [option].IsSystem = False Then
                        Dim filename = IO.Path.Combine(m_RootPath, [option].Name & ".xml")
                        If File.Exists(filename) Then File.Delete(filename)
                        Dim fs As New System.IO.FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
                        bin.Serialize(fs, [option])
                        fs.Close()
                    End If
                Catch ex As Exception
                End Try
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Single-setting form of SaveSettings. It also returns True when the write itself fails,
    ''' because that exception is swallowed by the inner Try.
    ''' </summary>
    Public Shared Function SaveSetting(setting As LayerSetting) As Boolean
        Try
            If Not Directory.Exists(m_RootPath) Then Directory.CreateDirectory(m_RootPath)
            Try
                If setting.IsSystem = False Then
                    Dim bin As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                    Dim filename = IO.Path.Combine(m_RootPath, setting.Name & ".xml")
                    If File.Exists(filename) Then File.Delete(filename)
                    Dim fs As New System.IO.FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
                    bin.Serialize(fs, setting)
                    fs.Close()
                End If
            Catch ex As Exception
            End Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes one non-system group to the Gruppen folder. As in SaveSetting, a failed write still
    ''' returns True.
    ''' </summary>
    Public Shared Function SaveSettingGroups(group As LayerSettingGroup) As Boolean
        Try
            If Not Directory.Exists(m_RootPathGroups) Then Directory.CreateDirectory(m_RootPathGroups)
            Try
                Dim bin As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                If group.IsSystem = False Then
                    Dim filename = IO.Path.Combine(m_RootPathGroups, group.Name & ".xml")
                    If File.Exists(filename) Then File.Delete(filename)
                    Dim fs As New System.IO.FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
                    bin.Serialize(fs, group)
                    fs.Close()
                End If
            Catch ex As Exception
            End Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every non-system group. An error on one group is swallowed and the loop continues.
    ''' </summary>
    Public Shared Function SaveSettingGroups() As Boolean
        Try
            If Not Directory.Exists(m_RootPathGroups) Then Directory.CreateDirectory(m_RootPathGroups)
            Dim bin As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            For Each [option] In m_Groups.Values
                Try
                    If [option].IsSystem = False Then
                        Dim filename = IO.Path.Combine(m_RootPathGroups, [option].Name & ".xml")
                        If File.Exists(filename) Then File.Delete(filename)
                        Dim fs As New System.IO.FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
                        bin.Serialize(fs, [option])
                        fs.Close()
                    End If
                Catch ex As Exception
                End Try
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns Nothing when the name already exists in any letter case. The new setting is neither
    ''' saved nor shown until SaveSetting and RefreshToolBar are called.
    ''' </summary>
    Public Shared Function AddSetting(Name As String) As LayerSetting
        If Not m_Settings.ContainsKey(Name.ToUpper) Then
            m_Settings.Add(Name.ToUpper, New LayerSetting)
            m_Settings(Name.ToUpper).Name = Name
            Return m_Settings(Name.ToUpper)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns an existing setting unchanged. A new setting uses the name as its Name, Description
    ''' and IconShortText.
    ''' </summary>
    Public Shared Function AddGetSetting(Name As String) As LayerSetting
        If Not m_Settings.ContainsKey(Name.ToUpper) Then
            m_Settings.Add(Name.ToUpper, New LayerSetting)
            m_Settings(Name.ToUpper).Name = Name
            m_Settings(Name.ToUpper).Description = Name
            m_Settings(Name.ToUpper).IconShortText = Name
            Return m_Settings(Name.ToUpper)
        Else
            Return m_Settings(Name.ToUpper)
        End If
    End Function
    ''' <summary>
    ''' Same contract as AddSetting: Nothing on a duplicate, nothing saved, no tool strip refresh.
    ''' </summary>
    Public Shared Function AddSettingGroup(Name As String) As LayerSettingGroup
        If Not m_Groups.ContainsKey(Name.ToUpper) Then
            m_Groups.Add(Name.ToUpper, New LayerSettingGroup)
            m_Groups(Name.ToUpper).Name = Name
            Return m_Groups(Name.ToUpper)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Moves the file, re-keys the dictionary entry and rewrites the file so that the stored Name
    ''' matches. A change that only alters letter case, such as "abc" to "ABC", returns False
    ''' because both names give the same key. File.Move is not inside a Try, so its exceptions reach
    ''' the caller before the dictionary is touched.
    ''' </summary>
    Public Shared Function RenameSetting(OldName As String, NewName As String) As Boolean
        If m_Settings.ContainsKey(OldName.ToUpper) AndAlso Not m_Settings.ContainsKey(NewName.ToUpper) Then
            Dim oldfilename = IO.Path.Combine(m_RootPath, OldName & ".xml")
            Dim newFilename = IO.Path.Combine(m_RootPath, NewName & ".xml")

            If File.Exists(oldfilename) Then File.Move(oldfilename, newFilename)

            Dim setting = m_Settings(OldName.ToUpper)
            m_Settings.Remove(OldName.ToUpper)
            m_Settings.Add(NewName.ToUpper, setting)
            setting.Name = NewName
            SaveSetting(setting)

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same steps as RenameSetting. In addition, every setting whose Group equals the old name,
    ''' ignoring case, is pointed at the new name and saved again.
    ''' </summary>
    Public Shared Function RenameSettingGroup(OldName As String, NewName As String) As Boolean
        If m_Groups.ContainsKey(OldName.ToUpper) AndAlso Not m_Groups.ContainsKey(NewName.ToUpper) Then
            Dim oldfilename = IO.Path.Combine(m_RootPathGroups, OldName & ".xml")
            Dim newFilename = IO.Path.Combine(m_RootPathGroups, NewName & ".xml")

            If File.Exists(oldfilename) Then File.Move(oldfilename, newFilename)
            Dim Group = m_Groups(OldName.ToUpper)
            m_Groups.Remove(OldName.ToUpper)
            m_Groups.Add(NewName.ToUpper, Group)
            Group.Name = NewName
            SaveSettingGroups(Group)

            If m_Settings IsNot Nothing Then
                For Each setting In m_Settings.Values
                    If setting.Group IsNot Nothing AndAlso setting.Group.ToUpper = OldName.ToUpper Then
                        setting.Group = NewName
                        SaveSetting(setting)
                    End If
                Next
            End If
            Return True
        Else
            Return False

        End If
    End Function

    ''' <summary>
    ''' The key must be the exact dictionary key, normally the upper-cased name. The file is deleted
    ''' before the entry is removed. File.Delete does not fail for a missing file, so settings
    ''' without a file, such as the system ones, can still be removed while the root folder exists.
    ''' </summary>
    Public Shared Function RemoveSetting(Key As String) As Boolean
        Try
            If Not m_Settings.ContainsKey(Key) Then Return False
            Dim filename = IO.Path.Combine(m_RootPath, m_Settings(Key).Name & ".xml")
            IO.File.Delete(filename)
            Return m_Settings.Remove(Key)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Iterates a copy, because RemoveSetting changes m_Settings and enumerating a dictionary while
    ''' it changes throws. The result of each removal is ignored, so the method returns True unless
    ''' something throws.
    ''' </summary>
    Public Shared Function RemoveSettingByGroup(group As String) As Boolean
        Try
            Dim result As Boolean = True
            Dim LayerSettingsCopy = New Dictionary(Of String, LayerSetting)(m_Settings)

            For Each kvp As KeyValuePair(Of String, LayerSetting) In LayerSettingsCopy
                If kvp.Value.Group IsNot Nothing AndAlso kvp.Value.Group.ToLower = group.ToLower Then
                    RemoveSetting(kvp.Key)
                End If
            Next
            Return result
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes only the group and its file. Settings whose Group still names it are left unchanged;
    ''' RefreshToolBar then shows them as loose buttons.
    ''' </summary>
    Public Shared Function RemoveSettingGroup(Key As String) As Boolean
        Try
            If Not m_Groups.ContainsKey(Key) Then Return False
            Dim filename = IO.Path.Combine(m_RootPathGroups, m_Groups(Key).Name & ".xml")
            IO.File.Delete(filename)
            Return m_Groups.Remove(Key)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Relies on Setting.Key matching the dictionary key.
    ''' </summary>
    Public Shared Function RemoveSetting(Setting As LayerSetting) As Boolean
        Return RemoveSetting(Setting.Key)
    End Function

    Public Shared Function RemoveSettingGroup(Setting As LayerSettingGroup) As Boolean
        ' Relies on Setting.Key matching the dictionary key in m_Groups.
        Return RemoveSettingGroup(Setting.Key)
    End Function

    ''' <summary>
    ''' Shared setup for buttons and menu items. It has no declared return type, so the result is an
    ''' Object that callers assign late-bound. Tag holds the setting, which the click, highlight and
    ''' sync code read back. Hover and leave handlers are always attached; the click handler only
    ''' when asked for.
    ''' </summary>
    Protected Shared Function CreateLayerSettingItem(item As ToolStripItem, layerSetting As LayerSetting, Optional addClickHandler As Boolean = True)
        If item IsNot Nothing AndAlso layerSetting IsNot Nothing Then
            item.Name = layerSetting.Name
            item.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
            item.Text = layerSetting.IconShortText
            item.ToolTipText = layerSetting.Description
            item.Tag = layerSetting
            If addClickHandler Then AddHandler item.Click, AddressOf ToolStripButtonClicked
            AddHandler item.MouseHover, AddressOf ToolStripButtonMouseHover
            AddHandler item.MouseLeave, AddressOf ToolStripButtonMouseLeave
        End If
        Return item
    End Function
    ''' <summary>
    ''' Returns Nothing for a Nothing setting or when ShowIcon is False, so callers must check.
    ''' CheckOnClick flips the check mark at once, while the Status itself is toggled later through
    ''' the timer.
    ''' </summary>
    Public Shared Function GetLayerSettingButton(layerSetting As LayerSetting, Optional addClickHandler As Boolean = True) As ToolStripButton
        Dim button As ToolStripButton = Nothing
        If layerSetting IsNot Nothing AndAlso layerSetting.ShowIcon Then
            button = CreateLayerSettingItem(New ToolStripButton(layerSetting.IconShortText, layerSetting.Icon), layerSetting, addClickHandler)
            button.CheckOnClick = True
            button.Checked = layerSetting.Status = LayerSettingStatusEnum.On
        End If
        Return button
    End Function

    ''' <summary>
    ''' Menu-item version of GetLayerSettingButton, used for settings placed inside a group
    ''' drop-down. It also returns Nothing for hidden settings.
    ''' </summary>
    Public Shared Function GetLayerSettingMeunuItem(layerSetting As LayerSetting, Optional addClickHandler As Boolean = True) As ToolStripMenuItem
        Dim button As ToolStripMenuItem = Nothing
        If layerSetting IsNot Nothing AndAlso layerSetting.ShowIcon Then
            button = CreateLayerSettingItem(New ToolStripMenuItem(layerSetting.IconShortText, layerSetting.Icon), layerSetting, addClickHandler)
            button.CheckOnClick = True
            button.Checked = layerSetting.Status = LayerSettingStatusEnum.On
        End If
        Return button
    End Function

    ''' <summary>
    ''' Rebuilds the XREF settings from the current DWF layer names. Settings of every system group
    ''' are removed first. Layers named "xref|layer" are grouped by the text before the first "|".
    ''' Marker layers of the form "XREF-$-name-$-display[-$-inaktiv]" supply a display text and a
    ''' start state. Only xrefs that have "|" layers get a setting.
    ''' </summary>
    Public Shared Sub CreateXrefSettings(dwfLayers As Object)
        Try
            For Each enumVal In [Enum].GetValues(GetType(LayerSettingGroup.SystemGroups))
                Dim KeyIdx = [Enum].GetName(GetType(LayerSettingGroup.SystemGroups), enumVal)
                RemoveSettingByGroup(KeyIdx)
            Next

            ' The removal above runs first, so passing Nothing clears the generated settings
            ' without rebuilding the tool strip.
            If dwfLayers Is Nothing Then Return

            Dim xrefLayerFiles As New Dictionary(Of String, List(Of String))
            ' Values are anonymous-type objects, read back late-bound through DisplayName,
            ' Inactive and LayerName.
            Dim xrefLayerDetail As New Dictionary(Of String, Object)

            Dim XREFLayerSearchStringPrefix As String = "XREF-$-"
            Dim XREFLayerSearchString As String = "-$-"

            For Each level In dwfLayers
                Dim layerName As String = level.Name
                If layerName.Contains("|") Then
                    Dim xrefName = layerName.Substring(0, layerName.IndexOf("|"))
                    If Not xrefLayerFiles.ContainsKey(xrefName) Then
                        xrefLayerFiles.Add(xrefName, New List(Of String))
                    End If
                    xrefLayerFiles(xrefName).Add(layerName)
                End If
                ' Example: "XREF-$-Base-$-Ground-$-inaktiv" gives the name "Base" (index 7 to 11),
                ' the display text "Ground" and Inactive True. Without the third "-$-", the
                ' display text runs to the end of the name and Inactive stays False.
                If layerName.StartsWith(XREFLayerSearchStringPrefix) Then
                    Try
                        Dim idxBeginXRefName = layerName.IndexOf(XREFLayerSearchStringPrefix) + XREFLayerSearchStringPrefix.Length
                        Dim idxEndXRefName = layerName.IndexOf(XREFLayerSearchString, idxBeginXRefName)
                        If idxEndXRefName <> -1 Then
                            Dim idxBeginXRefDisplayName = layerName.IndexOf(XREFLayerSearchString, idxEndXRefName + XREFLayerSearchString.Length)
                            Dim xRefName = layerName.Substring(idxBeginXRefName, idxEndXRefName - idxBeginXRefName)
                            Dim xRefIsInactive As Boolean = False
                            If idxBeginXRefDisplayName = -1 Then idxBeginXRefDisplayName = layerName.Length
                            Dim xRefDisplayName = layerName.Substring(idxEndXRefName + XREFLayerSearchString.Length, idxBeginXRefDisplayName - (idxEndXRefName + XREFLayerSearchString.Length))
                            If idxBeginXRefDisplayName <> layerName.Length Then
                                Dim xRefIsActiveText = layerName.Substring(idxBeginXRefDisplayName + XREFLayerSearchString.Length)
                                If xRefIsActiveText.ToLower = "inaktiv".ToLower Then
                                    xRefIsInactive = True
                                End If
                            End If
                            ' When several marker layers name the same xref, the last one read
                            ' wins.
                            If Not xrefLayerDetail.ContainsKey(xRefName) Then xrefLayerDetail.Add(xRefName, Nothing)
                            xrefLayerDetail(xRefName) = New With {.DisplayName = xRefDisplayName, .Inactive = xRefIsInactive, .LayerName = layerName}
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next

            For Each xrefFile In xrefLayerFiles
                ' If a user setting already has this name, it is reused and turned into a system
                ' XREF setting.
                Dim setting = AddGetSetting(xrefFile.Key)
                setting.IsSystem = True
                setting.Group = LayerSettingGroup.SystemGroups.XREF.ToString
                setting.Status = LayerSettingStatusEnum.Off
                If xrefLayerDetail.ContainsKey(xrefFile.Key) Then
                    Dim xRefDetail = xrefLayerDetail(xrefFile.Key)
                    setting.IconShortText = xRefDetail.DisplayName
                    Dim xrefInactive As Boolean = xRefDetail.Inactive
                    ' An inactive xref starts On, and On hides its layers in ApplyLayerSettings.
                    ' An active xref starts Off.
                    If xrefInactive Then
                        setting.Status = LayerSettingStatusEnum.On
                    Else
                        setting.Status = LayerSettingStatusEnum.Off
                    End If
                    setting.DWFLayerNames.Add(xRefDetail.LayerName)
                End If
                ' These exact layer names are later used as Like patterns by ApplyLayerSettings.
                setting.DWFLayerNames.AddRange(xrefFile.Value.ToArray)
            Next
            RefreshToolBar()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Clears and rebuilds the whole strip. Groups with ShowIcon become drop-down buttons holding
    ''' their settings as menu items, and the remaining settings become plain buttons. When the
    ''' property flag is set, all of it is nested in one drop-down placed at index 0. Errors abandon
    ''' the rebuild but still resume layout.
    ''' </summary>
    Public Shared Sub RefreshToolBar()
        Try

            If m_ToolStrip IsNot Nothing Then

                m_ToolStrip.SuspendLayout()
                m_ToolStrip.Items.Clear()

                Dim asLayerSettingsInDropDownButton As Boolean = PropertyService.Get(Of Boolean)("RKVView.Core.LayerSettingsViewerDoc", False)
                If asLayerSettingsInDropDownButton Then
                    Dim ddlMyLayer As ToolStripDropDownButton = New ToolStripDropDownButton("Layersteuerung")
                    m_ToolStrip.Items.Add(ddlMyLayer)
                End If

                ' Works on a sorted copy, so the removals below leave m_Settings untouched.
                Dim Settings = m_Settings.OrderBy(Function(s) s.Value.IconShortText).ToDictionary(Function(s) s.Key, Function(s) s.Value)
                ' The underscore prefix sorts the system groups ahead of the user groups.
                Dim Groups As List(Of LayerSettingGroup) = (m_Groups.Values).OrderBy(Function(s) If(s.IsSystem, "_________" + s.IconShortText, s.IconShortText)).ToList

                For Each group In Groups
                    If group.ShowIcon Then
                        Dim tsG As New ToolStripDropDownButton(group.IconShortText, group.Icon)
                        tsG.Name = group.Name
                        tsG.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
                        tsG.Text = group.IconShortText
                        tsG.ToolTipText = group.Description
                        tsG.Tag = group

                        Dim tsGSettings As New Dictionary(Of String, LayerSetting)
                        For Each kvp In Settings
                            ' Group names are matched ignoring case. A setting is taken out of the
                            ' loose list even when ShowIcon is False, so a hidden grouped setting
                            ' never shows up as a top-level button.
                            If kvp.Value.Group IsNot Nothing AndAlso kvp.Value.Group.ToLower = group.Name.ToLower Then
                                Dim tssDropDownItem = GetLayerSettingMeunuItem(kvp.Value)
                                If tssDropDownItem IsNot Nothing Then tsG.DropDownItems.Add(tssDropDownItem)
                                tsGSettings.Add(kvp.Key, kvp.Value)
                            End If
                        Next

                        ' An empty system group, such as XREF with no xrefs, is hidden. Empty user
                        ' groups stay visible.
                        If group.IsSystem AndAlso tsG.HasDropDownItems = False Then tsG.Visible = False

                        ' Only settings whose group is not shown, or whose group name matches no
                        ' group, are left over as loose buttons.
                        For Each keyName In tsGSettings.Keys
                            Settings.Remove(keyName)
                        Next

                        tsG.DropDown.AutoSize = True
                        AddHandler tsG.DropDownClosed, AddressOf ToolStripGroupClosed
                        If asLayerSettingsInDropDownButton Then
                            CType(m_ToolStrip.Items.Item(0), ToolStripDropDownButton).DropDownItems.Add(tsG)
                        Else
                            m_ToolStrip.Items.Add(tsG)
                        End If
                        ' Sets the initial highlight before the user ever opens the group.
                        ToolStripGroupClosed(tsG)
                    End If
                Next

                For Each setting In Settings.Values
                    Dim tssButton = GetLayerSettingButton(setting)
                    If tssButton IsNot Nothing Then
                        If asLayerSettingsInDropDownButton Then
                            CType(m_ToolStrip.Items.Item(0), ToolStripDropDownButton).DropDownItems.Add(tssButton)
                        Else
                            m_ToolStrip.Items.Add(tssButton)
                        End If
                    End If
                Next

                m_ToolStrip.ResumeLayout()
                ' An empty strip is hidden completely.
                m_ToolStrip.Visible = m_ToolStrip.Items.Count > 0
            End If
        Catch ex As Exception
            ' Keeps the strip from staying in a suspended layout after a failed rebuild.
            If m_ToolStrip IsNot Nothing Then m_ToolStrip.ResumeLayout()
        End Try

    End Sub
    ''' <summary>
    ''' DropDownClosed handler. It re-evaluates the group highlight after the user may have toggled
    ''' items inside the group.
    ''' </summary>
    Private Shared Sub ToolStripGroupClosed(sender As Object, e As EventArgs)
        If TypeOf (sender) Is ToolStripDropDownButton Then
            ToolStripGroupClosed(CType(sender, ToolStripDropDownButton))
        End If
    End Sub

    ''' <summary>
    ''' Highlights the group button when at least one direct child setting is On. Only the first
    ''' level of drop-down items is inspected.
    ''' </summary>
    Private Shared Sub ToolStripGroupClosed(button As ToolStripDropDownButton)
        If button IsNot Nothing Then
            Dim SetAsOn As Boolean = False
            If button.DropDownItems IsNot Nothing Then
                For Each nextItem In button.DropDownItems
                    If TypeOf (nextItem) Is ToolStripDropDownItem Then
                        If TypeOf (CType(nextItem, ToolStripDropDownItem).Tag) Is LayerSetting Then
                            Dim setting = CType(CType(nextItem, ToolStripDropDownItem).Tag, LayerSetting)
                            If setting.Status = LayerSettingStatusEnum.On Then
                                SetAsOn = True
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
            If SetAsOn = True Then
                button.BackColor = Color.FromArgb(194, 224, 255)
            Else
                button.BackColor = Color.Transparent
            End If
        End If
    End Sub


    ''' <summary>
    ''' A System.Timers.Timer, so Elapsed runs on a thread-pool thread and not on the UI thread.
    ''' </summary>
    Private Shared WithEvents m_Timer As New Timers.Timer
    Private Shared WithEvents m_LastClikcedToolStripButton As Object

    ''' <summary>
    ''' Runs on the UI thread, so the captured context can later marshal the toggle back to it. Stop
    ''' followed by Start restarts the countdown. Several clicks within the interval therefore give
    ''' one toggle, of the item clicked last.
    ''' </summary>
    Private Shared Sub ToolStripButtonClicked(sender As Object, e As EventArgs)
        m_LastClikcedToolStripButton = sender
        m_UiThreadCtx = Threading.SynchronizationContext.Current
        m_Timer.Interval = 499
        m_Timer.AutoReset = False

        m_Timer.Stop()
        m_Timer.Start()
    End Sub
    ''' <summary>
    ''' Item tooltips are off for the strip, so the text is shown on the strip itself. m_ToolTipMain
    ''' must be set whenever an item with these handlers can be hovered.
    ''' </summary>
    Private Shared Sub ToolStripButtonMouseHover(sender As Object, e As EventArgs)
        If (TypeOf sender Is ToolStripItem) Then
            Dim tmp = CType(sender, ToolStripItem)
            m_ToolTipMain.SetToolTip(m_ToolStrip, If(tmp.AutoToolTip, tmp.ToolTipText, tmp.Text))
        End If
    End Sub
    Private Shared Sub ToolStripButtonMouseLeave(sender As Object, e As EventArgs)
        m_ToolTipMain.Hide(m_ToolStrip)
    End Sub

    Private Shared m_UiThreadCtx As System.Threading.SynchronizationContext

    'This is execute on subthread - needs marshalling.
    Private Shared Sub m_Timer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_Timer.Elapsed
        m_Timer.Stop()
        If m_UiThreadCtx IsNot Nothing Then m_UiThreadCtx.Post(AddressOf ToolStripButtonTimerClicked, e)
    End Sub

    ''' <summary>
    ''' Called through Post; the posted state argument is ignored. For menu items the drop-down and
    ''' its parent menu are shown again, so the menu stays open for further toggles. The setting's
    ''' Status is then inverted and applied.
    ''' </summary>
    Private Shared Sub ToolStripButtonTimerClicked()
        Dim setting As LayerSetting = Nothing
        Dim sender = m_LastClikcedToolStripButton
        If TypeOf (sender) Is ToolStripButton AndAlso TypeOf (CType(sender, ToolStripButton).Tag) Is LayerSetting Then
            setting = CType(CType(sender, ToolStripButton).Tag, LayerSetting)
        ElseIf TypeOf (sender) Is ToolStripMenuItem AndAlso TypeOf (CType(sender, ToolStripMenuItem).Tag) Is LayerSetting Then
            setting = sender.Tag
            CType(sender, ToolStripMenuItem).ShowDropDown()
            If TypeOf CType(sender, ToolStripMenuItem).GetCurrentParent() Is ToolStripDropDownMenu Then
                CType(CType(sender, ToolStripMenuItem).GetCurrentParent(), ToolStripDropDownMenu).Show()
            End If
        End If
        If TypeOf (sender) Is ToolStripItem Then
            If TypeOf CType(sender, ToolStripItem).GetCurrentParent() Is ToolStripDropDownMenu Then
                CType(CType(sender, ToolStripItem).GetCurrentParent(), ToolStripDropDownMenu).Show()
            End If
        End If
        If Not setting Is Nothing Then
            setting.Status = IIf(setting.Status = LayerSettingStatusEnum.On, LayerSettingStatusEnum.Off, LayerSettingStatusEnum.On)
            ApplyLayerSettings()
        End If
    End Sub

    ''' <summary>
    ''' Restores the saved graph-layer states first, then applies every setting in turn. Hiding wins
    ''' over showing regardless of order: RLayersOff records layers hidden by an On setting, and an
    ''' Off setting only makes visible the layers not in it. An Off setting that runs first is
    ''' overridden by a later On one. RLayersUnprintable does the same for printability.
    ''' </summary>
    Public Shared Sub ApplyLayerSettings(Optional refreshToolStrip As Boolean = False)
        Try
            Dim RLayersOff As New Dictionary(Of String, Integer)
            Dim RLayersUnprintable As New Dictionary(Of String, Integer)

            RestoreRKVViewLayerViewSetting()

            For Each setting In m_Settings.Values
                Dim exludeLayer As New Collections.Specialized.StringDictionary
                Dim explicitLayer As New Collections.Specialized.StringDictionary
                Dim inclLayer As New List(Of String)
                ' Pattern prefixes: "not x" excludes x, and "!x" marks x as an explicit pattern
                ' that overrides exclusions while still being included. Example: {"wall*", "not
                ' wall-old*", "!wall-old-keep"} affects "wall-1" and "wall-old-keep" but not
                ' "wall-old-2".
                For Each LayerName In setting.DWFLayerNames
                    Dim ln As String = LayerName.ToLower
                    If ln.StartsWith("!") Then
                        ln = ln.Substring(1)
                        If Not explicitLayer.ContainsKey(ln) Then explicitLayer.Add(ln, ln)
                    End If
                    If LayerName.ToLower.StartsWith("not ") Then
                        ln = ln.Substring(4)
                        If Not exludeLayer.ContainsKey(ln) Then exludeLayer.Add(ln, ln)
                    Else
                        inclLayer.Add(ln)
                    End If
                Next
                For Each LayerName In inclLayer
                    For Each layerItem As ListViewItem In m_DWFLayerDoc.DWFLayerListCollection
                        Dim LayerName2 As String = layerItem.Name
                        ' A pattern without "|" is matched against the part after the xref prefix,
                        ' so "wall*" also affects "Base|wall1".
                        If LayerName.IndexOf("|") = -1 AndAlso LayerName2.IndexOf("|") > 0 Then
                            LayerName2 = LayerName2.Substring(LayerName2.IndexOf("|") + 1)
                        End If
                        ' Both sides are lower-cased, so the Like wildcards (*, ?, #, [ ]) match
                        ' without regard to case.
                        If LayerName2.ToLower Like LayerName AndAlso Not IsExcluded(exludeLayer, LayerName2, explicitLayer) Then
                            If setting.Status = LayerSettingStatusEnum.On Then
                                m_DWFLayerDoc.SetLayerVisible(layerItem.Name, False)
                                If Not RLayersOff.ContainsKey(layerItem.Name) Then RLayersOff.Add(layerItem.Name, 0)
                            Else
                                If Not RLayersOff.ContainsKey(layerItem.Name) Then
                                    m_DWFLayerDoc.SetLayerVisible(layerItem.Name, True)
                                End If
                            End If
                        End If
                    Next
                Next

                ' RKVVLayerNames are Like patterns matched against the graph layer names for
                ' printability.
                For Each layerName In setting.RKVVLayerNames
                    For Each layer As TORTERIOLayer In XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.Layers
                        SetSubLayerPrintable(layer, layerName, setting, RLayersUnprintable)
                    Next
                Next

                ' Views are applied only while the setting is On. Turning the setting Off leaves
                ' the state restored at the start of this call.
                For Each layerView In setting.RKVVLayerView
                    If setting.Status = LayerSettingStatusEnum.On Then
                        For Each layer As TORTERIOLayer In XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.Layers
                            If layer.Name.ToLower = layerView.Name.ToLower Then
                                SetSubLayerProperties(layer, layerView)
                            End If
                        Next
                    End If
                Next

            Next
            ' Brings the check marks in line with the Status values, for example after
            ' DisplayScaleChanged. It covers top-level buttons, items in group drop-downs and
            ' groups nested inside the single outer drop-down, and it refreshes each group's
            ' highlight.
            If refreshToolStrip = True Then
                If m_ToolStrip IsNot Nothing AndAlso m_ToolStrip.Items.Count > 0 Then
                    For Each item In m_ToolStrip.Items
                        If TypeOf (item) Is ToolStripButton Then
                            If TypeOf (CType(item, ToolStripButton).Tag) Is LayerSetting Then
                                CType(item, ToolStripButton).Checked = CType(CType(item, ToolStripButton).Tag, LayerSetting).Status = LayerSettingStatusEnum.On
                            End If
                        ElseIf TypeOf (item) Is ToolStripDropDownButton AndAlso CType(item, ToolStripDropDownButton).HasDropDownItems = True Then
                            For Each subitem In CType(item, ToolStripDropDownButton).DropDownItems
                                If TypeOf (subitem) Is ToolStripMenuItem AndAlso TypeOf (CType(subitem, ToolStripMenuItem).Tag) Is LayerSetting Then
                                    CType(subitem, ToolStripMenuItem).Checked = CType(CType(subitem, ToolStripMenuItem).Tag, LayerSetting).Status = LayerSettingStatusEnum.On
                                ElseIf TypeOf (subitem) Is ToolStripButton AndAlso TypeOf (CType(subitem, ToolStripButton).Tag) Is LayerSetting Then
                                    CType(subitem, ToolStripButton).Checked = CType(CType(subitem, ToolStripButton).Tag, LayerSetting).Status = LayerSettingStatusEnum.On
                                ElseIf TypeOf (subitem) Is ToolStripDropDownButton AndAlso CType(subitem, ToolStripDropDownButton).HasDropDownItems = True Then
                                    For Each subSubItem In CType(subitem, ToolStripDropDownButton).DropDownItems
                                        If TypeOf (subSubItem) Is ToolStripMenuItem AndAlso TypeOf (CType(subSubItem, ToolStripMenuItem).Tag) Is LayerSetting Then
                                            CType(subSubItem, ToolStripMenuItem).Checked = CType(CType(subSubItem, ToolStripMenuItem).Tag, LayerSetting).Status = LayerSettingStatusEnum.On
                                        End If
                                    Next
                                    ToolStripGroupClosed(CType(subitem, ToolStripDropDownButton))
                                End If
                            Next
                            ToolStripGroupClosed(CType(item, ToolStripDropDownButton))
                        End If
                    Next
                End If
            End If
            ' Skipped when anything above throws, because the exception is swallowed.
            RaiseEvent RequestRedraw(Nothing, Nothing)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' True when the name matches an exclude pattern and no explicit pattern. The patterns are
    ''' already lower-case, and the name is lower-cased here to match them.
    ''' </summary>
    Private Shared Function IsExcluded(excludeLayers As Specialized.StringDictionary, layerName As String, explicitLayers As Specialized.StringDictionary) As Boolean
        If excludeLayers Is Nothing Then Return False
        For Each exLay As String In excludeLayers.Keys
            If layerName.ToLower Like exLay Then
                If explicitLayers IsNot Nothing Then
                    For Each eLay As String In explicitLayers.Keys
                        If layerName.ToLower Like eLay Then
                            Return False
                        End If
                    Next
                End If
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' For each setting with at least one scale bound, sets Status to On when the scale lies
    ''' strictly between the bounds; a missing bound counts as open. Example: lower 100 and upper
    ''' 500 give On at 250, but Off at 100 and at 600. Settings without bounds keep their Status.
    ''' ApplyLayerSettings runs only if some Status changed.
    ''' </summary>
    Public Shared Sub DisplayScaleChanged(scale As Double)
        If scale = 0 Then Exit Sub
        Dim changed = False
        For Each item In m_Settings.Values
            If item.DisplayScaleNumLower IsNot Nothing OrElse item.DisplayScaleNumUpper IsNot Nothing Then
                Dim setIt = False
                Dim setItUpper = False
                Dim status = LayerSettingStatusEnum.Off
                If item.DisplayScaleNumLower Is Nothing OrElse scale > item.DisplayScaleNumLower Then setIt = True
                If item.DisplayScaleNumUpper Is Nothing OrElse scale < item.DisplayScaleNumUpper Then setItUpper = True
                If setIt AndAlso setItUpper Then
                    status = LayerSettingStatusEnum.On
                End If
                If item.Status <> status Then
                    item.Status = status
                    changed = True
                End If
            End If
        Next
        If changed Then ApplyLayerSettings(True)
    End Sub
    ''' <summary>
    ''' Same priority rule as for DWF visibility: a layer made unprintable by an On setting is not
    ''' made printable again by an Off setting. The name is not lower-cased here, unlike in the DWF
    ''' matching.
    ''' </summary>
    Private Shared Sub SetSubLayerPrintable(layer As TORTERIOLayer, layerName As String, ls As LayerSetting, RLayersOff As Dictionary(Of String, Integer))
        If layer.Name Like layerName Then
            If ls.Status = LayerSettingStatusEnum.On Then
                layer.PrintAble = False
                If Not RLayersOff.ContainsKey(layer.Name) Then RLayersOff.Add(layer.Name, 0)
            ElseIf Not RLayersOff.ContainsKey(layer.Name) Then
                layer.PrintAble = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records a layer's visibility only the first time it is touched after the last restore, so
    ''' the restore returns to the state from before any view was applied. The frozen state is then
    ''' set from the view, wrapped in SuspendAE/ResumeAE, and the same view is applied recursively
    ''' to every sublayer, looked up by name.
    ''' </summary>
    Private Shared Sub SetSubLayerProperties(layer As TORTERIOLayer, setting As LayerSettingRKVView)
        'Speichern der aktuellen Einstellungen
        If Not m_RKVVLayerViewSetting.ContainsKey(layer.Name) Then m_RKVVLayerViewSetting.Add(layer.Name, New LayerSettingRKVView With {.Visible = Not layer.Frozen})

        layer.SuspendAE()
        layer.Frozen = Not setting.Visible
        If layer.SubLayers IsNot Nothing AndAlso layer.SubLayers.Count > 0 Then
            For Each subLayer As String In layer.SubLayers
                SetSubLayerProperties(XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.Layers(subLayer), setting)
            Next
        End If
        layer.ResumeAE()
    End Sub

    ''' <summary>
    ''' Puts back each recorded Frozen state, skipping layers that no longer exist, and then clears
    ''' the record for the next apply cycle.
    ''' </summary>
    Private Shared Sub RestoreRKVViewLayerViewSetting()
        For Each ln In m_RKVVLayerViewSetting.Keys
            Dim ilayer As TORTERIOLayer = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.Layers(ln)
            Dim setting As LayerSettingRKVView = m_RKVVLayerViewSetting.Item(ln)
            If ilayer IsNot Nothing Then
                ilayer.SuspendAE()
                ilayer.Frozen = Not setting.Visible
                ilayer.ResumeAE()
            End If
        Next
        m_RKVVLayerViewSetting.Clear()
    End Sub
End Class
