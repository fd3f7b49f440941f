' Fills RtdTable rows with values from a per-row cache file or from a fresh HTTP GET, then asks
' Excel to refresh. DoLoad feeds row batches to LoadRows, which filters out rows that need no work
' and passes the rest to LoadRow. A delay flag travels through every call so that a pause happens
' only after a row that actually downloaded. LoadRow downloads into a .tmp file, parses it with
' the table's DataProvider and only then moves it over the cache file. Failures become
' row.LastError codes: -2 for file or URL exceptions, -3 for an empty URL or a caught download
' exception, or an HTTP status or WebExceptionStatus number.
Imports System.Threading
Imports System.Net
Imports System.IO
Class WebDataManager : Inherits DataManager

	Friend Sub New(UpdateExcel As UpdateExcelDelegate)
		MyBase.New(UpdateExcel)
	End Sub

	''' <summary>
	''' The delay flag carries across batches, so the first row of a new batch still waits if the
	''' last row of the previous batch downloaded; the loop ends when GetNewRows returns an empty
	''' array.
	''' </summary>
	Friend Overrides Sub DoLoad(table As RtdTable)
		Dim delayRequired As Boolean = False
		Dim rows As RtdRow() = table.GetRows()
		LoadRows(table, rows, delayRequired)
		rows = table.GetNewRows()
		While rows.Length > 0
			LoadRows(table, rows, delayRequired)
			rows = table.GetNewRows()
		End While
	End Sub

	Friend Sub LoadRows(table As RtdTable, rows As RtdRow(), ByRef delayRequired As Boolean)
		For Each row As RtdRow In rows
			'### At this point delayRequired is global delay required from previous rows

			'Skip by error
			If row.LastError <> 0 Then
				If RtdConfiguration.TraceDownload Then
					RtdTrace.WriteLine("{0} {1,-7} {2} {3} {4}",
					 row.Table.TableName, row.RowID, "Skipped by error", If(row.LastError <> 0, row.LastError.ToString("G"), ""), row.LastMessage)
				End If
				Continue For
			End If

			'Skip by interval only
			If DateTime.Now.Subtract(row.LastUpdate) <= table.RefreshInterval Then
				If RtdConfiguration.TraceDownload Then
					RtdTrace.WriteLine("{0} {1,-7} {2} {3} {4}",
					 row.Table.TableName, row.RowID, "Skipped by RefreshInterval", If(row.LastError <> 0, row.LastError.ToString("G"), ""), row.LastMessage)
				End If
				Continue For
			End If

			'Skip manually invalidated in Excel
			If row.TopicCount = 0 Then
				If RtdConfiguration.TraceDownload Then
					RtdTrace.WriteLine("{0} {1,-7} {2} {3} {4}",
					 row.Table.TableName, row.RowID, "Skipped by TopicCount=0", If(row.LastError <> 0, row.LastError.ToString("G"), ""), row.LastMessage)
				End If
				Continue For
			End If

			'Skip static values from previous Yahoo responses
			If row.StaticValues Then
				If RtdConfiguration.TraceDownload Then
					RtdTrace.WriteLine("{0} {1,-7} {2} {3} {4}",
					 row.Table.TableName, row.RowID, "Skipped by StaticValues", If(row.LastError <> 0, row.LastError.ToString("G"), ""), row.LastMessage)
				End If
				Continue For
			End If

			'### At this point row is given for a download or cache load

			If delayRequired Then
				'Wait between web requests for the next table row
				Thread.Sleep(row.Table.NextRequestDelay)
			End If

			' LoadRow resets the flag and sets it to whether this row took the download path;
			' skipped rows leave the flag as it was.
			LoadRow(row, delayRequired)
		Next
	End Sub

	''' <summary>
	''' Uses the same file name as LoadRow but never downloads: a missing file or any parse error
	''' returns silently and leaves the row unchanged.
	''' </summary>
	Friend Overrides Sub LoadFromCache(row As RtdRow)
		Dim fileNamePart As String = row.Table.TableName & "." & row.DataFilePrefix
		' Splitting on invalid path characters and joining with "" drops them, so "Quotes.A|B"
		' becomes "Quotes.AB".
		fileNamePart = String.Join("", fileNamePart.Split(Path.GetInvalidPathChars()))
		Dim fileName As String = Path.Combine(RtdConfiguration.DataCacheDirectory, fileNamePart)

		'Exit on cache miss
		If Not File.Exists(fileName) Then
			Return
		End If

		'Process cache hit
		Dim rowData As Dictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
		Dim fileError As Integer = row.Table.DataProvider.GetDataFromFile(row.Keys, rowData, fileName)
		If fileError <> 0 Then
			Return
		End If

		row.Update(rowData, New FileInfo(fileName).LastWriteTime)
	End Sub

	''' <summary>
	''' Chooses cache or download, fills rowData, records LastError and LastMessage on the row, and
	''' only on LastError 0 updates the row and Excel.
	''' </summary>
	Private Sub LoadRow(row As RtdRow, ByRef nextDelayRequired As Boolean)
		nextDelayRequired = False

		Dim fileNamePart As String = row.Table.TableName & "." & row.DataFilePrefix
		fileNamePart = String.Join("", fileNamePart.Split(Path.GetInvalidPathChars()))
		Dim fileName As String = Path.Combine(RtdConfiguration.DataCacheDirectory, fileNamePart)
		Dim rowData As Dictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
		Dim lastWrite As DateTime = DateTime.Now
		Dim message As String = String.Empty
		Dim download As Boolean = False

		Try
			' A missing cache file forces a download and SkipDownload forces the cache; otherwise
			' the file is stale once write time plus RefreshInterval is past, e.g. written 10:00
			' with 15 minutes is stale at 10:20.
			If Not File.Exists(fileName) Then
				download = True
			Else
				Dim fi As FileInfo = New FileInfo(fileName)
				lastWrite = fi.LastWriteTime
				If RtdConfiguration.SkipDownload Then
					download = False
				Else
					If lastWrite.Add(row.Table.RefreshInterval) < Now Then
						download = True
					Else
						download = False
					End If
				End If
			End If

			If Not download Then
				row.LastError = row.Table.DataProvider.GetDataFromFile(row.Keys, rowData, fileName)
				' A -10 result from parsing a fresh cache file switches this row to the download
				' path.
				If row.LastError = -10 Then
					download = True
				End If
			End If

			If download Then
				Dim url As String = row.Table.DataProvider.GetDataUrl(row.Keys)
				If String.IsNullOrEmpty(url) Then
					row.LastError = -3
				Else
					' The "test-data" URL re-reads the cache file with no network call, but
					' download stays True, so the trace says Downloaded and the next row is
					' delayed.
					If String.Equals(url, "test-data", StringComparison.Ordinal) Then
						row.LastError = row.Table.DataProvider.GetDataFromFile(row.Keys, rowData, fileName)
					Else
						If RtdConfiguration.TraceDownload Then
							RtdTrace.WriteLine("Loading: {0}", url)
						End If
						' Downloading into a separate .tmp file leaves the existing cache file in
						' place until the new data has parsed with at least one value.
						Dim fileNameTmp As String = Path.ChangeExtension(fileName, ".tmp")
						If File.Exists(fileNameTmp) Then
							File.Delete(fileNameTmp)
						End If
						Dim useYahooKey As Boolean = row.Table.AuthProvider = RtdTable.AuthProviders.Yahoo
						row.LastError = WebDataManager.DownloadData(url, useYahooKey, fileNameTmp, message)
						If row.LastError = 0 Then
							row.LastError = row.Table.DataProvider.GetDataFromFile(row.Keys, rowData, fileNameTmp)
							If row.LastError <> 0 Then
								row.LastMessage = "Data file parse error"
							Else
								' LastError stays 0 here, so the row still reaches the Case 0
								' branch below while the cache file is not replaced.
								If rowData.Count = 0 Then
									row.LastMessage = "Data file has no values"
								Else
									If File.Exists(fileName) Then
										File.Delete(fileName)
									End If
									'Prevent sharing violation
									For i As Integer = 0 To 2
										' Up to three move attempts with a 100 ms pause after each
										' failed one; if all fail, the .tmp file stays and
										' lastWrite keeps its earlier value.
										Try
											File.Move(fileNameTmp, fileName)
											If File.Exists(fileName) Then
												Dim fi As FileInfo = New FileInfo(fileName)
												lastWrite = fi.LastWriteTime
												Exit For
											End If
										Catch ex As Exception
											Thread.Sleep(100)
										End Try
									Next
								End If
							End If
						Else
							' The download message is kept for the trace, and the partial .tmp
							' file is removed so the next attempt starts clean.
							row.LastMessage = message
							If File.Exists(fileNameTmp) Then
								File.Delete(fileNameTmp)
							End If
						End If
					End If
				End If
			End If
		Catch ex As FileNotFoundException
			' Only these exception types become -2; any other exception leaves LoadRow to the
			' caller.
			row.LastError = -2
			row.LastMessage = ex.Message
		Catch ex As DirectoryNotFoundException
			row.LastError = -2
			row.LastMessage = ex.Message
		Catch ex As IOException
			row.LastError = -2
			row.LastMessage = ex.Message
		Catch ex As UriFormatException
			row.LastError = -2
			row.LastMessage = ex.Message
		Catch ex As InvalidOperationException
			row.LastError = -2
			row.LastMessage = ex.Message
		Catch ex As NotSupportedException
			row.LastError = -2
			row.LastMessage = ex.Message
		End Try

		If RtdConfiguration.TraceDownload Then
			RtdTrace.WriteLine("{0} {1,-7} {2} {3} {4}",
			 row.Table.TableName, row.RowID, If(download, "Downloaded", "Loaded from cache"),
			 If(row.LastError <> 0, row.LastError.ToString("G"), ""), row.LastMessage)
		End If

		' Only success updates the row and Excel; on any error the row keeps its previous values.
		Select Case row.LastError
			Case 0
				'Loaded
				' The rtd_StaticValues marker is removed before Update so it never becomes a
				' field. The flag makes LoadRows skip this row from then on.
				If rowData.ContainsKey("rtd_StaticValues") Then
					row.StaticValues = True
					rowData.Remove("rtd_StaticValues")
				End If
				row.Update(rowData, lastWrite)
				UpdateExcel()
		End Select

		' The next row waits whenever this one took the download path, whether or not the download
		' or parse succeeded.
		nextDelayRequired = download
	End Sub

#Region "Web-related methods"

	''' <summary>
	''' Returns 0 after writing the response body to fileName; an HTTP error status such as 404 on a
	''' protocol error; the WebExceptionStatus number for other web failures; -3 for the caught
	''' exception types. Other IOExceptions reach LoadRow, which maps them to -2.
	''' </summary>
	Friend Shared Function DownloadData(url As String, useYahooKey As Boolean, fileName As String, ByRef message As String) As Integer
		Try
			Dim wr As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
			wr.Method = "GET"
			' The request is signed only for Yahoo tables and only when a consumer secret is
			' configured.
			If useYahooKey AndAlso Not String.IsNullOrEmpty(RtdConfiguration.YahooConsumerSecret) Then
				YahooTwoPhaseOAuth1.SetRequestAuth(wr, RtdConfiguration.YahooConsumerKey, RtdConfiguration.YahooConsumerSecret)
			End If
			Dim r As HttpWebResponse = Nothing
			Dim ex As WebException = Nothing
			Try
				r = DirectCast(wr.GetResponse(), HttpWebResponse)
			Catch ex
				If ex.Status = WebExceptionStatus.ProtocolError Then
					r = DirectCast(ex.Response, HttpWebResponse)
					message = ex.Message
					' The error response is disposed, and only its status code is returned.
					Using r
						Return CInt(r.StatusCode)
					End Using
				Else
					message = ex.Message
					Return CInt(ex.Status)
				End If
			End Try
			Dim responseText As String
			' The whole body is read as text and rewritten with File.WriteAllText, so the cache
			' holds decoded text rather than the raw bytes.
			Using sr As StreamReader = New StreamReader(r.GetResponseStream())
				responseText = sr.ReadToEnd()
			End Using
			File.WriteAllText(fileName, responseText)
			Return 0
		Catch ex As UriFormatException
			message = ex.Message
		Catch ex As FileNotFoundException
			message = ex.Message
		Catch ex As DirectoryNotFoundException
			message = ex.Message
		Catch ex As InvalidOperationException
			message = ex.Message
		Catch ex As NotSupportedException
			message = ex.Message
		End Try
		Return -3
	End Function

#End Region

End Class
