Imports Xunit

Public Class DataTableTests
    <Fact>
    Public Sub RecordsAreInsertedSelectedCountedDeletedAndCommitted()
        Dim dir As String = NewWorkspace()
        Dim prj As clsProject = NewProject(dir, "Lake")
        ' The test expects the constructor to create the named table in the project database when
        ' it is missing.
        Dim dt As New clsDataTable(prj, "Working")
        Assert.True(prj.DB.TableExists("Working"))

        Assert.True(dt.InsertRecord(New clsDataRecord("ST1", #5/2/2020 10:30#, "DO", 7.5, _CCode:="ABC", _Validated:=True, _Owner:="jqp")))
        Assert.True(dt.InsertRecordFast(New clsDataRecord("ST2", #5/1/2020#, "TEMP", 21.25, _LEWPct:=50, _Agency:="EPD")))
        Dim noDate As New clsDataRecord With {.StationID = "ST1", .PCode = "PH", .Result = 6.5}
        Assert.True(dt.InsertRecord(noDate))
        ' RecID 1 is already held by the first record, so both insert paths are expected to return
        ' False instead of throwing.
        Dim duplicate As clsDataRecord = New clsDataRecord("ST3", #5/3/2020#, "DO", 1)
        duplicate.RecID = 1
        Assert.False(dt.InsertRecord(duplicate))
        Assert.False(dt.InsertRecordFast(duplicate))
        ' While inserts are still pending in the open transaction, GetCount is expected to throw,
        ' so the counts below are taken on a new instance after Commit.
        Assert.Throws(Of ApplicationException)(Function() dt.GetCount())
        dt.Close(clsDataTable.enumEndTransaction.Commit)

        Dim dt2 As New clsDataTable(prj, "Working")
        ' Placeholders such as {0} in the criteria are filled in from the arguments that follow.
        Assert.Equal(3, dt2.GetCount())
        Assert.Equal(2, dt2.GetCount("Station_ID='{0}'", "ST1"))
        Dim recs As List(Of clsDataRecord) = dt2.SelectRecords("Station_ID='ST1'", "PCode")
        Assert.Equal({"DO", "PH"}, recs.Select(Function(r) CStr(r.PCode)))
        ' IDs follow insert order (ST1 with DO got 1, ST2 got 2, the record without a date got 3),
        ' and the rejected duplicates were not given an ID.
        Assert.Equal({1L, 3L}, recs.Select(Function(r) CLng(r.RecID)))
        Assert.Equal(#5/2/2020 10:30#, recs(0).DateTime)
        Assert.Equal(7.5, recs(0).Result)
        Assert.Equal("ABC", recs(0).CCode)
        Assert.Equal(True, recs(0).Validated)
        Assert.Equal("jqp", recs(0).Owner)
        ' NULL columns read as missing values.
        Assert.Null(recs(1).DateTime)
        ' Single.MinValue stands for a missing number, as with the Result values in the next test.
        Assert.Equal(Single.MinValue, recs(1).LEWPct)
        ' Commit filled the empty Create_Update.
        Assert.IsType(Of Date)(recs(1).CreateUpdate)
        Dim fast As clsDataRecord = dt2.SelectRecords("RecID=2")(0)
        Assert.Equal({"ST2", "TEMP", "EPD"}, {fast.StationID, fast.PCode, fast.Agency})
        Assert.Equal(21.25, fast.Result)
        Assert.Equal(50.0, fast.LEWPct)
        ' Distinct values come back in ascending order, with NULL read as "" and so sorted first.
        Assert.Equal({"ST1", "ST2"}, dt2.SelectDistinctRecords("Station_ID"))
        Assert.Equal({"DO"}, dt2.SelectDistinctRecords("PCode", "Station_ID='ST1' AND Result > 7"))
        ' A NULL value reads as an empty string.
        Assert.Equal({"", "ABC"}, dt2.SelectDistinctRecords("CCode"))

        ' DeleteRecords returns the number of rows removed, and a new instance sees the change
        ' only after Commit.
        Assert.Equal(1, dt2.DeleteRecords("PCode='{0}'", "PH"))
        dt2.Close(clsDataTable.enumEndTransaction.Commit)
        Assert.Equal(2, New clsDataTable(prj, "Working").GetCount())
    End Sub

    <Fact>
    Public Sub NaNOrMissingResultsAreInsertedAsNull()
        Dim dir As String = NewWorkspace()
        Dim dt As New clsDataTable(NewProject(dir, "Lake"), "Working")
        ' NaN, Nothing and a Result never set are all expected to read back as Single.MinValue.
        dt.InsertRecord(New clsDataRecord("ST1", #5/2/2020#, "DO", Single.NaN))
        dt.InsertRecord(New clsDataRecord("ST1", #5/3/2020#, "DO", Nothing))
        dt.InsertRecord(New clsDataRecord With {.StationID = "ST1", .PCode = "DO"})
        dt.Close(clsDataTable.enumEndTransaction.Commit)
        Dim recs As List(Of clsDataRecord) = New clsDataTable(dt.Project, "Working").SelectRecords()
        Assert.Equal({Single.MinValue, Single.MinValue, Single.MinValue}, recs.Select(Function(r) CSng(r.Result)))
    End Sub

    <Fact>
    Public Sub RollbackLeavesNoRecords()
        Dim dir As String = NewWorkspace()
        Dim prj As clsProject = NewProject(dir, "Lake")
        Dim dt As New clsDataTable(prj, "Data")
        dt.InsertRecord(New clsDataRecord("ST1", #5/2/2020#, "DO", 7.5))
        dt.InsertRecordFast(New clsDataRecord("ST1", #5/3/2020#, "DO", 7.1))
        ' Rollback discards rows from both InsertRecord and InsertRecordFast.
        dt.Close(clsDataTable.enumEndTransaction.Rollback)
        Assert.Equal(0, New clsDataTable(prj, "Data").GetCount())
    End Sub

    <Fact>
    Public Sub RecordsCloneDescribeAndSortByDate()
        Dim late As New clsDataRecord("ST1", #5/2/2020#, "DO", 7.5, _RCode:="<")
        late.RecID = 4
        ' Clone copies the fields but resets RecID to Integer.MinValue, so the copy can be
        ' inserted as a new record.
        Dim copy As clsDataRecord = late.Clone
        Assert.Equal(Integer.MinValue, copy.RecID)
        Assert.Equal({"ST1", "DO", "<"}, {copy.StationID, copy.PCode, copy.RCode})
        ' ToString joins station, date, parameter code, RCode and result with semicolons.
        Assert.Equal(String.Format("ST1;{0};DO;<;7.5", #5/2/2020#), copy.ToString)
        ' A missing value prints as "<Null>", but a missing RCode prints as empty text.
        Assert.Equal("<Null>;<Null>;<Null>;;<Null>", New clsDataRecord(Nothing, Nothing, Nothing, Nothing).ToString)

        Dim list As New List(Of clsDataRecord) From {late, New clsDataRecord("ST2", #5/1/2020#, "DO", 1)}
        ' Sorting is by date, so ST2 on 5/1 comes before ST1 on 5/2 even though ST1 was added
        ' first.
        list.Sort()
        Assert.Equal("ST2", list(0).StationID)
    End Sub
End Class
