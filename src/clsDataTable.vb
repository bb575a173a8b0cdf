Imports System.Data.Common
Imports System.Globalization
Imports WRDB.DBProviders

Public Class clsDataTable
    Public Enum enumEndTransaction
        None
        Commit
        Rollback
    End Enum
    ''' <summary>
    ''' Owning project; it supplies the database provider, full table names and table templates.
    ''' </summary>
    Public Project As clsProject
    ''' <summary>
    ''' Fully qualified name, resolved through Project.FullTableName in the constructor.
    ''' </summary>
    Public TableName As String
    ''' <summary>
    ''' Transaction shared by every write method. Nothing means no transaction is open; InsertRecord
    ''' and InsertRecordFast open one on demand.
    ''' </summary>
    Private Trans As DbTransaction
    ''' <summary>
    ''' Set by either insert method and read by Close to decide whether null CREATE_UPDATE values
    ''' get stamped on commit.
    ''' </summary>
    Private UpdateNeeded As Boolean = False
    ''' <summary>
    ''' Prepared parameterized INSERT built once in the constructor and reused by InsertRecordFast.
    ''' It is only built when the table name passed in does not start with "(".
    ''' </summary>
    Private cmdInsert As DbCommand
    ''' <summary>
    ''' Next RecID handed to records that arrive without one. It is advanced locally, not re-read
    ''' from the database.
    ''' </summary>
    Private NextRecID As Integer = 0
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Ensures the table exists, seeds NextRecID and prepares cmdInsert. The connection is opened
    ''' here, so later calls start with it open.
    ''' </summary>
    Public Sub New(_Project As clsProject, _TableName As String)
        Project = _Project
        TableName = Project.FullTableName(_TableName)
        ' A table is created from the template only when neither a table nor a view of that name
        ' exists.
        If Not (Project.DB.TableExists(TableName) Or Project.DB.ViewExists(TableName)) Then
            Project.DB.CreateTable(TableName, Project.GetTableTemplate(TableName))
        End If
        ' NextRecID starts one past the MAX(RecID) result, with TestNull given 0 as its
        ' alternative value. For example, a maximum of 41 makes the first generated id 42.
        NextRecID = TestNull(Project.DB.ExecuteScalar("SELECT MAX(RecID) FROM {0}", TableName), 0) + 1
        Project.DB.OpenConnection()
        Trans = Nothing
        ' Names beginning with "(" skip building cmdInsert, so InsertRecordFast cannot be used on
        ' such an instance.
        If Not _TableName.StartsWith("(") Then
            With Project.DB
                cmdInsert = .Connection.CreateCommand
                Dim strFieldNames As String = ""
                Dim strParameterNames As String = ""
                ' The Working template's column order fixes the parameter order, and
                ' InsertRecordFast fills parameters by that same index. The template's 17 columns
                ' must stay in the order its Select Case expects.
                Dim dtTemplate As DataTable = Project.GetTableTemplate(clsProject.enumTableTypes.Working)
                For i As Integer = 0 To dtTemplate.Columns.Count - 1
                    Dim FieldName As String = dtTemplate.Columns(i).ColumnName.ToUpper
                    Dim ParameterName As String = .ParameterName(FieldName)
                    ' Produces comma-separated upper-cased field names and matching
                    ' provider-specific parameter names. For example, two columns give
                    ' "RECID,STATIONID" and their two parameter names.
                    strFieldNames &= IIf(i = 0, "", ",") & FieldName
                    strParameterNames &= IIf(i = 0, "", ",") & ParameterName
                    cmdInsert.Parameters.Add(.Parameter(cmdInsert, ParameterName, dtTemplate.Columns(i).DataType, dtTemplate.Columns(i).MaxLength))
                Next
                cmdInsert.CommandText = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", .AddBrackets(TableName), strFieldNames, strParameterNames)
                cmdInsert.Connection = .Connection
                cmdInsert.Prepare()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Opens the connection if needed and starts a transaction that DeleteRecords, both insert
    ''' methods and UpdateNullFields then run in. Calling it while one is already open replaces the
    ''' reference held in Trans.
    ''' </summary>
    Public Sub BeginTransaction()
        Project.DB.OpenConnection()
        Trans = Project.DB.Connection.BeginTransaction
    End Sub
    ''' <summary>
    ''' Does nothing when no transaction is open. Otherwise it commits, rolls back or, for None,
    ''' just disposes the transaction. It then clears Trans so the next insert starts a fresh one.
    ''' </summary>
    Public Sub EndTransaction(EndTran As enumEndTransaction)
        If Trans IsNot Nothing Then
            If Trans Is Nothing And EndTran <> enumEndTransaction.None Then
                Throw New Exception("EndTransaction called before BeginTransaction")
            End If
            Select Case EndTran
                Case enumEndTransaction.Commit
                    Trans.Commit()

                Case enumEndTransaction.Rollback
                    Trans.Rollback()

                Case enumEndTransaction.None

            End Select
            If Trans IsNot Nothing Then
                Trans.Dispose()
            End If
            Trans = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Returns all matching rows as clsDataRecord objects, or Nothing if the provider returns no
    ''' reader. Callers must tell that Nothing apart from an empty list.
    ''' </summary>
    Public Function SelectRecords(Optional WhereClause As String = "", Optional OrderClause As String = "") As List(Of clsDataRecord)
        Dim lstResults As New List(Of clsDataRecord)
        ' The table is aliased Dta, so WhereClause and OrderClause may qualify columns as Dta.x.
        ' Both clauses are inserted verbatim as SQL text.
        Dim Cmd As String = String.Format("SELECT {0} FROM {1} Dta", clsDataRecord.FieldList, TableName)
        If WhereClause <> "" Then Cmd &= String.Format(" WHERE {0}", WhereClause)
        If OrderClause <> "" Then Cmd &= String.Format(" ORDER BY {0}", OrderClause)
        Dim rdr As DbDataReader = Project.DB.ExecuteReader(Cmd)
        If rdr Is Nothing Then
            Return Nothing
        End If
        While rdr.Read
            ' Each row's values are copied in clsDataRecord.FieldList order, which the
            ' clsDataRecord constructor receives unchanged.
            Dim Vals(rdr.FieldCount - 1) As Object
            rdr.GetValues(Vals)
            lstResults.Add(New clsDataRecord(Vals))
        End While
        rdr.Close()
        Return lstResults
    End Function
    ''' <summary>
    ''' Returns the distinct values of one column, sorted by that column. A NULL becomes an empty
    ''' string, so NULL and "" can both appear as "".
    ''' </summary>
    Public Function SelectDistinctRecords(FieldName As String, Optional WhereClause As String = "") As List(Of String)
        Dim lstResults As New List(Of String)
        Dim Cmd As String = String.Format("SELECT DISTINCT {0} FROM {1} Dta", FieldName, TableName)
        If WhereClause <> "" Then Cmd &= String.Format(" WHERE {0}", WhereClause)
        Cmd &= String.Format(" ORDER BY {0}", FieldName)
        Dim rdr As DbDataReader = Project.DB.ExecuteReader(Cmd)
        If rdr Is Nothing Then
            Return Nothing
        End If
        While rdr.Read
            lstResults.Add(If(rdr.IsDBNull(0), "", rdr.GetValue(0)))
        End While
        rdr.Close()
        Return lstResults
    End Function
    ''' <summary>
    ''' WhereClauseFormat uses String.Format placeholders. For example, ("StationID='{0}'", "S1")
    ''' yields "... Dta WHERE StationID='S1'". Args are substituted as raw text.
    ''' </summary>
    Public Function GetCount(WhereClauseFormat As String, ParamArray Args() As String) As Integer
        Dim Cmd As String = String.Format("SELECT COUNT(*) FROM {0} Dta WHERE {1}", TableName, String.Format(WhereClauseFormat, Args))
        Return Project.DB.ExecuteScalar(Cmd)
    End Function
    Public Function GetCount() As Integer
        ' Refuses to run while a transaction is open, so a caller must Close or EndTransaction
        ' first.
        If Trans IsNot Nothing Then Throw New ApplicationException("You must not have an open transaction when calling GetCount.")
        Dim Cmd As String = String.Format("SELECT COUNT(*) FROM {0} Dta", TableName)
        Return Project.DB.ExecuteScalar(Cmd)
    End Function
    ''' <summary>
    ''' Returns the provider's ExecuteNonQuery result for the delete. It runs inside the current
    ''' transaction when one is open.
    ''' </summary>
    Public Function DeleteRecords(WhereClauseFormat As String, ParamArray Args() As String) As Integer
        Dim Cmd As String = String.Format("DELETE FROM {0} WHERE {1}", Project.FullTableName(TableName), String.Format(WhereClauseFormat, Args))
        Return Project.DB.ExecuteNonQuery(Trans, Cmd)
    End Function
    ''' <summary>
    ''' Builds a literal-valued INSERT through the provider's value formatters, inside the shared
    ''' transaction. It returns False when the provider reports -2, and True otherwise.
    ''' </summary>
    Public Function InsertRecord(DataRecord As clsDataRecord) As Boolean
        With Project.DB
            If Trans Is Nothing Then
                BeginTransaction()
            End If
            ' The 17 values must follow the column order of clsDataRecord.FieldList. TestNull
            ' supplies NextRecID as the alternative to the record's RecID.
            Dim Cmd As String = String.Format("INSERT INTO {0} ({1}) VALUES({2}, {3}, {4}, {5}, {6}, {7}, {8}, {9}, {10}, {11}, {12}, {13}, {14}, {15}, {16}, {17}, {18})", TableName,
            clsDataRecord.FieldList,
            TestNull(DataRecord.RecID, NextRecID),
            .TextString(DataRecord.StationID),
            .DateTime(DataRecord.DateTime),
            .TextString(DataRecord.PCode),
            .TextString(DataRecord.CCode),
            .TextString(DataRecord.LCode),
            .TextString(DataRecord.SCode),
            .TextString(DataRecord.QCode),
            If(TestNull(DataRecord.Result) Is Nothing OrElse (IsNumeric(DataRecord.Result) AndAlso (Double.IsInfinity(DataRecord.Result) OrElse Double.IsNaN(DataRecord.Result))), "NULL", DataRecord.Result.ToString.Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".")),
            .TextString(DataRecord.RCode),
            .Numeric(DataRecord.LEWPct),
            .Numeric(DataRecord.DepthM),
            .TextString(DataRecord.Agency),
            .Logical(DataRecord.Validated),
            .TextString(DataRecord.Owner),
            .Numeric(DataRecord.TrackID),
            .DateTime(DataRecord.CreateUpdate))
            ' Marked before execution, so Close may stamp CREATE_UPDATE even if this insert is
            ' later rejected.
            UpdateNeeded = True
            If .ExecuteNonQuery(Trans, Cmd) = -2 Then  'Ignore unique constraint violations
                Return False
            End If
            ' NextRecID only advances when the record had no RecID of its own, with Nothing or
            ' Integer.MinValue counting as none. Records that bring their own RecID leave the
            ' counter untouched.
            If DataRecord.RecID Is Nothing OrElse DataRecord.RecID = Integer.MinValue Then
                NextRecID += 1
            End If
            Return True
        End With
    End Function
    ''' <summary>
    ''' Fills the prepared cmdInsert by column index and executes it in the shared transaction. Any
    ''' exception yields False, and the transaction stays open for the caller to end.
    ''' </summary>
    Public Function InsertRecordFast(DataRecord As clsDataRecord) As Boolean
        With Project.DB
            UpdateNeeded = True
            If Trans Is Nothing Then
                BeginTransaction()
            End If
            ' The prepared command must be bound to the current transaction before each execution,
            ' because Trans can change between calls.
            cmdInsert.Transaction = Trans
            Dim dtTemplate As DataTable = Project.GetTableTemplate(clsProject.enumTableTypes.Working)
            For i As Integer = 0 To dtTemplate.Columns.Count - 1
                With DataRecord
                    Select Case i
                        Case 0 '"RecID"
                            ' Integer.MinValue is treated as missing. A missing RecID takes
                            ' NextRecID and advances it; for example, 42 is used and the counter
                            ' becomes 43.
                            If Not IsDBNull(.RecID) AndAlso IsNumeric(.RecID) AndAlso .RecID <> Integer.MinValue Then
                                cmdInsert.Parameters(i).Value = .RecID
                            Else
                                cmdInsert.Parameters(i).Value = NextRecID
                                NextRecID += 1
                            End If

                        Case 1 '"StationID"
                            If Not IsDBNull(.StationID) AndAlso Not String.IsNullOrEmpty(.StationID) Then
                                ' Text values are cut with Left to fixed widths: StationID 25,
                                ' PCode 10, Agency 5, CCode, LCode, SCode and Owner 3, and QCode
                                ' and RCode 1. Empty or null text becomes DBNull.
                                cmdInsert.Parameters(i).Value = Left(.StationID, 25)
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 2  '"DateTime"
                            If Not IsDBNull(.DateTime) AndAlso .DateTime IsNot Nothing AndAlso IsDate(.DateTime) Then
                                cmdInsert.Parameters(i).Value = .DateTime
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 3  '"PCode"
                            If Not IsDBNull(.PCode) AndAlso Not String.IsNullOrEmpty(.PCode) Then
                                cmdInsert.Parameters(i).Value = Left(.PCode, 10)
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 4  '"LEWPct"
                            ' Single.MinValue marks a missing LEWPct or DepthM and is stored as
                            ' DBNull.
                            If Not IsDBNull(.LEWPct) AndAlso IsNumeric(.LEWPct) AndAlso .LEWPct <> Single.MinValue Then
                                cmdInsert.Parameters(i).Value = .LEWPct
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 5  '"DepthM"
                            If Not IsDBNull(.DepthM) AndAlso IsNumeric(.DepthM) AndAlso .DepthM <> Single.MinValue Then
                                cmdInsert.Parameters(i).Value = .DepthM
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 6  '"Agency"
                            If Not IsDBNull(.Agency) AndAlso Not String.IsNullOrEmpty(.Agency) Then
                                cmdInsert.Parameters(i).Value = Left(.Agency, 5)
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 7  '"CCode"
                            If Not IsDBNull(.CCode) AndAlso Not String.IsNullOrEmpty(.CCode) Then
                                cmdInsert.Parameters(i).Value = Left(.CCode, 3)
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 8  '"LCode"
                            If Not IsDBNull(.LCode) AndAlso Not String.IsNullOrEmpty(.LCode) Then
                                cmdInsert.Parameters(i).Value = Left(.LCode, 3)
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 9  '"SCode"
                            If Not IsDBNull(.SCode) AndAlso Not String.IsNullOrEmpty(.SCode) Then
                                cmdInsert.Parameters(i).Value = Left(.SCode, 3)
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 10  '"QCode"
                            If Not IsDBNull(.QCode) AndAlso Not String.IsNullOrEmpty(.QCode) Then
                                cmdInsert.Parameters(i).Value = Left(.QCode, 1)
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 11  '"RCode"
                            If Not IsDBNull(.RCode) AndAlso Not String.IsNullOrEmpty(.RCode) Then
                                cmdInsert.Parameters(i).Value = Left(.RCode, 1)
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 12  '"Result"
                            ' Result is stored as a Single. DBNull, non-numeric values,
                            ' Single.MinValue, NaN and infinity all become DBNull.
                            If Not IsDBNull(.Result) AndAlso IsNumeric(.Result) AndAlso .Result <> Single.MinValue AndAlso Not Single.IsNaN(.Result) AndAlso Not Single.IsInfinity(.Result) Then
                                cmdInsert.Parameters(i).Value = CSng(.Result)
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 13  '"VALIDATED"
                            If Not IsDBNull(.Validated) AndAlso .Validated IsNot Nothing Then
                                cmdInsert.Parameters(i).Value = .Validated
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 14  '"CREATE_UPDATE"
                            If Not IsDBNull(.CreateUpdate) AndAlso .CreateUpdate IsNot Nothing AndAlso IsDate(.CreateUpdate) Then
                                cmdInsert.Parameters(i).Value = .CreateUpdate
                            Else
                                ' A missing CREATE_UPDATE is filled with the current local time,
                                ' so this path never leaves it null.
                                cmdInsert.Parameters(i).Value = Now()
                            End If

                        Case 15
                            If Not IsDBNull(.Owner) AndAlso Not String.IsNullOrEmpty(.Owner) Then
                                cmdInsert.Parameters(i).Value = Left(.Owner, 3)
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If

                        Case 16
                            If Not IsDBNull(.TrackID) AndAlso .TrackID IsNot Nothing AndAlso IsNumeric(.TrackID) Then
                                cmdInsert.Parameters(i).Value = .TrackID
                            Else
                                cmdInsert.Parameters(i).Value = DBNull.Value
                            End If
                    End Select
                End With
            Next
            ' The template fetched for indexing is disposed after use; the parameters already hold
            ' their values.
            dtTemplate.Dispose()
            dtTemplate = Nothing
            Try
                cmdInsert.ExecuteNonQuery()
                Return True

            Catch ex As Exception
                Return False
            End Try
        End With
    End Function
    ''' <summary>
    ''' Stamps the current time into every row whose CREATE_UPDATE is NULL, inside the open
    ''' transaction. Any failure is swallowed, so it never blocks the commit that follows.
    ''' </summary>
    Private Sub UpdateNullFields()
        With Project.DB
            Try
                .ExecuteNonQuery(Trans, "UPDATE {0} SET CREATE_UPDATE={1} WHERE CREATE_UPDATE IS NULL",
                              .FullTableName(TableName), .DateTime(Now))
            Catch ex As Exception

            End Try
        End With
    End Sub
    ''' <summary>
    ''' Ends the transaction as requested and closes the connection. If the connection is already
    ''' closed, it returns without touching the transaction.
    ''' </summary>
    Public Sub Close(Optional EndTran As enumEndTransaction = enumEndTransaction.None, Optional UpdateCreateUpdateField As Boolean = True)
        If Project.DB.Connection.State <> ConnectionState.Open Then
            Exit Sub
        End If
        ' The null-field stamp runs only on commit and only after an insert was attempted, before
        ' EndTransaction, so it is committed together with the inserted rows.
        If EndTran = enumEndTransaction.Commit Then
            If UpdateNeeded AndAlso UpdateCreateUpdateField Then UpdateNullFields()
        End If
        EndTransaction(EndTran)
        Project.DB.Connection.Close()
    End Sub
End Class
