' Stand-in for a web data provider plug-in, which ships apart from RenlaLix. RenlaLix loads it from
' DataProviders\<Name>.dll for the table <Name>, with the settings of <Name>.dll.config. A row's
' keys name its file: the URL is the DataSource setting formatted with the keys, and the file is
' XML with one element per field, for example <quote><Last>420.5</Last></quote>.

''' <summary>
''' Loads rows as XML files from the URL that the DataSource setting makes of their keys.
''' </summary>
Public Class WebDataProvider
    Implements IDataProvider2

    Private DataSource As String

    Public Sub Initialize(ByVal parameters As Dictionary(Of String, Object)) Implements IDataProvider2.Initialize
        DataSource = CStr(parameters("DataSource"))
    End Sub

    ''' <summary>
    ''' The keys joined by dots, with the extension .xml: {"MSFT"} gives "MSFT.xml".
    ''' </summary>
    Public Function GetDataKey(ByVal keys As IList(Of String)) As String Implements IDataProvider.GetDataKey
        Return String.Join(".", keys) & ".xml"
    End Function

    ''' <summary>
    ''' DataSource with {0}, {1}, ... replaced by the escaped keys, or Nothing without a DataSource.
    ''' </summary>
    Public Function GetDataUrl(ByVal keys As IList(Of String)) As String Implements IDataProvider.GetDataUrl
        If String.IsNullOrEmpty(DataSource) Then Return Nothing
        Return String.Format(CultureInfo.InvariantCulture, DataSource, keys.Select(Function(key) CObj(Uri.EscapeDataString(key))).ToArray())
    End Function

    ''' <summary>
    ''' Each element under the root becomes a field: a number as Double, else its text. Returns 0,
    ''' or -1 for a file that is not XML.
    ''' </summary>
    Public Function GetDataFromFile(ByVal keys As IList(Of String), ByVal values As Dictionary(Of String, Object), ByVal fileName As String) As Integer Implements IDataProvider.GetDataFromFile
        Try
            For Each field As XElement In XDocument.Load(fileName).Root.Elements()
                Dim number As Double
                If Double.TryParse(field.Value, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
                    values(field.Name.LocalName) = number
                Else
                    values(field.Name.LocalName) = field.Value
                End If
            Next
            Return 0
        Catch ex As XmlException
            Return -1
        End Try
    End Function
End Class
