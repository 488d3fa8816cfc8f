' Stand-in for the reporting server's database providers. The work is done over ADO.NET and
' information_schema for the servers a provider can open (MySqlDataBaseProvider,
' PostgreSqlDataBaseProvider); the others cannot open a connection here and throw
' NotImplementedException naming their type.
Imports System.Data.Common
Imports System.Data.OleDb

Namespace MetadataProviders

    Public MustInherit Class DbProviderBase
        Implements IDataBaseProvider

        Public Property ConnectionElement As XmlElement Implements IDataBaseProvider.ConnectionElement
        Public Property ConnectionString As String Implements IDataBaseProvider.ConnectionString

        Public Shared Function GetTestConnectionErrorMessage(ByVal sType As String, ByVal ex As Exception) As String
            Return String.Format("Could not connect to the {0} database: {1}", sType, rdUtility.GetFullExceptionMessage(ex))
        End Function

        Protected Overridable Function CreateConnection() As DbConnection
            Throw New NotImplementedException(String.Format("{0} is not available on this server.", Me.GetType().Name))
        End Function

        Protected Overridable Function QuoteIdentifier(ByVal sName As String) As String
            Return """" & sName.Replace("""", """""") & """"
        End Function

        Protected Overridable ReadOnly Property DefaultSchemaSql As String = "SELECT current_schema()"

        ''' <summary>Which schemas' tables are listed.</summary>
        Protected Overridable ReadOnly Property TableSchemaFilter As String = "table_schema NOT IN ('pg_catalog', 'information_schema')"

        ''' <summary>
        ''' One row per key column pair: fk schema, table, column, pk schema, table, column, and a
        ''' key naming the constraint, ordered by constraint and column position.
        ''' </summary>
        Protected Overridable ReadOnly Property RelationsSql As String =
            "SELECT fk.table_schema, fk.table_name, fk.column_name, pk.table_schema, pk.table_name, pk.column_name, rc.constraint_schema || '.' || rc.constraint_name " &
            "FROM information_schema.referential_constraints rc " &
            "JOIN information_schema.key_column_usage fk ON fk.constraint_schema = rc.constraint_schema AND fk.constraint_name = rc.constraint_name " &
            "JOIN information_schema.key_column_usage pk ON pk.constraint_schema = rc.unique_constraint_schema AND pk.constraint_name = rc.unique_constraint_name AND pk.ordinal_position = fk.position_in_unique_constraint " &
            "WHERE (@schema IS NULL OR fk.table_schema = @schema) ORDER BY 7, fk.ordinal_position"

        Private Function OpenConnection() As DbConnection
            Dim conn As DbConnection = CreateConnection()
            Try
                conn.ConnectionString = ConnectionString
                conn.Open()
                Return conn
            Catch
                conn.Dispose()
                Throw
            End Try
        End Function

        Private Function ReadTable(ByVal sSql As String, Optional ByVal sSchema As String = Nothing) As DataTable
            Using conn As DbConnection = OpenConnection(), cmd As DbCommand = conn.CreateCommand()
                cmd.CommandText = sSql
                Dim param As DbParameter = cmd.CreateParameter()
                param.ParameterName = "@schema"
                param.DbType = DbType.String
                param.Value = If(sSchema, CObj(DBNull.Value))
                cmd.Parameters.Add(param)
                Dim dt As New DataTable()
                Using reader As DbDataReader = cmd.ExecuteReader()
                    dt.Load(reader)
                End Using
                Return dt
            End Using
        End Function

        Public Function TestConnection(ByRef sMessage As String) As Boolean Implements IDataBaseProvider.TestConnection
            Try
                OpenConnection().Dispose()
                sMessage = Nothing
                Return True
            Catch ex As NotImplementedException
                Throw
            Catch ex As Exception
                sMessage = rdUtility.GetFullExceptionMessage(ex)
                Return False
            End Try
        End Function

        Public Function GetDefaultSchema() As String Implements IDataBaseProvider.GetDefaultSchema
            Return ReadTable(DefaultSchemaSql).Rows(0)(0).ToString()
        End Function

        Public Function GetSchemaTable() As DataTable Implements IDataBaseProvider.GetSchemaTable
            Return ReadTable("SELECT table_schema AS TABLE_SCHEMA, table_name AS TABLE_NAME, " &
                "CASE table_type WHEN 'BASE TABLE' THEN 'TABLE' ELSE table_type END AS TABLE_TYPE " &
                "FROM information_schema.tables WHERE " & TableSchemaFilter & " ORDER BY 1, 2")
        End Function

        ''' <summary>
        ''' The columns of sSql when given, else of the table; a table name may already start
        ''' with its schema.
        ''' </summary>
        Public Function GetTableColumnList(ByVal sSchema As String, ByVal sTable As String, ByVal sSql As String) As List(Of DataBaseColumn) Implements IDataBaseProvider.GetTableColumnList
            Dim sFrom As String
            If Not String.IsNullOrEmpty(sSql) Then
                sFrom = "(" & sSql.Trim().TrimEnd(";"c) & ") rdSource"
            ElseIf String.IsNullOrEmpty(sSchema) Then
                sFrom = QuoteIdentifier(sTable)
            Else
                If sTable.StartsWith(sSchema & ".") Then sTable = sTable.Substring(sSchema.Length + 1)
                sFrom = QuoteIdentifier(sSchema) & "." & QuoteIdentifier(sTable)
            End If
            Dim lstColumns As New List(Of DataBaseColumn)
            Using conn As DbConnection = OpenConnection(), cmd As DbCommand = conn.CreateCommand()
                cmd.CommandText = "SELECT * FROM " & sFrom & " WHERE 1=0"
                Using reader As DbDataReader = cmd.ExecuteReader()
                    For i As Integer = 0 To reader.FieldCount - 1
                        Dim sNativeType As String = reader.GetDataTypeName(i)
                        lstColumns.Add(New DataBaseColumn(reader.GetName(i), GetOleDbType(reader.GetFieldType(i), sNativeType), sNativeType))
                    Next
                End Using
            End Using
            Return lstColumns
        End Function

        Private Shared Function GetOleDbType(ByVal fieldType As Type, ByVal sNativeType As String) As OleDbType
            Select Case Type.GetTypeCode(fieldType)
                Case TypeCode.Boolean : Return OleDbType.Boolean
                Case TypeCode.SByte : Return OleDbType.TinyInt
                Case TypeCode.Byte : Return OleDbType.UnsignedTinyInt
                Case TypeCode.Int16 : Return OleDbType.SmallInt
                Case TypeCode.UInt16 : Return OleDbType.UnsignedSmallInt
                Case TypeCode.Int32 : Return OleDbType.Integer
                Case TypeCode.UInt32 : Return OleDbType.UnsignedInt
                Case TypeCode.Int64 : Return OleDbType.BigInt
                Case TypeCode.UInt64 : Return OleDbType.UnsignedBigInt
                Case TypeCode.Single : Return OleDbType.Single
                Case TypeCode.Double : Return OleDbType.Double
                Case TypeCode.Decimal : Return OleDbType.Decimal
                Case TypeCode.DateTime : Return If(sNativeType.Equals("date", StringComparison.OrdinalIgnoreCase), OleDbType.Date, OleDbType.DBTimeStamp)
                Case Else : Return OleDbType.VarWChar
            End Select
        End Function

        Public Function GetRelations(Of T As DataBaseRelation)(ByVal sSchema As String) As List(Of T) Implements IDataBaseProvider.GetRelations
            Dim lstRelations As New List(Of T)
            Dim sLastKey As String = Nothing
            For Each row As DataRow In ReadTable(RelationsSql, sSchema).Rows
                If Not row(6).Equals(sLastKey) Then
                    Dim relation As T = Activator.CreateInstance(Of T)()
                    relation.fkSchema = row(0).ToString() : relation.fkTable = row(1).ToString()
                    relation.fkFullTableName = relation.fkSchema & "." & relation.fkTable
                    relation.pkSchema = row(3).ToString() : relation.pkTable = row(4).ToString()
                    relation.pkFullTableName = relation.pkSchema & "." & relation.pkTable
                    lstRelations.Add(relation)
                    sLastKey = row(6).ToString()
                End If
                lstRelations.Last().keyColumns.Add(New DataBaseRelationKeyColumns With {.pkColumn = row(5).ToString(), .fkColumn = row(2).ToString()})
            Next
            Return lstRelations
        End Function

    End Class

    Public Class PostgreSqlDataBaseProvider
        Inherits DbProviderBase

        Protected Overrides Function CreateConnection() As DbConnection
            Return New Npgsql.NpgsqlConnection()
        End Function
    End Class

    ''' <summary>Redshift speaks PostgreSQL's protocol.</summary>
    Public Class RedshiftDataBaseProvider
        Inherits PostgreSqlDataBaseProvider
    End Class

    Public Class MySqlDataBaseProvider
        Inherits DbProviderBase

        Protected Overrides Function CreateConnection() As DbConnection
            Return New MySqlConnector.MySqlConnection()
        End Function

        Protected Overrides Function QuoteIdentifier(ByVal sName As String) As String
            Return "`" & sName.Replace("`", "``") & "`"
        End Function

        Protected Overrides ReadOnly Property DefaultSchemaSql As String = "SELECT DATABASE()"
        Protected Overrides ReadOnly Property TableSchemaFilter As String = "table_schema = DATABASE()"
        Protected Overrides ReadOnly Property RelationsSql As String =
            "SELECT table_schema, table_name, column_name, referenced_table_schema, referenced_table_name, referenced_column_name, CONCAT(table_schema, '.', table_name, '.', constraint_name) " &
            "FROM information_schema.key_column_usage WHERE referenced_table_name IS NOT NULL AND (@schema IS NULL OR table_schema = @schema) ORDER BY 7, ordinal_position"
    End Class

    ' The servers below are not on this machine: their providers cannot open a connection.
    Public Class SqlServerDataBaseProvider
        Inherits DbProviderBase
    End Class

    Public Class OracleDataBaseProvider
        Inherits DbProviderBase
    End Class

    Public Class DB2DataBaseProvider
        Inherits DbProviderBase
    End Class

    Public Class ISeriesDataBaseProvider
        Inherits DbProviderBase
    End Class

    Public Class VerticaDataBaseProvider
        Inherits DbProviderBase
    End Class

    Public Class OpenEdgeDataBaseProvider
        Inherits DbProviderBase
    End Class

    Public Class _1010DataBaseProvider
        Inherits DbProviderBase
    End Class

    Public Class DataHubDataBaseProvider
        Inherits DbProviderBase
    End Class

End Namespace
