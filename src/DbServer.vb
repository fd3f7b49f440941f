' Keeps one shared DbServer per DbServerType, built on first request by GetServer and cached in a
' shared dictionary. For each kind of server, the private constructor picks a display name, a
' quoting pattern for identifiers, a queries object and a type helper. QualifiedName uses that
' quoting pattern to build schema-qualified names. Equals and Compare look only at ServerType and
' treat Nothing as equal to Nothing and lower than any instance.
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Globalization

''' <summary>
''' سازگاری برای سرورهای مختلف
''' </summary>
''' <remarks></remarks>
<System.Diagnostics.DebuggerDisplay("{ServerType}")> _
Friend Class DbServer

    ''' <summary>
    ''' Holds one instance per server type, and only GetServer adds entries, so every caller asking
    ''' for the same type shares its queries and type helper objects.
    ''' </summary>
    Private Shared Servers As Dictionary(Of DbServerType, DbServer) = New Dictionary(Of DbServerType, DbServer)()

    ''' <summary>
    ''' Two distinct objects with the same ServerType count as equal, and two Nothing values are
    ''' equal as well.
    ''' </summary>
    Public Shared Function Equals(objA As DbServer, objB As DbServer) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then Return True
        If objA Is Nothing OrElse objB Is Nothing Then Return False
        Return objA.ServerType = objB.ServerType
    End Function

    ''' <summary>
    ''' Nothing sorts before any instance; otherwise the order follows the underlying enum values of
    ''' ServerType.
    ''' </summary>
    Public Shared Function Compare(objA As DbServer, objB As DbServer) As Integer
        If objA Is Nothing AndAlso objB Is Nothing Then Return 0
        If objA Is Nothing Then Return -1
        If objB Is Nothing Then Return 1
        If objA.ServerType < objB.ServerType Then Return -1
        If objA.ServerType > objB.ServerType Then Return 1
        Return 0
    End Function

    Private _Name As String
    Private _ServerType As DbServerType = DbServerType.NotInitialized

    Private _Queries As IDbServerQueries

    ''' <summary>
    ''' Instances come only through GetServer; any type without a branch here, including
    ''' NotInitialized, throws ArgumentException, so it never reaches the cache.
    ''' </summary>
    Private Sub New(serverType As DbServerType)
        Me._ServerType = serverType
        Select Case Me._ServerType
            Case DbServerType.SqlServer
                _Name = "Microsoft SQL Server"
                ' With this pattern, the name Orders is formatted as [Orders].
                _ObjectNameFormat = "[{0}]"
                _Queries = New DbServerQueriesSqlServer()
                _TypeHelper = New DbTypeHelperSqlServer()

            Case DbServerType.SqlServerCE
                _Name = "Microsoft SQL Server Compact"
                _ObjectNameFormat = "[{0}]"
                _Queries = New DbServerQueriesSqlServerCE()
                _TypeHelper = New DbTypeHelperSqlServerCE()

            Case DbServerType.Oracle
                _Name = "Oracle Database"
                _ObjectNameFormat = """{0}"""
                _Queries = New DbServerQueriesOracle()
                _TypeHelper = New DbTypeHelperOracle()

            Case DbServerType.DB2
                _Name = "IBM DB2"
                _ObjectNameFormat = """{0}"""
                _Queries = New DbServerQueriesDB2()
                _TypeHelper = New DbTypeHelperDB2()

            Case DbServerType.MySql
                _Name = "MySQL"
                _ObjectNameFormat = "`{0}`"
                _Queries = New DbServerQueriesMySql()
                _TypeHelper = New DbTypeHelperMySql()

            Case DbServerType.NuoDB
                _Name = "NuoDB"
                _ObjectNameFormat = """{0}"""
                _Queries = New DbServerQueriesNuoDB()
                _TypeHelper = New DbTypeHelperNuoDB()

            Case Else
                Throw New ArgumentException("Unknown serverType", "serverType")
        End Select
    End Sub

    Public Property Name As String
        Get
            ' Falls back to the enum member name when no display name is set, for example after a
            ' derived class assigns an empty string.
            If String.IsNullOrEmpty(_Name) Then
                Return Me._ServerType.ToString()
            End If
            Return _Name
        End Get
        Protected Set(value As String)
            _Name = value
        End Set
    End Property

    Public ReadOnly Property ServerType As DbServerType
        Get
            Return _ServerType
        End Get
    End Property

    Friend ReadOnly Property Queries As IDbServerQueries
        Get
            Return _Queries
        End Get
    End Property

    Public Property ObjectNameFormat As String
        Get
            Return _ObjectNameFormat
        End Get
        Protected Set(value As String)
            _ObjectNameFormat = value
        End Set
    End Property
    ''' <summary>
    ''' This default leaves names unquoted, but every constructor branch replaces it.
    ''' </summary>
    Private _ObjectNameFormat As String = "{0}"

    Friend Function QualifiedName(schema As String, name As String) As String
        ' Example for MySql: schema sales with name Orders gives `sales`.`Orders`, while an empty
        ' schema gives just `Orders`.
        If String.IsNullOrEmpty(schema) Then
            Return String.Format(CultureInfo.InvariantCulture, _ObjectNameFormat, name)
        Else
            Return String.Format(CultureInfo.InvariantCulture, Me.ObjectNameFormat, schema) & "." & String.Format(CultureInfo.InvariantCulture, Me.ObjectNameFormat, name)
        End If
    End Function

    Public ReadOnly Property TypeHelper As DbTypeHelper
        Get
            Return _TypeHelper
        End Get
    End Property
    Private _TypeHelper As DbTypeHelper

    Friend Shared Function GetServer(serverType As DbServerType) As DbServer
        Dim result As DbServer = Nothing
        If Not Servers.TryGetValue(serverType, result) Then
            ' If the constructor throws, Add is skipped, so no partial entry is cached for that
            ' type.
            result = New DbServer(serverType)
            Servers.Add(serverType, result)
        End If
        Return result
    End Function

End Class
