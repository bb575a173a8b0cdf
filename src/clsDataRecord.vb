''' <summary> 
''' Represents the core data available at a given site and time.
''' </summary> 
Public Class clsDataRecord : Implements IComparable(Of clsDataRecord)

    'related database fields (see FieldList shared variable below)
    Public RecID
    Public StationID
    Public DateTime
    Public PCode
    Public LEWPct
    Public DepthM
    Public CCode
    Public LCode
    Public SCode
    Public QCode
    Public Agency
    Public RCode
    Public Result
    Public Validated
    Public Owner
    Public TrackID
    Public CreateUpdate
    Public Tag
    ''' <summary>
    ''' This order must match the index order read by New(SelectValues), which differs from the
    ''' field declaration order above.
    ''' </summary>
    Friend Shared FieldList As String = "RecID, Station_ID, Date_Time, PCode, CCode, LCode, SCode, QCode, Result, " & _
                             "RCode, LEW_Pct, Depth_M, Agency, Validated, Owner, Track_ID, Create_Update" 'used for quicker database retrieval of values 

    Public Sub New()
    End Sub

    ''' <summary>New initialization of Data Record; all fields other than key fields are optional.</summary>
    ''' <param name="_StationID">Name of the station record is associated with.</param> 
    ''' <param name="_DateTime">Date and time of record.</param> 
    ''' <param name="_PCode">Code for the parameter measured.</param> 
    ''' <param name="_Result">Numerical value for test result.</param> 
    ''' <param name="_Owner">Owner of the record; defaults to the current user.</param> 
    ''' <param name="_CreateUpdate">Creation/update time; defaults to now.</param> 
    Public Sub New(_StationID, _DateTime, _PCode, _Result, Optional _CCode = Nothing, Optional _RCode = Nothing, _
                    Optional _LEWPct = Nothing, Optional _DepthM = Nothing, Optional _Agency = Nothing, _
                    Optional _Validated = Nothing, Optional _TrackID = Nothing, Optional _LCode = Nothing, Optional _SCode = Nothing, _
                    Optional _QCode = Nothing, Optional _Owner = Nothing, Optional _CreateUpdate = Nothing)
        ' Integer.MinValue is always set here, since this constructor has no RecID parameter.
        RecID = Integer.MinValue
        StationID = TestNull(_StationID)
        DateTime = TestNull(_DateTime)
        PCode = TestNull(_PCode)
        ' Numeric fields fall back to Single.MinValue rather than Nothing, so a missing number
        ' reads as Single.MinValue.
        LEWPct = TestNull(_LEWPct, Single.MinValue)
        DepthM = TestNull(_DepthM, Single.MinValue)
        CCode = TestNull(_CCode)
        Agency = TestNull(_Agency)
        RCode = TestNull(_RCode)
        Result = TestNull(_Result, Single.MinValue)
        Validated = TestNull(_Validated)
        TrackID = TestNull(_TrackID)
        LCode = TestNull(_LCode)
        SCode = TestNull(_SCode)
        QCode = TestNull(_QCode)
        Owner = TestNull(_Owner, clsApplicationSettings.UserName)
        CreateUpdate = TestNull(_CreateUpdate, Now)
    End Sub

    ''' <summary> Initialize object from database row values in FieldList order, 
    ''' attempting to deal with NULL values. </summary>
    Public Sub New(SelectValues() As Object)
        ' Indices must follow FieldList order. Values up to index 16 are read, so the array
        ' must hold at least 17 elements.
        Dim c As Integer = 0
        RecID = TestNull(SelectValues(c), Integer.MinValue)
        c += 1
        StationID = TestNull(SelectValues(c))
        c += 1
        DateTime = TestNull(SelectValues(c))
        c += 1
        PCode = TestNull(SelectValues(c))
        c += 1
        CCode = TestNull(SelectValues(c))
        c += 1
        LCode = TestNull(SelectValues(c))
        c += 1
        SCode = TestNull(SelectValues(c))
        c += 1
        QCode = TestNull(SelectValues(c))
        c += 1
        Result = TestNull(SelectValues(c), Single.MinValue)
        c += 1
        RCode = TestNull(SelectValues(c))
        c += 1
        LEWPct = TestNull(SelectValues(c), Single.MinValue)
        c += 1
        DepthM = TestNull(SelectValues(c), Single.MinValue)
        c += 1
        Agency = TestNull(SelectValues(c))
        c += 1
        Validated = TestNull(SelectValues(c))
        c += 1
        Owner = TestNull(SelectValues(c))
        c += 1
        TrackID = TestNull(SelectValues(c))
        c += 1
        CreateUpdate = TestNull(SelectValues(c))
        c += 1
    End Sub

    Public Function Clone() As clsDataRecord
        ' RecID and Tag are not passed, so the copy gets RecID = Integer.MinValue from the
        ' constructor and Tag stays Nothing.
        Return New clsDataRecord(StationID, DateTime, PCode, Result, CCode, RCode, LEWPct, DepthM, _
                                 Agency, Validated, TrackID, LCode, SCode, QCode, Owner, CreateUpdate)
    End Function

    ''' <summary>
    ''' A missing RCode gives an empty field rather than "&lt;Null&gt;", so the line always
    ''' keeps five semicolon-separated parts.
    ''' </summary>
    Public Overrides Function ToString() As String
        'return station code, date, time, value, etc. to simplify a record listing
        Return String.Format("{0};{1};{2};{3};{4}", TestNull(StationID, "<Null>"), TestNull(DateTime, "<Null>"), _
                             TestNull(PCode, "<Null>"), TestNull(RCode, ""), TestNull(Result, "<Null>"))
    End Function

#Region "IComparable"
    ''' <summary>Implementation of IComparable for clsDataRecord based solely on DateTime</summary>
    ''' <param name="other"></param> 
    ''' <returns>Standard values from DateTime.Compare</returns> 
    Public Function CompareTo(other As clsDataRecord) As Integer _
    Implements System.IComparable(Of clsDataRecord).CompareTo
        ' Only DateTime is compared, so records from different stations or parameters at the
        ' same time sort as equal. other must not be Nothing, or other.DateTime throws.
        Return Date.Compare(DateTime, other.DateTime)
    End Function
#End Region
End Class
