''' <summary>
''' A web data provider plug-in, loaded from DataProviders\Name.dll for the table Name.
''' </summary>
Public Interface IDataProvider
    ''' <summary>
    ''' The row's part of its cache file name, with its extension.
    ''' </summary>
    Function GetDataKey(ByVal keys As IList(Of String)) As String
    ''' <summary>
    ''' The URL that the row's data is downloaded from.
    ''' </summary>
    Function GetDataUrl(ByVal keys As IList(Of String)) As String
    ''' <summary>
    ''' Reads the row's field values from a downloaded or cached file. Returns 0 when parsed, -10
    ''' when the file must be read again from the web, and another code for any other error.
    ''' </summary>
    Function GetDataFromFile(ByVal keys As IList(Of String), ByVal values As Dictionary(Of String, Object), ByVal fileName As String) As Integer
End Interface

''' <summary>
''' A provider that takes its settings (DataCacheDirectory, DataSource) before its first use.
''' </summary>
Public Interface IDataProvider2
    Inherits IDataProvider
    Sub Initialize(ByVal parameters As Dictionary(Of String, Object))
End Interface
