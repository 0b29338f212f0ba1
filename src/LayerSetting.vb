Imports System.Drawing

''' <summary><para>Eigenschaften der Layereinstellung-Definition.</para></summary>
<Serializable()>
Public Class LayerSetting

#Region "Properties"

    ''' <summary>
    ''' Names of settings are compared through Key, so Name must be set before Key is read.
    ''' </summary>
    Private m_Name As String
    Private m_Desc As String
    Private m_Status As LayerSettingStatusEnum
    ''' <summary>
    ''' True for a setting made with New; a deserialized setting takes its stored value instead.
    ''' </summary>
    Private m_ShowIcon As Boolean = True
    Private m_Icon As Image
    Private m_IconShortText As String
    Private m_IsSystem As Boolean
    Private m_Group As String
    ' Patterns (Like, lower case) of DWF layers; "not x" excludes, "!x" overrides an exclusion.
    Private m_DWFLayerNames As List(Of String)
    ' Patterns (Like) of 2D engine layers made unprintable while the setting is on.
    Private m_RKVVLayerNames As List(Of String)
    ' 2D engine layers frozen or thawed while the setting is on.
    Private m_RKVVLayerView As List(Of LayerSettingRKVView)
    ''' <summary>
    ''' Scale limits are kept as text such as "1:500" and turned into numbers only on reading,
    ''' through ScaleNum.
    ''' </summary>
    Private m_DisplayScaleLower As String
    Private m_DisplayScaleUpper As String

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property

    ''' <summary>
    ''' Two names that differ only in case, such as "Moebel" and "MOEBEL", give the same key.
    ''' ToUpper follows the current culture, and a setting whose Name is Nothing throws here.
    ''' </summary>
    Public ReadOnly Property Key As String
        Get
            ' The upper-cased name, as the manager keys its settings.
            Return m_Name.ToUpper()
        End Get
    End Property

    Public Property Description As String
        Get
            Return m_Desc
        End Get
        Set(value As String)
            m_Desc = value
        End Set
    End Property

    Public Property Status As LayerSettingStatusEnum
        Get
            Return m_Status
        End Get
        Set(value As LayerSettingStatusEnum)
            m_Status = value
        End Set
    End Property

    Public Property ShowIcon As Boolean
        Get
            Return m_ShowIcon
        End Get
        Set(value As Boolean)
            m_ShowIcon = value
        End Set
    End Property

    Public Property Icon As Image
        Get
            Return m_Icon
        End Get
        Set(value As Image)
            m_Icon = value
        End Set
    End Property

    Public Property IconShortText As String
        Get
            Return m_IconShortText
        End Get
        Set(value As String)
            m_IconShortText = value
        End Set
    End Property

    Public Property IsSystem As Boolean
        Get
            Return m_IsSystem
        End Get
        Set(value As Boolean)
            m_IsSystem = value
        End Set
    End Property

    ''' <summary><para>Name der Gruppe (LayerSettingGroup.Name), Nothing ohne Gruppe.</para></summary>
    Public Property Group As String
        Get
            Return m_Group
        End Get
        Set(value As String)
            m_Group = value
        End Set
    End Property

    ' The lists are created on demand: deserialization does not run field initializers.
    Public ReadOnly Property DWFLayerNames As List(Of String)
        Get
            ' The getter returns the live list rather than a copy, so callers fill it directly, as
            ' the example program does with DWFLayerNames.Add("m-*"). A setting is then kept with
            ' SaveSetting.
            If m_DWFLayerNames Is Nothing Then m_DWFLayerNames = New List(Of String)
            Return m_DWFLayerNames
        End Get
    End Property

    Public ReadOnly Property RKVVLayerNames As List(Of String)
        Get
            If m_RKVVLayerNames Is Nothing Then m_RKVVLayerNames = New List(Of String)
            Return m_RKVVLayerNames
        End Get
    End Property

    Public ReadOnly Property RKVVLayerView As List(Of LayerSettingRKVView)
        Get
            If m_RKVVLayerView Is Nothing Then m_RKVVLayerView = New List(Of LayerSettingRKVView)
            Return m_RKVVLayerView
        End Get
    End Property

    Public Property DisplayScaleLower As String
        Get
            Return m_DisplayScaleLower
        End Get
        Set(value As String)
            m_DisplayScaleLower = value
        End Set
    End Property

    Public ReadOnly Property DisplayScaleNumLower As Double?
        Get
            ' Nothing means no lower limit is set, or the text cannot be read.
            Return ScaleNum(m_DisplayScaleLower)
        End Get
    End Property

    Public Property DisplayScaleUpper As String
        Get
            Return m_DisplayScaleUpper
        End Get
        Set(value As String)
            m_DisplayScaleUpper = value
        End Set
    End Property

    Public ReadOnly Property DisplayScaleNumUpper As Double?
        Get
            ' Nothing means no upper limit is set, or the text cannot be read.
            Return ScaleNum(m_DisplayScaleUpper)
        End Get
    End Property

#End Region ' Properties

#Region "Constructors"

    ''' <summary><para>Standardkonstruktor, Eigenschaften werden später gefüllt.</para></summary>
    Public Sub New()
    End Sub

#End Region ' Constructors

#Region "Methods"

    ' "1:500" gives 500 as in LayerSettingGroup; empty or unparsable text gives Nothing.
    Private Shared Function ScaleNum(scale As String) As Double?
        ' A Nothing scale counts as equal to String.Empty in Visual Basic, so it skips parsing and
        ' gives Nothing without throwing.
        If scale <> String.Empty Then
            Try
                ' Text without a colon, such as "500", has no p(1); the IndexOutOfRangeException
                ' is caught and gives Nothing. Extra parts, as in "1:500:2", are ignored.
                Dim p As String() = scale.Split(":"c)
                ' The result is second part divided by first part, so "2:1" gives 0.5. "0:5" gives
                ' Infinity, because Double division does not throw. CDbl reads the parts with the
                ' current culture's decimal separator.
                Return CDbl(p(1)) / CDbl(p(0))
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function

#End Region ' Methods

End Class

''' <summary><para>Sichtbarkeit einer Ebene des 2D-Dokuments in einer Layereinstellung.</para></summary>
<Serializable()>
Public Class LayerSettingRKVView

    Private m_Name As String
    Private m_Visible As Boolean

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property

    Public Property Visible As Boolean
        Get
            Return m_Visible
        End Get
        Set(value As Boolean)
            m_Visible = value
        End Set
    End Property

    Public Sub New()
    End Sub

End Class
