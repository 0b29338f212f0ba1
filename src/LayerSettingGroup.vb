' Holds the settings of one layer group and is marked serializable. Name, description, status,
' icon options and the system flag are plain stored values. Key and the two numeric display scales
' are recomputed on each read, Key from Name and the scales from the "a:b" scale strings.
' GetSystemGroup builds preset groups flagged as system groups from the SystemGroups enum.
Imports System.Xml.Serialization
Imports TORTERIO.XMLStructure.LayerSetting
Imports System.Drawing

''' <summary><para>Eigenschaften der Layergruppe-Definition.</para></summary>
<Serializable()>
Public Class LayerSettingGroup

#Region "Properties"

    Private m_Name As String
    Private m_Desc As String
    Private m_Status As LayerSettingStatusEnum
    ''' <summary>
    ''' Starts as True, so the icon is shown unless a caller turns it off, also for objects built
    ''' with the parameterless constructor.
    ''' </summary>
    Private m_ShowIcon As Boolean = True
    Private m_Icon As Image
    Private m_IconShortText As String
    Private m_IsSystem As Boolean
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

    Public ReadOnly Property Key As String
        Get
            ' Upper-cases the name so that names differing only in letter case, such as "xref" and
            ' "Xref", give the same key. Name must be set first, because the parameterless
            ' constructor leaves it Nothing and ToUpper would then throw.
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
            ' In Visual Basic a Nothing string compares equal to String.Empty, so an unset scale
            ' skips the parse and yields Nothing instead of failing.
            If DisplayScaleLower <> String.Empty Then
                Try
                    Dim p As String() = m_DisplayScaleLower.Split(":"c)
                    ' Divides the number after the colon by the one before it, so "1:500" gives
                    ' 500. A missing colon or a non-numeric part throws and is swallowed, giving
                    ' Nothing. "0:500" gives positive infinity, because Double division by zero
                    ' does not throw.
                    Return CDbl(p(1)) / CDbl(p(0))
                Catch ex As Exception
                End Try
            End If
            Return Nothing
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
            If m_DisplayScaleUpper <> String.Empty Then
                Try
                    Dim p As String() = m_DisplayScaleUpper.Split(":"c)
                    ' Uses the same parse as the lower scale, so "1:2000" gives 2000.
                    Return CDbl(p(1)) / CDbl(p(0))
                Catch ex As Exception
                End Try
            End If
            Return Nothing
        End Get
    End Property

#End Region ' Properties

#Region "Constructors"

    ''' <summary><para>Konstruktor mit Eigenschaften werden oder nicht abgefüllt.</para></summary>
    Public Sub New()
        ' Standartkonstruktor, falls Eigenschaften später gefüllt werden
    End Sub

    ''' <summary><para>Konstruktor mit Übergabe der Eigenschaften.</para></summary>
    Public Sub New(name As String, Optional isSystem As Boolean = False)
        Me.Name = name
        Me.IsSystem = isSystem
    End Sub

#End Region ' Constructors

#Region "Methods"

    ''' <summary><para>Gibt die GruppenLayer aus.</para></summary>
    Public Shared Function GetSystemGroup(systemGroup As SystemGroups) As LayerSettingGroup
        Dim lsg As New LayerSettingGroup

        Select Case systemGroup
            Case SystemGroups.XREF
                ' The enum value's ToString gives the name "XREF", so the group's Key is also
                ' "XREF".
                lsg.Name = systemGroup.ToString
                lsg.IconShortText = "Gewerk"
                lsg.Description = "Xref Layergruppe"
                lsg.IsSystem = True
            Case Else
                ' Any value other than XREF, including integers cast to the enum, yields Nothing,
                ' so callers must check the result.
                Return Nothing
        End Select

        Return lsg
    End Function

#End Region ' Methods

#Region "Enum"

    Public Enum SystemGroups
        XREF = 0
    End Enum

#End Region ' Enum

End Class
