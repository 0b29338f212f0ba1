#Region "Enumerations"

''' <summary>
''' Status, ob eine Ebene an oder aus ist
''' </summary>
Public Enum LayerSettingStatusEnum
    ''' <summary>
    ''' On is 0 and Off is 1 by declaration order; reordering or inserting members changes the
    ''' numeric value of any setting already stored.
    ''' </summary>
    [On]
    [Off]
End Enum

''' <summary>
''' Description
''' </summary>
Public Enum ProjectLoadStateErrDesc

    ''' <summary>Das Rootverzeichnis ist ungueltig</summary>
    RootPathInvalid

    ''' <summary>No project available</summary>
    NoProjectAviable

    ''' <summary>Generic Error</summary>
    GenericError

End Enum

''' <summary>
''' Ladestatus des Projects
''' </summary>
Public Enum ProjectLoadState

    ''' <summary>Project ist nicht geladen</summary>
    Failed

    ''' <summary>Project ist geladen</summary>
    Successful

End Enum

#End Region
