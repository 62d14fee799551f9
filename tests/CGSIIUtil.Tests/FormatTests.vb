''' <summary>
''' Tests the separate binary parts of the format and their helpers: title block, record index,
''' control byte, data record, DataProblem and JacTable. Each part is turned into bytes and read
''' back, compared with Equals, and given wrongly sized input to confirm its error code. JacTable is
''' checked both with its built-in entries and with entries read from a CSV file, including a file
''' it must reject.
''' </summary>
Public Class FormatTests
    Inherits TestBase

    <Fact>
    Public Sub TitleBlock_SummaryAndRoundTrip()
        Dim title As New TitleBlock() With {.GaraName = "柄", .JacType = JacType.Kiryuu, .HariNum = 708, .RecordByteNum = 104,
                                            .EndRecSerialNum = 70000, .RetsuNum = 12, .EOFFlg = True}
        ' The summary lists only name, jacquard type, needle count and record size, each followed
        ' by CRLF.
        Assert.Equal("柄名 : 柄" & vbCrLf & "ジャカード種別 : 桐生" & vbCrLf & "総針本数 : 708" & vbCrLf & "1レコードバイト数 : 104" & vbCrLf,
                     title.GetSummary())
        title.JacType = CType(9, JacType)
        ' A JacType value with no name is printed as its number.
        Assert.Contains("ジャカード種別 : 9" & vbCrLf, title.GetSummary())

        Dim bytes As Byte() = title.GetBytes()
        Assert.Equal(TitleBlock.TITLEBLOCK_SIZE, bytes.Length)
        Dim read As New TitleBlock(bytes)
        Assert.Equal(bytes, read.GetBytes())
        ' 70000 exceeds 16 bits, so the round trip exercises full 4-byte fields.
        Assert.Equal({70000UI, 12UI}, {read.EndRecSerialNum, CUInt(read.RetsuNum)})
        Assert.False(read.Equals(Nothing))
        Assert.False(read.Equals(bytes))
        ' A 97-byte array is not TITLEBLOCK_SIZE and is rejected.
        AssertCgsError(CGSIIException.CGSE_TITLE_DIFFERSIZE, Sub() read.Read(New Byte(96) {}))
    End Sub

    <Fact>
    Public Sub RecordIndex_RoundTrip()
        Dim index As New RecordIndex() With {.RecordSerialNum = 100000, .Koshiban = 70000, .Renban = 3, .Hiban = 4, .Iroban = 300, .ReserveBytes = 7}
        Dim read As New RecordIndex(index.GetBytes())
        Assert.True(index.Equals(read))
        Assert.False(index.Equals(Nothing))
        ' A 15-byte array is rejected as the wrong index size.
        AssertCgsError(CGSIIException.CGSE_RECORDINDEX_DIFFERSIZE, Sub() read.Read(New Byte(14) {}))
    End Sub

    <Fact>
    Public Sub ControlByte_ReadsBitsThreeToTwoByOtr()
        Dim otr As New ControlByteData(&HA5)
        Assert.Equal({True, False, True, False, True}, {otr.IsEOC, otr.IsEOF, otr.IsOTR, otr.IsDLT, otr.IsEOD})
        ' With OTR set, the same control byte yields a record type and an undefined direction.
        Assert.Equal(RecordType.OneByteStr, otr.RecordType)
        Assert.Equal(HisouDirection.UnDefined, otr.HisouDirection)
        Assert.Equal(&HA5, otr.GetByte())

        Dim data As New ControlByteData(&H8A)
        Assert.Equal(HisouDirection.RightToLeft, data.HisouDirection)
        Assert.Equal(RecordType.UnDefined, data.RecordType)
        ' Without OTR, &H8A yields a direction and an undefined record type. GetByte drops the
        ' &H02 bit, giving &H88.
        Assert.Equal(&H88, data.GetByte())
    End Sub

    <Fact>
    Public Sub DataRecord_RoundTripAndBitAccess()
        ' 15 header bytes plus 2 data bytes. Serial is 5, koshiban 2, renban 3, hiban 4, iroban 44
        ' + 1 * 256 = 300 and hibako 6, then data &H81, &H02.
        Dim bytes As Byte() = {&H80, 5, 0, 0, 0, 2, 0, 0, 0, 3, 4, 44, 1, 6, 0, &H81, &H2}
        Dim rec As New DataRecord(bytes)
        Assert.True(rec.ControlByte.IsEOC)
        Assert.Equal({5UI, 2UI, 300UI}, {rec.RecordSerialNum, rec.Koshiban, CUInt(rec.Iroban)})
        Assert.Equal({3, 4, 6}, {CInt(rec.Renban), CInt(rec.Hiban), CInt(rec.Hibako)})
        Assert.Equal(bytes, rec.GetBytes())
        ' Bits 0 and 7 come from &H81 and bit 9 comes from &H02.
        Assert.Equal({True, False, True, False}, {rec.GetBit(0), rec.GetBit(1), rec.GetBit(7), rec.GetBit(8)})
        Assert.True(rec.GetBit(9))
        bytes(15) = 0
        ' Changing the source array afterwards leaves rec unchanged, because Data was copied.
        Assert.True(rec.GetBit(0))

        Dim copy As DataRecord = CType(rec.Clone(), DataRecord)
        Assert.True(rec.Equals(copy))
        Assert.False(rec.Equals(Nothing))
        copy.Data(1) = 0
        Assert.True(rec.GetBit(9))
        Assert.False(rec.Equals(copy))

        ' Needles 1, 2 and 10 turn {&H81, 0} into {&H82, &H02}.
        copy.SetPartialData(New Byte() {&HFE, &HFF}, New List(Of UShort) From {1, 2, 10})
        Assert.Equal(New Byte() {&H82, &H2}, copy.Data)
        ' {&H82, &H02} masked with &HF0 keeps only &H80 and 0.
        Assert.Equal(New Byte() {&H80, 0}, copy.GetKoukanData(New Byte() {&HF0, &HF0}))
        copy.SetKoukanData(New Byte() {&HF, &HFF}, New Byte() {&H3, &H1})
        Assert.Equal(New Byte() {&H83, &H3}, copy.Data)

        AssertCgsError(CGSIIException.CGSE_DATAREC_OUTOFRANGE, Sub() rec.GetBit(16))
        AssertCgsError(CGSIIException.CGSE_DATAREC_DIFFERSIZE, Sub() rec.SetPartialData(New Byte(2) {}, New List(Of UShort)))
        AssertCgsError(CGSIIException.CGSE_DATAREC_MASKSIZE, Sub() rec.GetKoukanData(New Byte(0) {}))
        AssertCgsError(CGSIIException.CGSE_DATAREC_TOOSMALL, Sub() Call New DataRecord(New Byte(14) {}).GetBytes())
        ' Record size 15 leaves no data byte, so the constructor throws.
        AssertCgsError(CGSIIException.CGSE_DATAREC_TOOSMALL, Sub() Call New DataRecord(New ControlByteData(), 1, 1, 1, 1, 0, 0, 15).GetBytes())
    End Sub

    <Fact>
    Public Sub DataProblem_ListsEachBitAndFormatsTheCode()
        Dim problem As New DataProblem(5)
        Assert.True(problem.HasProblem)
        ' 5 = bits 1 and 4, listed in that order. The message is the base text plus the code as
        ' six hex digits.
        Assert.Equal({ProblemType.ExtDataTypeNum, ProblemType.FileSerialNum}, problem.ProblemList.ToArray())
        Assert.Equal(DataProblem.BASE_MESSAGE & " (000005)", problem.Message)
        Assert.False(New DataProblem(0).HasProblem)
        Assert.Equal("", New DataProblem(0).Message)
    End Sub

    <Fact>
    Public Sub JacTable_BuiltInEntriesAndLookups()
        Dim table As New JacTable()
        ' There are 46 built-in entries indexed 0 to 45, so index 46 is out of range.
        Assert.Equal(46, table.DataNum)
        Assert.Equal({26US, 4US}, {table.GetTableData(0).GyouNum, table.GetTableData(0).RetsuNum})
        AssertCgsError(CGSIIException.CGSE_JACTABLE_OUTOFRANGE, Sub() table.GetTableData(46))

        Assert.Equal(600, table.GetTableData(JacType.Kiryuu, 104).KuchiNum)
        ' エンドレス1300口は 84x16, 96x14, 42x32 の3つが同じ183バイト
        Assert.Equal(84US, table.GetTableData(JacType.Endless, 183).GyouNum)
        Assert.Equal(96US, table.GetTableData(JacType.Endless, 183, 96, 14).GyouNum)
        ' Rows and columns may be given in either order.
        Assert.Equal(96US, table.GetTableData(JacType.Endless, 183, 14, 96).GyouNum)
        AssertCgsError(CGSIIException.CGSE_JACTABLE_UNFOUND, Sub() table.GetTableData(JacType.Endless, 183, 1, 1))
        AssertCgsError(CGSIIException.CGSE_JACTABLE_UNFOUND, Sub() table.GetTableData(JacType.Kiryuu, 105))
    End Sub

    <Fact>
    Public Sub JacTable_ReadsCsvAndFallsBackOnABadOne()
        Dim csv As String = Path.Combine(Dir, "jacTable.csv")
        ' The written entry derives 100 needles from 10 x 10 and 15 + ceiling(100 / 8) = 28 record
        ' bytes.
        JacTable.AddTableData(csv, New JacTableData(JacType.Bansanji, 900, 10, 10, False))
        Dim table As New JacTable(csv)
        Dim entry As JacTableData = Assert.Single(table.TableDatas)
        Assert.Equal({CInt(JacType.Bansanji), 900, 100, 28}, {CInt(entry.JacType), entry.KuchiNum, CInt(entry.HariNum), CInt(entry.RecordByteNum)})
        Assert.False(entry.IsDefault)

        File.WriteAllText(csv, "1,600,59,12" & vbCrLf)
        ' A line that cannot be read as an entry makes the table fall back to the 46 built-in
        ' entries.
        Assert.Equal(46, New JacTable(csv).DataNum)

        JacTable.CreateDefaultCsvFile(csv)
        Dim fromFile As New JacTable(csv)
        ' The default CSV reproduces the built-in table.
        Assert.Equal(46, fromFile.DataNum)
        Assert.Equal(600, fromFile.GetTableData(JacType.Kiryuu, 104).KuchiNum)
    End Sub
End Class
