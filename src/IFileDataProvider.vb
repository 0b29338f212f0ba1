Public Interface IFileDataProvider

    ''' <summary>
    ''' Both events carry plain EventArgs; state such as CurrentFile, CurrentProgress and IsBusy has
    ''' to be read from the provider.
    ''' </summary>
    Event ReportProgess(ByVal sender As Object, ByVal e As EventArgs)

    Event BusyStateChanged(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Contains the filenames
    ''' </summary>
    Property Files() As String()


    ''' <summary>
    ''' Each file can have it's own <see cref="IElementsDataProvider">IElementsDataProvider</see>.
    ''' </summary>
    Property ElementDataProviders() As Generic.Dictionary(Of String, IElementsDataProvider)

    ''' <summary>
    ''' Gets the currently loading file.
    ''' </summary>
    ReadOnly Property CurrentFile() As String


    ''' <summary>
    ''' Gets the current reading progress, may not be in percentage
    ''' </summary>
    ReadOnly Property CurrentProgress() As Double

    ''' <summary>
    ''' Gets the readed data.
    ''' </summary>
    ReadOnly Property Data() As DataSet

    ReadOnly Property IsBusy() As Boolean

    ''' <summary>
    ''' Reads street data.
    ''' </summary>
    ''' <returns>True when reading all files was successful.</returns>
    Function ReadData() As Boolean

    ''' <summary>
    ''' Returns Object, so callers cast to whatever type the implementation produces.
    ''' </summary>
    Function ReadData(ByVal Doc As XMLDocument.XMLDoc, ByVal OnlySelected As Boolean, ByVal publishData As Boolean) As Object

    ''' <summary>
    ''' Can be used to wait for the thread ending.
    ''' </summary>
    Sub Wait()

    ''' <summary>
    ''' Adds the specified file to the list.
    ''' </summary>
    Function AddFile(ByVal file As String) As Boolean

    ''' <summary>
    ''' Removes the specified file from the files.
    ''' </summary>
    Function RemoveFile(ByVal file As String) As Boolean

    Sub ClearFiles()

    Sub Reset()

End Interface
