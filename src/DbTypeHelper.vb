''' <summary>
''' Translates a type name, given as a string, into a System.Data.DbType. The abstract base holds a
''' lookup table, and each subclass fills it by overriding GetTypeMap: one table uses the .NET type
''' names that Type.ToString gives, and the others use the type spellings of various database and
''' service back ends. GetDbType builds the table on its first call on an instance and reuses it
''' after that. Any name absent from the table comes back as DbType.Object, including a near miss in
''' letter case or length suffix.
''' </summary>
Public MustInherit Class DbTypeHelper
    ''' <summary>
    ''' Cached name-to-DbType table for this instance; it stays Nothing until the first GetDbType
    ''' call fills it from GetTypeMap.
    ''' </summary>
    Private TypeMap As Dictionary(Of String, DbType)

    ''' <summary>
    ''' Subclasses return a newly built table of exact type-name strings. It must not return
    ''' Nothing, because GetDbType calls TryGetValue on the result without a check. Keys are matched
    ''' with the Dictionary's default ordinal, case-sensitive comparer.
    ''' </summary>
    Protected MustOverride Function GetTypeMap() As Dictionary(Of String, DbType)

    Public Function GetDbType(typeName As String) As DbType
        ' GetTypeMap runs only while the cache is empty, so each instance builds its table once
        ' and every later lookup reuses it.
        If TypeMap Is Nothing Then
            TypeMap = GetTypeMap()
        End If
        Dim mappedType As DbType = DbType.Object
        ' The lookup is exact and case-sensitive. With DbTypeHelperSqlServer, for example, "int"
        ' gives Int32, but "INT" or "int identity" misses and takes the Object branch. A Nothing
        ' typeName makes TryGetValue throw ArgumentNullException instead of returning Object.
        If (TypeMap.TryGetValue(typeName, mappedType)) Then
            Return mappedType
        Else
            ' Unknown names return Object, which is also a value several tables assign on purpose
            ' (for example "geography"), so a caller cannot tell an unmapped name from one mapped
            ' to Object.
            Return DbType.Object
        End If
    End Function
End Class

''' <summary>
''' Keys here are the strings Type.ToString gives, so callers must pass that full form:
''' GetType(Int32) yields "System.Int32", not "Int32" or "Integer".
''' </summary>
Public Class DbTypeHelperSystem
    Inherits DbTypeHelper

    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        Dim typeMap = New Dictionary(Of String, DbType)
        ' Entries are set through the indexer rather than Add, so a repeated key would overwrite
        ' the earlier value instead of throwing; the same holds in every override below.
        typeMap(GetType(Byte).ToString()) = DbType.Byte
        typeMap(GetType(SByte).ToString()) = DbType.SByte
        typeMap(GetType(Int16).ToString()) = DbType.Int16
        typeMap(GetType(UInt16).ToString()) = DbType.UInt16
        typeMap(GetType(Int32).ToString()) = DbType.Int32
        typeMap(GetType(UInt32).ToString()) = DbType.UInt32
        typeMap(GetType(Int64).ToString()) = DbType.Int64
        typeMap(GetType(UInt64).ToString()) = DbType.UInt64
        typeMap(GetType(Single).ToString()) = DbType.[Single]
        typeMap(GetType(Double).ToString()) = DbType.[Double]
        typeMap(GetType(Decimal).ToString()) = DbType.[Decimal]
        typeMap(GetType(Boolean).ToString()) = DbType.[Boolean]
        typeMap(GetType(String).ToString()) = DbType.[String]
        ' A single Char becomes a fixed-length Unicode string, since DbType has no character
        ' member.
        typeMap(GetType(Char).ToString()) = DbType.StringFixedLength
        typeMap(GetType(Guid).ToString()) = DbType.Guid
        typeMap(GetType(DateTime).ToString()) = DbType.DateTime
        typeMap(GetType(DateTimeOffset).ToString()) = DbType.DateTimeOffset
        typeMap(GetType(TimeSpan).ToString()) = DbType.Time
        ' Array types stringify with brackets, so this key is "System.Byte[]"; no other array type
        ' is listed, so any other array falls back to Object.
        typeMap(GetType(Byte()).ToString()) = DbType.Binary
        ' Nullable types stringify as "System.Nullable`1[System.Byte]" and so need keys of their
        ' own. Each maps to the same DbType as its underlying type, so the result does not show
        ' whether the type was nullable.
        typeMap(GetType(Nullable(Of Byte)).ToString()) = DbType.Byte
        typeMap(GetType(Nullable(Of SByte)).ToString()) = DbType.SByte
        typeMap(GetType(Nullable(Of Int16)).ToString()) = DbType.Int16
        typeMap(GetType(Nullable(Of UInt16)).ToString()) = DbType.UInt16
        typeMap(GetType(Nullable(Of Int32)).ToString()) = DbType.Int32
        typeMap(GetType(Nullable(Of UInt32)).ToString()) = DbType.UInt32
        typeMap(GetType(Nullable(Of Int64)).ToString()) = DbType.Int64
        typeMap(GetType(Nullable(Of UInt64)).ToString()) = DbType.UInt64
        typeMap(GetType(Nullable(Of [Single])).ToString()) = DbType.[Single]
        typeMap(GetType(Nullable(Of [Double])).ToString()) = DbType.[Double]
        typeMap(GetType(Nullable(Of [Decimal])).ToString()) = DbType.[Decimal]
        typeMap(GetType(Nullable(Of [Boolean])).ToString()) = DbType.[Boolean]
        typeMap(GetType(Nullable(Of [Char])).ToString()) = DbType.StringFixedLength
        typeMap(GetType(Nullable(Of Guid)).ToString()) = DbType.Guid
        typeMap(GetType(Nullable(Of DateTime)).ToString()) = DbType.DateTime
        typeMap(GetType(Nullable(Of DateTimeOffset)).ToString()) = DbType.DateTimeOffset
        typeMap(GetType(Nullable(Of TimeSpan)).ToString()) = DbType.Time
        Return typeMap
    End Function
End Class

''' <summary>
''' Keys are lower-case type names. Because lookups are exact, a name carrying a length or precision
''' matches only where that exact spelling is listed, so "varchar(50)" returns Object.
''' </summary>
Public Class DbTypeHelperSqlServer
    Inherits DbTypeHelper

    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        Dim typeMap = New Dictionary(Of String, DbType)
        typeMap("int") = DbType.Int32
        typeMap("tinyint") = DbType.[Byte]
        typeMap("smallint") = DbType.Int16
        typeMap("bigint") = DbType.Int64
        typeMap("bit") = DbType.[Boolean]
        typeMap("float") = DbType.[Double]
        typeMap("numeric") = DbType.[Decimal]
        typeMap("decimal") = DbType.[Decimal]
        typeMap("real") = DbType.[Single]
        typeMap("smallmoney") = DbType.Decimal
        typeMap("money") = DbType.Decimal
        typeMap("date") = DbType.Date
        typeMap("smalldatetime") = DbType.DateTime
        typeMap("datetime") = DbType.DateTime
        typeMap("datetime2") = DbType.DateTime2
        ' Fractional-second precisions 0 through 7 each need their own key, because the suffix is
        ' part of the lookup string; all of them map to DateTime2.
        typeMap("datetime2(0)") = DbType.DateTime2
        typeMap("datetime2(1)") = DbType.DateTime2
        typeMap("datetime2(2)") = DbType.DateTime2
        typeMap("datetime2(3)") = DbType.DateTime2
        typeMap("datetime2(4)") = DbType.DateTime2
        typeMap("datetime2(5)") = DbType.DateTime2
        typeMap("datetime2(6)") = DbType.DateTime2
        typeMap("datetime2(7)") = DbType.DateTime2
        typeMap("datetimeoffset") = DbType.DateTimeOffset
        typeMap("datetimeoffset(0)") = DbType.DateTimeOffset
        typeMap("datetimeoffset(1)") = DbType.DateTimeOffset
        typeMap("datetimeoffset(2)") = DbType.DateTimeOffset
        typeMap("datetimeoffset(3)") = DbType.DateTimeOffset
        typeMap("datetimeoffset(4)") = DbType.DateTimeOffset
        typeMap("datetimeoffset(5)") = DbType.DateTimeOffset
        typeMap("datetimeoffset(6)") = DbType.DateTimeOffset
        typeMap("datetimeoffset(7)") = DbType.DateTimeOffset
        typeMap("time") = DbType.Time
        typeMap("time(0)") = DbType.Time
        typeMap("time(1)") = DbType.Time
        typeMap("time(2)") = DbType.Time
        typeMap("time(3)") = DbType.Time
        typeMap("time(4)") = DbType.Time
        typeMap("time(5)") = DbType.Time
        typeMap("time(6)") = DbType.Time
        typeMap("time(7)") = DbType.Time
        ' The n-prefixed names map to the Unicode String kinds, while their unprefixed
        ' counterparts map to the Ansi kinds, so the DbType keeps the encoding distinction.
        typeMap("nvarchar") = DbType.[String]
        typeMap("varchar") = DbType.AnsiString
        typeMap("nchar") = DbType.StringFixedLength
        typeMap("char") = DbType.AnsiStringFixedLength
        typeMap("sysname") = DbType.[String]
        ' Only the -1 length form of varchar and nvarchar is listed; any other explicit length
        ' misses.
        typeMap("varchar(-1)") = DbType.AnsiString
        typeMap("nvarchar(-1)") = DbType.String
        typeMap("text") = DbType.[String]
        typeMap("ntext") = DbType.[String]
        typeMap("xml") = DbType.Xml
        typeMap("sql_variant") = DbType.Object
        typeMap("uniqueidentifier") = DbType.Guid
        ' Types with no DbType counterpart of their own are mapped either to Binary, for
        ' byte-oriented values, or to Object.
        typeMap("hierarchyid") = DbType.Binary
        typeMap("timestamp") = DbType.Binary
        typeMap("rowversion") = DbType.Binary
        typeMap("binary") = DbType.Binary
        typeMap("varbinary") = DbType.Binary
        typeMap("image") = DbType.Binary
        typeMap("table") = DbType.Object
        typeMap("cursor") = DbType.Object
        typeMap("geography") = DbType.Object
        typeMap("geometry") = DbType.Object
        Return typeMap
    End Function
End Class

''' <summary>
''' A smaller lower-case table: it has no varchar, char, decimal or date-only keys, so those names
''' come back as Object from this subclass.
''' </summary>
Public Class DbTypeHelperSqlServerCE
    Inherits DbTypeHelper

    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        Dim typeMap = New Dictionary(Of String, DbType)
        typeMap("int") = DbType.Int32
        typeMap("tinyint") = DbType.[Byte]
        typeMap("smallint") = DbType.Int16
        typeMap("bigint") = DbType.Int64
        typeMap("bit") = DbType.[Boolean]
        typeMap("float") = DbType.[Double]
        typeMap("numeric") = DbType.Decimal
        typeMap("real") = DbType.[Single]
        ' Unlike DbTypeHelperSqlServer, this table maps money to Currency rather than Decimal.
        typeMap("money") = DbType.Currency
        typeMap("datetime") = DbType.DateTime
        typeMap("nvarchar") = DbType.[String]
        typeMap("nchar") = DbType.StringFixedLength
        typeMap("ntext") = DbType.[String]
        typeMap("uniqueidentifier") = DbType.Guid
        typeMap("timestamp") = DbType.Binary
        typeMap("rowversion") = DbType.Binary
        typeMap("binary") = DbType.Binary
        typeMap("varbinary") = DbType.Binary
        typeMap("image") = DbType.Binary
        Return typeMap
    End Function
End Class

''' <summary>
''' Keys are upper-case, so lower-case input misses and yields Object.
''' </summary>
Public Class DbTypeHelperOracle
    Inherits DbTypeHelper

    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        Dim typeMap = New Dictionary(Of String, DbType)
        typeMap("FLOAT") = DbType.[Single]
        typeMap("BINARY_FLOAT") = DbType.[Double]
        typeMap("BINARY_DOUBLE") = DbType.[Double]
        typeMap("NUMBER") = DbType.[Decimal]
        typeMap("DATE") = DbType.[Date]
        typeMap("TIMESTAMP") = DbType.DateTime
        ' Timestamp precision decides the DbType: precisions 0 to 3 map to DateTime and 4 to 9 map
        ' to DateTime2, so "TIMESTAMP(3)" gives DateTime and "TIMESTAMP(6)" gives DateTime2. The
        ' same split repeats for the LOCAL TIME ZONE forms below.
        typeMap("TIMESTAMP(0)") = DbType.DateTime
        typeMap("TIMESTAMP(1)") = DbType.DateTime
        typeMap("TIMESTAMP(2)") = DbType.DateTime
        typeMap("TIMESTAMP(3)") = DbType.DateTime
        typeMap("TIMESTAMP(4)") = DbType.DateTime2
        typeMap("TIMESTAMP(5)") = DbType.DateTime2
        typeMap("TIMESTAMP(6)") = DbType.DateTime2
        typeMap("TIMESTAMP(7)") = DbType.DateTime2
        typeMap("TIMESTAMP(8)") = DbType.DateTime2
        typeMap("TIMESTAMP(9)") = DbType.DateTime2
        typeMap("TIMESTAMP WITH LOCAL TIME ZONE") = DbType.DateTime
        typeMap("TIMESTAMP(0) WITH LOCAL TIME ZONE") = DbType.DateTime
        typeMap("TIMESTAMP(1) WITH LOCAL TIME ZONE") = DbType.DateTime
        typeMap("TIMESTAMP(2) WITH LOCAL TIME ZONE") = DbType.DateTime
        typeMap("TIMESTAMP(3) WITH LOCAL TIME ZONE") = DbType.DateTime
        typeMap("TIMESTAMP(4) WITH LOCAL TIME ZONE") = DbType.DateTime2
        typeMap("TIMESTAMP(5) WITH LOCAL TIME ZONE") = DbType.DateTime2
        typeMap("TIMESTAMP(6) WITH LOCAL TIME ZONE") = DbType.DateTime2
        typeMap("TIMESTAMP(7) WITH LOCAL TIME ZONE") = DbType.DateTime2
        typeMap("TIMESTAMP(8) WITH LOCAL TIME ZONE") = DbType.DateTime2
        typeMap("TIMESTAMP(9) WITH LOCAL TIME ZONE") = DbType.DateTime2
        ' Zoned timestamps map to DateTimeOffset at every precision, unlike the LOCAL TIME ZONE
        ' forms above.
        typeMap("TIMESTAMP WITH TIME ZONE") = DbType.DateTimeOffset
        typeMap("TIMESTAMP(0) WITH TIME ZONE") = DbType.DateTimeOffset
        typeMap("TIMESTAMP(1) WITH TIME ZONE") = DbType.DateTimeOffset
        typeMap("TIMESTAMP(2) WITH TIME ZONE") = DbType.DateTimeOffset
        typeMap("TIMESTAMP(3) WITH TIME ZONE") = DbType.DateTimeOffset
        typeMap("TIMESTAMP(4) WITH TIME ZONE") = DbType.DateTimeOffset
        typeMap("TIMESTAMP(5) WITH TIME ZONE") = DbType.DateTimeOffset
        typeMap("TIMESTAMP(6) WITH TIME ZONE") = DbType.DateTimeOffset
        typeMap("TIMESTAMP(7) WITH TIME ZONE") = DbType.DateTimeOffset
        typeMap("TIMESTAMP(8) WITH TIME ZONE") = DbType.DateTimeOffset
        typeMap("TIMESTAMP(9) WITH TIME ZONE") = DbType.DateTimeOffset
        typeMap("NVARCHAR2") = DbType.[String]
        typeMap("VARCHAR2") = DbType.[String]
        typeMap("NCHAR") = DbType.StringFixedLength
        typeMap("CHAR") = DbType.StringFixedLength
        typeMap("CLOB") = DbType.[String]
        typeMap("NCLOB") = DbType.[String]
        typeMap("LONG") = DbType.[String]
        typeMap("RAW") = DbType.[Binary]
        ' Besides plain RAW, only RAW(16) is listed; RAW with any other length returns Object.
        typeMap("RAW(16)") = DbType.[Binary]
        typeMap("ROWID") = DbType.[Object]
        typeMap("UROWID") = DbType.[Object]
        ' Year-to-month intervals have no matching DbType, so each precision is listed only to map
        ' it to Object explicitly.
        typeMap("INTERVAL YEAR TO MONTH") = DbType.[Object]
        typeMap("INTERVAL YEAR(0) TO MONTH") = DbType.[Object]
        typeMap("INTERVAL YEAR(1) TO MONTH") = DbType.[Object]
        typeMap("INTERVAL YEAR(2) TO MONTH") = DbType.[Object]
        typeMap("INTERVAL YEAR(3) TO MONTH") = DbType.[Object]
        typeMap("INTERVAL YEAR(4) TO MONTH") = DbType.[Object]
        typeMap("INTERVAL YEAR(5) TO MONTH") = DbType.[Object]
        typeMap("INTERVAL YEAR(6) TO MONTH") = DbType.[Object]
        typeMap("INTERVAL YEAR(7) TO MONTH") = DbType.[Object]
        typeMap("INTERVAL YEAR(8) TO MONTH") = DbType.[Object]
        typeMap("INTERVAL YEAR(9) TO MONTH") = DbType.[Object]
        typeMap("BLOB") = DbType.Binary
        typeMap("LANG RAW") = DbType.Binary
        typeMap("BFILE") = DbType.Object
        ' Only the unparameterized day-to-second interval is listed; a form with precisions
        ' misses, which gives the same Object result anyway.
        typeMap("INTERVAL DAY TO SECOND") = DbType.Object
        Return typeMap
    End Function
End Class

''' <summary>
''' Keys are upper-case again; timestamp precisions 0 to 3 map to DateTime and 4 to 12 map to
''' DateTime2.
''' </summary>
Public Class DbTypeHelperDB2
    Inherits DbTypeHelper

    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        Dim typeMap = New Dictionary(Of String, DbType)
        typeMap("INTEGER") = DbType.Int32
        typeMap("TINYINT") = DbType.[Byte]
        typeMap("SMALLINT") = DbType.Int16
        typeMap("BIGINT") = DbType.Int64
        ' BOOLEAN maps to Byte in this table, not to Boolean as it does in DbTypeHelperMySql and
        ' DbTypeHelperNuoDB.
        typeMap("BOOLEAN") = DbType.[Byte]
        typeMap("DOUBLE") = DbType.[Double]
        typeMap("DECIMAL") = DbType.[Decimal]
        typeMap("DECFLOAT") = DbType.[Decimal]
        typeMap("REAL") = DbType.[Single]
        typeMap("VARCHAR") = DbType.String
        typeMap("CHARACTER") = DbType.StringFixedLength
        typeMap("VARGRAPHIC") = DbType.String
        typeMap("GRAPHIC") = DbType.StringFixedLength
        typeMap("CLOB") = DbType.String
        typeMap("DBCLOB") = DbType.String
        typeMap("LONG VARCHAR") = DbType.String
        typeMap("LONG VARGRAPHIC") = DbType.String
        typeMap("TIME") = DbType.Time
        typeMap("DATE") = DbType.Date
        typeMap("TIMESTAMP") = DbType.DateTime
        typeMap("TIMESTAMP(0)") = DbType.DateTime
        typeMap("TIMESTAMP(1)") = DbType.DateTime
        typeMap("TIMESTAMP(2)") = DbType.DateTime
        typeMap("TIMESTAMP(3)") = DbType.DateTime
        typeMap("TIMESTAMP(4)") = DbType.DateTime2
        typeMap("TIMESTAMP(5)") = DbType.DateTime2
        typeMap("TIMESTAMP(6)") = DbType.DateTime2
        typeMap("TIMESTAMP(7)") = DbType.DateTime2
        typeMap("TIMESTAMP(8)") = DbType.DateTime2
        typeMap("TIMESTAMP(9)") = DbType.DateTime2
        typeMap("TIMESTAMP(10)") = DbType.DateTime2
        typeMap("TIMESTAMP(11)") = DbType.DateTime2
        typeMap("TIMESTAMP(12)") = DbType.DateTime2
        typeMap("XML") = DbType.[Object]
        typeMap("BLOB") = DbType.Binary
        typeMap("DATALINK") = DbType.Object
        Return typeMap
    End Function
End Class

''' <summary>
''' Keys are lower-case and carry no length or modifier suffix, so a name such as "varchar(255)" or
''' "int unsigned" returns Object.
''' </summary>
Public Class DbTypeHelperMySql
    Inherits DbTypeHelper

    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        Dim typeMap = New Dictionary(Of String, DbType)
        typeMap("int") = DbType.Int32
        typeMap("tinyint") = DbType.[Byte]
        typeMap("smallint") = DbType.Int16
        ' mediumint maps to Int64, as bigint does, and year maps to Int16.
        typeMap("mediumint") = DbType.Int64
        typeMap("bigint") = DbType.Int64
        typeMap("year") = DbType.Int16
        typeMap("bit") = DbType.[Boolean]
        typeMap("decimal") = DbType.[Decimal]
        typeMap("float") = DbType.[Double]
        typeMap("double") = DbType.[Double]
        typeMap("time") = DbType.Time
        typeMap("date") = DbType.Date
        typeMap("datetime") = DbType.DateTime
        typeMap("timestamp") = DbType.DateTime
        typeMap("varchar") = DbType.String
        typeMap("char") = DbType.StringFixedLength
        typeMap("tinytext") = DbType.[String]
        typeMap("text") = DbType.[String]
        typeMap("mediumtext") = DbType.[String]
        typeMap("longtext") = DbType.[String]
        typeMap("enum") = DbType.[String]
        typeMap("set") = DbType.[String]
        typeMap("blob") = DbType.[Binary]
        typeMap("tinyblob") = DbType.[Binary]
        typeMap("mediumblob") = DbType.[Binary]
        typeMap("longblob") = DbType.[Binary]
        typeMap("binary") = DbType.[Binary]
        typeMap("varbinary") = DbType.[Binary]
        ' Spatial types all map to Object.
        typeMap("geometry") = DbType.[Object]
        typeMap("point") = DbType.[Object]
        typeMap("linestring") = DbType.[Object]
        typeMap("polygon") = DbType.[Object]
        typeMap("multipoint") = DbType.[Object]
        typeMap("multilinestring") = DbType.[Object]
        typeMap("multipolygon") = DbType.[Object]
        typeMap("geometrycollection") = DbType.[Object]
        Return typeMap
    End Function
End Class

''' <summary>
''' Keys are lower-case; number and numeric map to Double while decimal maps to Decimal, so these
''' three names give different results.
''' </summary>
Public Class DbTypeHelperNuoDB
    Inherits DbTypeHelper

    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        Dim typeMap = New Dictionary(Of String, DbType)
        typeMap("integer") = DbType.Int32
        typeMap("smallint") = DbType.Int16
        typeMap("bigint") = DbType.Int64
        typeMap("boolean") = DbType.[Boolean]
        typeMap("float") = DbType.[Double]
        typeMap("double") = DbType.[Double]
        typeMap("number") = DbType.[Double]
        typeMap("numeric") = DbType.[Double]
        typeMap("decimal") = DbType.[Decimal]
        typeMap("time") = DbType.Time
        typeMap("date") = DbType.Date
        typeMap("timestamp") = DbType.DateTime
        typeMap("varchar") = DbType.String
        typeMap("nvarchar") = DbType.String
        typeMap("char") = DbType.StringFixedLength
        typeMap("nchar") = DbType.StringFixedLength
        typeMap("string") = DbType.String
        typeMap("text") = DbType.[String]
        typeMap("clob") = DbType.[String]
        typeMap("enum") = DbType.[String]
        typeMap("blob") = DbType.[Binary]
        typeMap("binary") = DbType.[Binary]
        ' A two-word name is one key; the lookup does not split or trim it.
        typeMap("binary varying") = DbType.Binary
        typeMap("varbinary") = DbType.[Binary]
        Return typeMap
    End Function
End Class

''' <summary>
''' Keys carry the "Edm." prefix, so a bare "Int32" misses; Edm.Float maps to Double here rather
''' than Single.
''' </summary>
Public Class DbTypeHelperOData
    Inherits DbTypeHelper

    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        Dim typeMap = New Dictionary(Of String, DbType)
        typeMap("Edm.Int32") = DbType.Int32
        typeMap("Edm.Int16") = DbType.Int16
        typeMap("Edm.Int64") = DbType.Int64
        typeMap("Edm.SByte") = DbType.SByte
        typeMap("Edm.Byte") = DbType.[Byte]
        typeMap("Edm.Boolean") = DbType.[Boolean]
        typeMap("Edm.Double") = DbType.[Double]
        typeMap("Edm.Float") = DbType.[Double]
        typeMap("Edm.Decimal") = DbType.[Decimal]
        typeMap("Edm.Guid") = DbType.[Guid]
        typeMap("Edm.DateTime") = DbType.[DateTime]
        typeMap("Edm.DateTimeOffset") = DbType.[DateTimeOffset]
        typeMap("Edm.Time") = DbType.Time
        typeMap("Edm.String") = DbType.[String]
        typeMap("Edm.Binary") = DbType.[Binary]
        Return typeMap
    End Function
End Class
