' Stand-in for the reporting server's MetadataProviders library: the types the builder uses to
' read a source database's tables, columns and foreign keys.
Imports System.Data.OleDb

Namespace MetadataProviders

    Public Enum ConnectionType
        SqlServer
        OleDb
        Odbc
        Oracle
        OracleOdp
        OracleODPc
        MySQL
        PostgreSql
        Redshift
        DB2
        IBMiSeries
        Vertica
        VSVerticaDotNetCore
        OpenEdge
        _1010Data
        DataHub
        JDBC
        ExcelFileSpec
        CSVFolder_DotNetCore
        SchemaOnly_DotNetCore
        WebTable_DotNetCore
        Sqlite
        HanaDotNet
        HanaOdbc
    End Enum

    Public Enum DatabaseType
        SqlServer
        Access
        DB2
        Vertica
        MySql
        Oracle
        PostgreSql
        Redshift
        OLEDB
        DataHub
    End Enum

    Public Interface IDataBaseProvider
        Property ConnectionElement As XmlElement
        Property ConnectionString As String
        Function TestConnection(ByRef sMessage As String) As Boolean
        Function GetDefaultSchema() As String
        Function GetSchemaTable() As DataTable
        Function GetTableColumnList(ByVal sSchema As String, ByVal sTable As String, ByVal sSql As String) As List(Of DataBaseColumn)
        Function GetRelations(Of T As DataBaseRelation)(ByVal sSchema As String) As List(Of T)
    End Interface

    Public Class DatabaseConnection
        Public dbConnectionType As ConnectionType
        Public DataBaseName As String

        ''' <summary>
        ''' The element's Type, ignoring case. An unknown type gives Nothing, or throws when
        ''' bThrowOnError is set.
        ''' </summary>
        Public Shared Function Create(ByVal eleConnection As XmlElement, ByVal bThrowOnError As Boolean) As DatabaseConnection
            Dim sType As String = eleConnection.GetAttribute("Type")
            Dim connType As ConnectionType
            If Not [Enum].TryParse(sType, True, connType) OrElse Not [Enum].IsDefined(GetType(ConnectionType), connType) Then
                If bThrowOnError Then Throw New Exception(String.Format("Unknown connection type [{0}].", sType))
                Return Nothing
            End If
            Return New DatabaseConnection With {.dbConnectionType = connType, .DataBaseName = eleConnection.GetAttribute(sType & "Database")}
        End Function

        Public ReadOnly Property DatabaseType As DatabaseType
            Get
                Select Case dbConnectionType
                    Case ConnectionType.MySQL : Return MetadataProviders.DatabaseType.MySql
                    Case ConnectionType.PostgreSql : Return MetadataProviders.DatabaseType.PostgreSql
                    Case ConnectionType.Redshift : Return MetadataProviders.DatabaseType.Redshift
                    Case ConnectionType.Oracle, ConnectionType.OracleOdp, ConnectionType.OracleODPc : Return MetadataProviders.DatabaseType.Oracle
                    Case ConnectionType.DB2, ConnectionType.IBMiSeries : Return MetadataProviders.DatabaseType.DB2
                    Case ConnectionType.Vertica, ConnectionType.VSVerticaDotNetCore : Return MetadataProviders.DatabaseType.Vertica
                    Case ConnectionType.DataHub : Return MetadataProviders.DatabaseType.DataHub
                    Case ConnectionType.OleDb, ConnectionType.Odbc : Return MetadataProviders.DatabaseType.OLEDB
                    Case Else : Return MetadataProviders.DatabaseType.SqlServer
                End Select
            End Get
        End Property
    End Class

    Public Class TableInfo
        Public DefaultSchema As String
        Public ObjectSchema As String
        Public ObjectName As String
        Public QualifiedName As String
        Public ObjectType As String
        Public ObjectDesc As String
        Public Columns As List(Of DataBaseColumn)
    End Class

    Public Class DataBaseColumn
        Public name As String
        Public dataType As OleDbType
        Public nativeType As String

        Public Sub New(ByVal name As String, ByVal dataType As OleDbType, ByVal nativeType As String)
            Me.name = name
            Me.dataType = dataType
            Me.nativeType = nativeType
        End Sub
    End Class

    Public Class DataBaseRelationKeyColumns
        Public pkColumn As String
        Public fkColumn As String
    End Class

    ''' <summary>
    ''' One foreign key: the pk end is the referenced table, the fk end the referencing one.
    ''' </summary>
    Public Class DataBaseRelation
        Public pkSchema As String
        Public pkTable As String
        Public pkFullTableName As String
        Public fkSchema As String
        Public fkTable As String
        Public fkFullTableName As String
        Public keyColumns As New List(Of DataBaseRelationKeyColumns)

        Public Overridable Sub SwapTables()
            Dim sSchema As String = pkSchema, sTable As String = pkTable, sFullTableName As String = pkFullTableName
            pkSchema = fkSchema : pkTable = fkTable : pkFullTableName = fkFullTableName
            fkSchema = sSchema : fkTable = sTable : fkFullTableName = sFullTableName
            For Each keyColumn In keyColumns
                Dim sColumn As String = keyColumn.pkColumn
                keyColumn.pkColumn = keyColumn.fkColumn
                keyColumn.fkColumn = sColumn
            Next
        End Sub
    End Class

End Namespace
