''' <summary>
''' The database servers whose metadata queries, name quoting and type names are known.
''' </summary>
Friend Enum DbServerType
    NotInitialized
    Unknown
    SqlServer
    SqlServerCE
    Oracle
    DB2
    MySql
    NuoDB
End Enum
