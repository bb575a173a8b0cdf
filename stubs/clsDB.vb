' Stand-in for the outside WRDB.DBProviders library: clsDB runs every database type on the
' SQLite file that DataSource names (Mono.Data.Sqlite), created when missing. The user name,
' password and database name are kept, but SQLite needs none of them.
Imports System.Data.Common
Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace DBProviders
    Public Class DbSqlException
        Inherits Exception
        Public Sub New(Message As String, InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

    Public Class clsDB
        Public Enum enumDBType
            MSAccess
            Access
            MS_Access2000
            MS_Access2003
            MS_Access2007
            Oracle
            Texas_ASCII
            DesktopApp
            SQLServer
            Excel
            Plugin
            Conn
        End Enum

        Public Enum enumEndTransaction
            Commit
            Rollback
        End Enum

        Public Property DatabaseType As enumDBType
        Public Property DataSource As String = ""
        Public Property DatabaseName As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property CommandTimeout As Integer = 30
        Public Property Connection As DbConnection
        Public Property LastException As Exception

        Public Shared Function GetDataProvider(DatabaseType As enumDBType, DataSource As String, DatabaseName As String, UserName As String, Password As String, CommandTimeout As Integer) As clsDB
            Return New clsDB With {.DatabaseType = DatabaseType, .DataSource = DataSource, .DatabaseName = DatabaseName,
                                   .UserName = UserName, .Password = Password, .CommandTimeout = CommandTimeout}
        End Function

        Private Function NewConnection() As DbConnection
            Return New SqliteConnection("Data Source=" & DataSource)
        End Function

        ''' <summary>Replaces the connection with a new, closed one on the current DataSource.</summary>
        Public Sub CreateConnection()
            CloseConnection()
            Connection = NewConnection()
        End Sub

        Public Sub OpenConnection()
            If Connection Is Nothing Then CreateConnection()
            If Connection.State <> ConnectionState.Open Then Connection.Open()
        End Sub

        Public Sub CloseConnection()
            If Connection IsNot Nothing Then Connection.Close()
        End Sub

        ''' <summary>False, not an exception, when the database cannot be opened.</summary>
        Public Function TestConnectionQuick(Seconds As Integer) As Boolean
            Try
                Using Test As DbConnection = NewConnection()
                    Test.Open()
                End Using
                Return True
            Catch ex As Exception
                LastException = ex
                Return False
            End Try
        End Function

        Private Function NewCommand(SQL As String, Args() As Object) As DbCommand
            OpenConnection()
            Dim Cmd As DbCommand = Connection.CreateCommand
            Cmd.CommandText = If(Args.Length = 0, SQL, String.Format(SQL, Args))
            Cmd.CommandTimeout = CommandTimeout
            Return Cmd
        End Function

        ''' <summary>Returns Nothing and sets LastException on failure.</summary>
        Public Function ExecuteReader(SQL As String, ParamArray Args() As Object) As DbDataReader
            LastException = Nothing
            Try
                Return NewCommand(SQL, Args).ExecuteReader
            Catch ex As Exception
                LastException = ex
                Return Nothing
            End Try
        End Function

        Public Function ExecuteScalar(SQL As String, ParamArray Args() As Object) As Object
            Return NewCommand(SQL, Args).ExecuteScalar
        End Function

        ''' <summary>Returns -2 on a unique-constraint violation; any other failure throws DbSqlException.</summary>
        Public Function ExecuteNonQuery(Trans As DbTransaction, SQL As String, ParamArray Args() As Object) As Integer
            Dim Cmd As DbCommand = NewCommand(SQL, Args)
            Cmd.Transaction = Trans
            Try
                Return Cmd.ExecuteNonQuery
            Catch ex As SqliteException When ex.ErrorCode = SQLiteErrorCode.Constraint AndAlso ex.Message.ToUpper.Contains("UNIQUE")
                Return -2
            Catch ex As Exception
                LastException = ex
                Throw New DbSqlException(ex.Message, ex)
            End Try
        End Function

        Public Function BeginTransaction() As DbTransaction
            OpenConnection()
            Return Connection.BeginTransaction
        End Function

        Public Sub EndTransaction(Trans As DbTransaction, EndTran As enumEndTransaction)
            If EndTran = enumEndTransaction.Commit Then Trans.Commit() Else Trans.Rollback()
            Trans.Dispose()
        End Sub

        Private Function MasterHolds(Type As String, Name As String) As Boolean
            Dim Cmd As DbCommand = NewCommand("SELECT COUNT(*) FROM sqlite_master WHERE type=@type AND name=@name COLLATE NOCASE", {})
            Cmd.Parameters.Add(New SqliteParameter("@type", Type))
            Cmd.Parameters.Add(New SqliteParameter("@name", Name))
            Return CLng(Cmd.ExecuteScalar) > 0
        End Function

        Public Function TableExists(TableName As String) As Boolean
            Return MasterHolds("table", TableName)
        End Function

        Public Function ViewExists(ViewName As String) As Boolean
            Return MasterHolds("view", ViewName)
        End Function

        ''' <summary>Upper-case column names; Nothing and LastException on failure.</summary>
        Public Function GetColumnList(TableName As String) As List(Of String)
            Dim rdr As DbDataReader = ExecuteReader("SELECT * FROM " & AddBrackets(TableName) & " WHERE 1=0")
            If rdr Is Nothing Then Return Nothing
            Dim Columns As New List(Of String)
            For i As Integer = 0 To rdr.FieldCount - 1
                Columns.Add(rdr.GetName(i).ToUpper)
            Next
            rdr.Close()
            Return Columns
        End Function

        ''' <summary>Creates the table with the template's columns, types, lengths and primary key.</summary>
        Public Sub CreateTable(TableName As String, Template As DataTable)
            Dim Columns As New List(Of String)
            For Each col As DataColumn In Template.Columns
                Dim SqlType As String
                Select Case Type.GetTypeCode(col.DataType)
                    Case TypeCode.String : SqlType = If(col.MaxLength > 0, "VARCHAR(" & col.MaxLength & ")", "TEXT")
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : SqlType = "INTEGER"
                    Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : SqlType = "REAL"
                    Case TypeCode.DateTime : SqlType = "DATETIME"
                    Case TypeCode.Boolean : SqlType = "BOOLEAN"
                    Case Else : SqlType = "BLOB"
                End Select
                Columns.Add(AddBrackets(col.ColumnName) & " " & SqlType)
            Next
            If Template.PrimaryKey.Length > 0 Then
                Columns.Add("PRIMARY KEY (" & String.Join(",", Template.PrimaryKey.Select(Function(c) AddBrackets(c.ColumnName))) & ")")
            End If
            ExecuteNonQuery(Nothing, "CREATE TABLE " & AddBrackets(TableName) & " (" & String.Join(", ", Columns) & ")")
        End Sub

        ''' <summary>SQLite has no schema or owner, so the full name is the name itself.</summary>
        Public Function FullTableName(TableName As String) As String
            Return TableName
        End Function

        Public Function AddBrackets(Name As String) As String
            Return If(Name.StartsWith("["), Name, "[" & Name & "]")
        End Function

        Public Function ParameterName(FieldName As String) As String
            Return "@" & FieldName
        End Function

        Public Function Parameter(Cmd As DbCommand, Name As String, DataType As Type, MaxLength As Integer) As DbParameter
            Dim p As DbParameter = Cmd.CreateParameter
            p.ParameterName = Name
            Select Case Type.GetTypeCode(DataType)
                Case TypeCode.String : p.DbType = DbType.String
                Case TypeCode.Int32 : p.DbType = DbType.Int32
                Case TypeCode.Single : p.DbType = DbType.Single
                Case TypeCode.DateTime : p.DbType = DbType.DateTime
                Case TypeCode.Boolean : p.DbType = DbType.Boolean
            End Select
            If MaxLength > 0 Then p.Size = MaxLength
            Return p
        End Function

        Private Shared Function IsNull(Value As Object) As Boolean
            Return Value Is Nothing OrElse IsDBNull(Value) OrElse (TypeOf Value Is String AndAlso CStr(Value) = "") OrElse
                   (TypeOf Value Is Single AndAlso CSng(Value) = Single.MinValue)
        End Function

        Public Function TextString(Value As Object) As String
            Return If(IsNull(Value), "NULL", "'" & CStr(Value).Replace("'", "''") & "'")
        End Function

        Public Function DateTime(Value As Object) As String
            Return If(IsNull(Value), "NULL", "'" & CDate(Value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'")
        End Function

        Public Function Numeric(Value As Object) As String
            Return If(IsNull(Value), "NULL", Convert.ToString(Value, CultureInfo.InvariantCulture))
        End Function

        Public Function Logical(Value As Object) As String
            Return If(IsNull(Value), "NULL", If(CBool(Value), "1", "0"))
        End Function
    End Class
End Namespace
