Imports System.Globalization
Imports System.Data
Imports System.Math

Public Class dbValue

	''' <summary>
	''' A trailing % divides by 100, so "12.5 %" gives 0.125. Text that does not parse gives DBNull.
	''' </summary>
	Private Shared Function ExcelValueToDouble(value As String) As Object
		Dim d As Double
		Dim isPercent As Boolean = value.EndsWith("%", StringComparison.Ordinal)
		If isPercent Then
			value = value.Substring(0, value.Length - 1).TrimEnd()
		End If
		' NumberStyles.Any with invariant culture accepts "1,234.5" and reads "(5)" as -5. It also
		' reads "1,5" as 15.
		If Double.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
			If isPercent Then
				d *= 0.01
			End If
			ExcelValueToDouble = d
		Else
			ExcelValueToDouble = DBNull.Value
		End If
	End Function

	Private Shared Function ExcelValueToDateTime(value As String) As Object
		Dim dt As DateTime
		Dim d As Double

		'Try Excel-generated number according to OLE DATE format
		If (Double.TryParse(value, NumberStyles.Float, New NumberFormatInfo() With {.NumberDecimalSeparator = "."}, d) OrElse
		 Double.TryParse(value, NumberStyles.Float, New NumberFormatInfo() With {.NumberDecimalSeparator = ","}, d)) AndAlso
		 d > -657435.0 AndAlso d < 2958466.0 Then
			' Any number in the OLE date range is taken as an OLE date serial before date text is
			' tried. 1.5 gives 1899-12-31 12:00, and "1,5" gives the same through the comma
			' separator. Numbers beyond it, such as "20240131", go on to the formats below.
			Return DateTime.FromOADate(d)
		End If

		'Try Current Culture
		' NoCurrentDateDefault gives time-only text the date 0001-01-01 instead of today.
		If DateTime.TryParse(value, CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
			Return dt
		End If

		'Try Invariant Culture
		If DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
			Return dt
		End If

		'Try special formats with Invariant Culture
		If DateTime.TryParseExact(value,
		 New String() {"yyyy-MM-dd HH:mm:ss",
		  "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.fffffff",
		  "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.fff", "yyyyMMdd HH:mm:ss.fffffff",
		  "yyyy-MM-dd", "yyyyMMdd",
		  "HH:mm:ss", "HH:mm:ss.fff", "HH:mm:ss.fffffff"},
		 CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
			Return dt
		End If

		'Everything failed
		Return DBNull.Value
	End Function

	''' <summary>
	''' Blank or whitespace-only text gives DBNull. Integer types also return a Double, so "3.7"
	''' stays 3.7 for an Int32 column. Unlisted types return the text unchanged.
	''' </summary>
	Public Shared Function ExcelValueToDbValue(value As String, targetType As DbType) As Object
		If String.IsNullOrEmpty(value) Then Return DBNull.Value
		If String.IsNullOrEmpty(value.Trim()) Then Return DBNull.Value

		Select Case targetType
			Case DbType.Currency, DbType.Decimal, DbType.Double, DbType.Single, DbType.VarNumeric
				Return ExcelValueToDouble(value)
			Case DbType.Byte, DbType.Int16, DbType.Int32, DbType.Int64, DbType.UInt16, DbType.UInt32, DbType.UInt64
				Return ExcelValueToDouble(value)
			Case DbType.Date, DbType.DateTime, DbType.DateTime2
				Return ExcelValueToDateTime(value)
			' Time columns get a TimeSpan, and the date part is dropped.
			Case DbType.Time
				Dim dt As Object = ExcelValueToDateTime(value)
				If IsDBNull(dt) Then
					Return dt
				Else
					Return CDate(dt).TimeOfDay
				End If
			Case Else
				Return value
		End Select
	End Function

End Class
