''' <summary>
''' Tests CGSII end to end: building designs from a jacquard type or a table entry, writing and
''' reading .CGS files, and the lookups, continuity checks, renumbering, koukan copying, cloning,
''' palette and multi-colour extraction built on them. Most tests build a fresh design with
''' NewDesign(koshi count, records per koshi) or Create, change one or two fields to cause a single
''' fault, and then assert on the result, the collected error indexes or the thrown code. Files are
''' written to and read back from the InDir location. WritesRecordIndex in CGSIISettings is shared
''' state that one test switches on.
''' </summary>
Public Class CGSIITests
    Inherits TestBase

    <Fact>
    Public Sub Create_BuildsTitleRecordsHolesAndIndex()
        Dim design As New CGSII()
        ' Kiryuu, 708 needles in 59 rows x 12 columns, 34 koshi of 3 records each; the trailing
        ' True goes with the single record index asserted below.
        design.Create(JacType.Kiryuu, 708, 59, 12, "test", 34, 3, True)

        ' 34 koshi x 3 records = 102 records.
        Assert.Equal(102, design.DataRecords.Count)
        Assert.Equal(104US, design.Title.RecordByteNum)
        Assert.Equal(102UI, design.Title.EndRecSerialNum)
        ' The index follows 110 bytes before the first record plus 102 records of 104 bytes: 110 +
        ' 10608 = 10718.
        Assert.Equal(CUInt(110 + 104 * 102), design.Title.RecIndexOffset)
        Assert.Equal(600, design.TableData.KuchiNum)
        Dim rec As DataRecord = design.DataRecords(7)
        ' Record index 7 is serial 8 (1-based). Its koshi is 7 \ 3 + 1 = 3 and its renban and
        ' hiban are both 7 Mod 3 + 1 = 2.
        Assert.Equal({8UI, 3UI}, {rec.RecordSerialNum, rec.Koshiban})
        Assert.Equal({2, 2}, {CInt(rec.Renban), CInt(rec.Hiban)})
        ' 104-byte records minus the 15-byte header leave 89 data bytes.
        Assert.Equal(89, rec.Data.Length)
        Assert.Equal({5US, 689US}, rec.HoleHaribans)
        Assert.False(design.DataRecords(100).ControlByte.IsEOC)
        ' Only the last record, index 101, carries EOC.
        Assert.True(design.DataRecords(101).ControlByte.IsEOC)
        Dim index As RecordIndex = Assert.Single(design.RecordIndexes)
        ' Record 100 lies in koshi 99 \ 3 + 1 = 34. Here and in Corrections, index entries fall at
        ' every 100th serial.
        Assert.Equal({100UI, 34UI}, {index.RecordSerialNum, index.Koshiban})
        Assert.True(design.CheckTitleBlock())
        Assert.True(design.CheckRecordIndex())
    End Sub

    <Fact>
    Public Sub Create_FromTableDataWithHibans_RejectsBadArguments()
        Dim table As JacTableData = New JacTable().GetTableData(JacType.Kiryuu, 104)
        Dim design As New CGSII()
        design.Create(table, "test", 2, 2, New Byte() {7, 9})

        Assert.Equal(New Byte() {7, 9}, design.HibanList)
        Assert.Equal(708US, design.Title.HariNum)
        ' No index was requested, so RecIndexOffset stays 0.
        Assert.Equal(0UI, design.Title.RecIndexOffset)
        Assert.Throws(Of CGSIIException)(Sub() design.Create(table, "test", 2, 3, New Byte() {7, 9}))
        AssertCgsError(CGSIIException.CGSE_JACTABLEDATA_NULL, Sub() design.Create(Nothing, "test", 2, 2))
    End Sub

    <Fact>
    Public Sub WriteThenRead_KeepsTitleAndRecords()
        Dim design As CGSII = NewDesign(2, 3)
        ' Data(1), a 300 Iroban that needs both bytes, and Hibako 2 make the round trip cover
        ' non-zero fields beyond the control byte.
        design.DataRecords(4).Data(1) = &H81
        design.DataRecords(4).Iroban = 300
        design.DataRecords(4).Hibako = 2
        design.Write(InDir("a.CGS"))

        Dim read As New CGSII(InDir("a.CGS"))
        Assert.Equal(design.Title.GetBytes(), read.Title.GetBytes())
        ' List equality uses DataRecord.Equals, which ignores HoleHaribans, so hole lists need not
        ' survive the file.
        Assert.Equal(design.DataRecords, read.DataRecords)
        Assert.Empty(read.RecordIndexes)
        Assert.False(read.DataProblem.HasProblem)
        Assert.Equal(6, read.MonNum)
        ' MonNum 6 = 2 x 3 records, and EocPosition is the 1-based serial of the last record.
        Assert.Equal(6UI, read.EocPosition)
        AssertCgsError(CGSIIException.CGSE_CGSII_NULL, Sub() Call New CGSII().Write(InDir("b.CGS")))
    End Sub

    <Fact>
    Public Sub Write_NormalizesAndAppendsTheRecordIndexWhenSet()
        ' Turns record-index writing on for this and later writes.
        CGSIISettings.WritesRecordIndex(False) = True
        Dim design As CGSII = NewDesign(34, 3)
        ' A wrong serial, a wrong renban and a misplaced EOC are written with the default Write.
        ' The read-back checks find none of them, so that call writes a corrected design.
        design.DataRecords(0).RecordSerialNum = 50
        design.DataRecords(1).Renban = 9
        design.DataRecords(5).ControlByte.IsEOC = True
        design.DataRecords(101).ControlByte.IsEOC = False
        design.Write(InDir("a.CGS"))

        ' 10718 bytes of title and records plus one 16-byte index entry gives 10734.
        Assert.Equal(110 + 104 * 102 + 16, New FileInfo(InDir("a.CGS")).Length)
        Dim read As New CGSII(InDir("a.CGS"))
        Assert.Equal(102, read.DataRecords.Count)
        Assert.Single(read.RecordIndexes)
        Assert.False(read.DataProblem.HasProblem)
        Assert.True(read.CheckRecordSerialNumContinuity())
        Assert.True(read.CheckRenbanContinuity())
        Assert.True(read.CheckRecordIndex())

        ' 索引を作れずに書き込みに失敗しても、既存のファイルは残る
        design.DataRecords(99).RecordSerialNum = 1000
        ' Serial 1000 makes index building throw. The file length check that follows shows the
        ' earlier 10734-byte file is still there.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() design.Write(InDir("a.CGS"), False))
        Assert.Equal(110 + 104 * 102 + 16, New FileInfo(InDir("a.CGS")).Length)
    End Sub

    <Fact>
    Public Sub Read_ReportsLesserFaultsAsDataProblemCodes()
        Dim design As CGSII = NewDesign(2, 3)
        design.ExtDataTypeNum = 1
        design.Title.ExtByteNum = 4
        design.DataRecords(2).RecordSerialNum = 9
        design.DataRecords(4).Renban = 5
        ' Writing with False keeps the deliberate faults in the file, as the problem codes read
        ' back below show.
        design.Write(InDir("a.CGS"), False)

        Dim problem As DataProblem = New CGSII(InDir("a.CGS")).DataProblem
        ' The faults set bits 1, 4096, 65536 and 262144. The code is 331777 = &H51001, so the
        ' message ends with six hex digits, "(051001)", and ProblemList follows ascending bit
        ' order.
        Assert.Equal(1 Or 4096 Or 65536 Or 262144, problem.Code)
        Assert.Equal({ProblemType.ExtDataTypeNum, ProblemType.ExtByteNum, ProblemType.RecSerialNumContinuity, ProblemType.RenbanContinuity},
                     problem.ProblemList.ToArray())
        Assert.EndsWith("(051001)", problem.Message)

        design = NewDesign(2, 3)
        design.Title.StartRecSerialNum = 5
        design.Write(InDir("b.CGS"), False)
        problem = New CGSII(InDir("b.CGS")).DataProblem
        ' A start serial of 5 alone sets only bit 16, which appears as "(000010)".
        Assert.Equal(16, problem.Code)
        Assert.True(problem.HasProblem)
        Assert.EndsWith("(000010)", problem.Message)
    End Sub

    <Fact>
    Public Sub Read_RejectsFatalFaults()
        Dim reader As New CGSII()
        Dim readBroken As Func(Of Action(Of CGSII), String) =
            Function(breakIt)
                Dim design As CGSII = NewDesign(2, 3)
                breakIt(design)
                design.Write(InDir("a.CGS"), False)
                Return Assert.Throws(Of CGSIIException)(Sub() reader.Read(InDir("a.CGS"))).Message
            End Function

        AssertCgsError(CGSIIException.CGSE_CGSII_INVALID_EXTENSION, Sub() reader.Read(InDir("a.txt")))
        Assert.Equal(CGSIIException.CGSE_CGSII_CGSSIGN, readBroken(Sub(d) d.CgsSign = "XGSII1.00 "))
        Assert.Equal(CGSIIException.CGSE_SPLIT_FILE_MODE, readBroken(Sub(d) d.Title.FileNum = 2))
        Assert.Equal(CGSIIException.CGSE_CGSII_KOSHIBANDECREASE, readBroken(Sub(d) d.DataRecords(5).Koshiban = 1))
        ' EOC at serial 6 against EndRecSerialNum 5 is fatal, and its message carries problem code
        ' 1 as " (000001)".
        Assert.Equal(CGSIIException.CGSE_CGSII_UNCLEAREOC & " (000001)", readBroken(Sub(d) d.Title.EndRecSerialNum = 5))
        ' No Endless entry has 104-byte records, so the table lookup fails.
        Assert.Equal(CGSIIException.CGSE_JACTABLE_UNFOUND, readBroken(Sub(d) d.Title.JacType = JacType.Endless))
    End Sub

    <Fact>
    Public Sub ReadForce_ReadsWithoutTheChecks()
        Dim design As CGSII = NewDesign(2, 3)
        design.Title.FileNum = 2
        design.Title.EndRecSerialNum = 5
        design.Title.JacType = JacType.Endless
        design.DataRecords(5).Koshiban = 1
        design.Write(InDir("a.CGS"), False)

        Dim read As New CGSII()
        ' Reading the file with every fatal fault except the signature succeeds here. EocPosition
        ' 6 comes from the record that carries EOC, not from the title's 5.
        read.ReadForce(InDir("a.CGS"))
        Assert.Equal(design.DataRecords, read.DataRecords)
        Assert.Equal(6UI, read.EocPosition)
        Assert.Equal(2US, read.Title.FileNum)
        Assert.False(read.DataProblem.HasProblem)
        AssertCgsError(CGSIIException.CGSE_CGSII_INVALID_EXTENSION, Sub() read.ReadForce(InDir("a.txt")))
    End Sub

    ''' <summary>4越 x 3番。3番目(杼番 9)はOTR、9番目はDLT、最後はEOD。</summary>
    Private Shared Function LookupDesign() As CGSII
        ' Four koshi x 3 gives 12 records. Index 2 (serial 3, koshi 1) is OTR with hiban 9, index
        ' 8 (serial 9) is DLT, and index 11 is EOD. Iroban 300 sits at indexes 4 and 7 (koshi 2
        ' and 3). Data(0) = 1 sits at serials 4 and 10.
        Dim design As CGSII = NewDesign(4, 3)
        design.DataRecords(2).ControlByte.IsOTR = True
        design.DataRecords(2).Hiban = 9
        design.DataRecords(8).ControlByte.IsDLT = True
        design.DataRecords(11).ControlByte.IsEOD = True
        design.DataRecords(4).Iroban = 300
        design.DataRecords(7).Iroban = 300
        design.DataRecords(10).Hibako = 2
        design.DataRecords(3).Data(0) = 1
        design.DataRecords(9).Data(0) = 1
        Return design
    End Function

    <Fact>
    Public Sub GetDataRecords_SelectByFieldRangeAndParity()
        Dim design As CGSII = LookupDesign()

        Assert.Equal(2UI, Assert.Single(design.GetDataRecordsFromSerialNum(5)).Koshiban)
        Assert.Equal(3, design.GetDataRecordsFromKoshiban(2).Count)
        ' Even koshi in 1..4 are 2 and 4, giving 6 records.
        Assert.Equal(6, design.GetDataRecordsFromKoshiban(1, 4, KoshibanCondition.Even).Count)
        Assert.Equal(3, design.GetDataRecordsFromKoshiban(2, 3, KoshibanCondition.Odd).Count)
        ' Renban 1 in odd koshi 1 and 3 means indexes 0 and 6.
        Assert.Equal(2, design.GetDataRecordsFromRenban(1, KoshibanCondition.Odd).Count)
        Assert.Equal(2, design.GetDataRecordsFromRenban(1, 2, 4, KoshibanCondition.Even).Count)
        ' Hiban 3 remains at indexes 5, 8 and 11. Index 2 now has hiban 9, and the DLT record at
        ' index 8 still counts here.
        Assert.Equal(3, design.GetDataRecordsFromHiban(3).Count)
        Assert.Equal(2, design.GetDataRecordsFromHiban(3, 1, 3).Count)
        Assert.Equal(1, design.GetDataRecordsFromIroban(300, KoshibanCondition.Odd).Count)
        Assert.Equal(1, design.GetDataRecordsFromIroban(300, 1, 2).Count)
        Assert.Equal(11UI, Assert.Single(design.GetDataRecordsFromHibako(2)).RecordSerialNum)
        ' Only koshi 2 and 4 are returned. Koshi 1 lost its hiban 3 to the OTR record, and koshi
        ' 3's hiban-3 record is the DLT one, so DLT is skipped here unlike in
        ' GetDataRecordsFromHiban.
        Assert.Equal({2UI, 4UI}, design.GetKoshibansFromHiban(3))
        Assert.Equal({2UI, 3UI}, design.GetKoshibansFromIroban(300))
        Assert.Equal(3, design.GetHibansNum(3))
        Assert.Equal(2, design.GetIrobansNum(300))
        ' Serials 4 and 10 are the records whose Data(0) was set to 1.
        Assert.Equal({4UI, 10UI}, design.GetStopPositions(1))
        AssertCgsError(CGSIIException.CGSE_CGSII_NULL, Sub() Call New CGSII().GetDataRecordsFromHibako(2))
    End Sub

    <Fact>
    Public Sub Lists_LeaveOutOtrAndDltRecords()
        Dim design As CGSII = LookupDesign()

        Assert.Equal({1UI, 2UI, 3UI, 4UI}, design.KoshibanList)
        Assert.Equal(4, design.KoshiNum)
        Assert.Equal({1UI, 4UI}, {design.FirstKoshiban, design.FinalKoshiban})
        ' The OTR record's hiban 9 is left out, leaving 1 to 3.
        Assert.Equal(New Byte() {1, 2, 3}, design.HibanList)
        Assert.Equal(New Byte() {1, 2, 3}, design.RenbanList)
        Assert.Equal({0US, 300US}, design.IrobanList)
        ' OTR, DLT and EOD positions are 1-based serials: indexes 2, 8 and 11 become 3, 9 and 12.
        Assert.Equal({3UI}, design.OtrPositionList)
        Assert.Equal({9UI}, design.DltPositionList)
        Assert.Equal({12UI}, design.EodPositionList)
    End Sub

    <Fact>
    Public Sub ContinuityChecks_FindEachFaultAndItsIndex()
        Dim errs As List(Of Integer) = Nothing
        ' The helper builds a 3 x 3 design (9 records) and applies one change. The errs argument
        ' receives the indexes of offending records.
        Dim broken As Func(Of Action(Of CGSII), CGSII) =
            Function(breakIt)
                Dim design As CGSII = NewDesign(3, 3)
                breakIt(design)
                Return design
            End Function
        Dim sound As CGSII = broken(Sub(d) d.Title.GaraName = "sound")
        Assert.True(sound.CheckRecordSerialNumContinuity() AndAlso sound.CheckKoshibanContinuity() AndAlso
                    sound.CheckKoshibanAskOrder() AndAlso sound.CheckMultipleHiban() AndAlso sound.CheckRenbanContinuity())

        Dim serialGap As CGSII = broken(Sub(d) d.DataRecords(4).RecordSerialNum = 7)
        Assert.False(serialGap.CheckRecordSerialNumContinuity())
        Assert.False(serialGap.CheckRecordSerialNumContinuity(errs))
        ' Serials 4, 7, 6 break at both index 4 (4 to 7) and index 5 (7 to 6).
        Assert.Equal({4, 5}, errs)

        Dim koshibanGap As CGSII = broken(Sub(d) d.DataRecords(6).Koshiban = 5)
        Assert.False(koshibanGap.CheckKoshibanContinuity())
        Assert.False(koshibanGap.CheckKoshibanContinuity(errs))
        ' Koshibans 2, 5, 3 are flagged only at index 6, where the jump occurs.
        Assert.Equal({6}, errs)

        Dim falling As CGSII = broken(Sub(d) d.DataRecords(5).Koshiban = 1)
        Assert.False(falling.CheckKoshibanAskOrder())
        errs = Nothing
        Assert.False(falling.CheckKoshibanAskOrder(errs))
        ' Koshibans 2, 2, 1 fall at index 5.
        Assert.Equal({5}, errs)
        errs = New List(Of Integer) From {99}
        falling.CheckKoshibanAskOrder(errs)
        ' A list passed in with 99 comes back holding only the new result.
        Assert.Equal({5}, errs)

        Dim doubleHiban As CGSII = broken(Sub(d) d.DataRecords(1).Hiban = 1)
        Assert.False(doubleHiban.CheckMultipleHiban())
        Assert.False(doubleHiban.CheckMultipleHiban(errs))
        ' Index 1 repeats hiban 1 of index 0 within koshi 1.
        Assert.Equal({1}, errs)

        Dim renbanGap As CGSII = broken(Sub(d) d.DataRecords(4).Renban = 3)
        Assert.False(renbanGap.CheckRenbanContinuity())
        Assert.False(renbanGap.CheckRenbanContinuity(errs))
        ' Koshi 2 renbans 1, 3, 3 are flagged at index 4 (1 to 3) and index 5 (3 to 3).
        Assert.Equal({4, 5}, errs)
    End Sub

    <Fact>
    Public Sub RecordIndexAndTitleChecks_FindEachFault()
        Dim errs As List(Of Integer) = Nothing
        Dim design As New CGSII()
        design.Create(JacType.Kiryuu, 708, 59, 12, "test", 34, 3, True)
        design.RecordIndexes(0).Hiban = 9
        Assert.False(design.CheckRecordIndex())
        Assert.False(design.CheckRecordIndex(errs))
        ' The altered entry is reported by its position in RecordIndexes.
        Assert.Equal({0}, errs)

        design.CreateRecordIndex()
        design.Title.RecIndexOffset = 0
        Assert.False(design.CheckRecordIndex())
        design.CheckRecordIndex(errs)
        ' Negative values report title/index mismatches rather than entry positions: -2 for
        ' entries with offset 0, -1 for offset 5 with no entries.
        Assert.Equal({-2}, errs)
        design.RecordIndexes.Clear()
        design.Title.RecIndexOffset = 5
        design.CheckRecordIndex(errs)
        Assert.Equal({-1}, errs)

        design.Title.HariNum = 700
        Assert.False(design.CheckTitleBlock())
        Assert.False(design.IsTrueHariNum)
        ' The offset is still 5 with no entries, so it fails as well, while the row count stays
        ' correct.
        Assert.False(design.IsTrueRecIndexOffset)
        Assert.True(design.IsTrueGyouNum)
    End Sub

    <Fact>
    Public Sub Corrections_RenumberAndRepairTheDesign()
        ' 越番 1, 1, (DLT 7), 1: 連番は数えるレコードだけで 1, 2, -, 3
        Dim design As CGSII = NewDesign(1, 4)
        design.DataRecords(2).ControlByte.IsDLT = True
        design.DataRecords(2).Koshiban = 7
        design.DataRecords(2).Renban = 0
        design.DataRecords(3).Renban = 0
        design.RecreateRenban()
        Assert.Equal(New Byte() {1, 2, 0, 3}, design.DataRecords.Select(Function(r) r.Renban))

        ' 越番 5, 5, (OTR 7), 8, 8, 9 → 1, 1, 7, 2, 2, 3
        design = NewDesign(1, 6)
        Dim koshibans As UInteger() = {5, 5, 7, 8, 8, 9}
        For i As Integer = 0 To 5
            design.DataRecords(i).Koshiban = koshibans(i)
        Next
        design.DataRecords(2).ControlByte.IsOTR = True
        ' The OTR record keeps 7; the remaining koshi become 1, 1, 2, 2, 3.
        design.RenumberKoshiban()
        Assert.Equal({1UI, 1UI, 7UI, 2UI, 2UI, 3UI}, design.DataRecords.Select(Function(r) r.Koshiban))
        ' First and final koshiban ignore the OTR record's 7.
        Assert.Equal({1UI, 3UI}, {design.FirstKoshiban, design.FinalKoshiban})

        design.DataRecords(3).RecordSerialNum = 40
        design.DataRecords(0).ControlByte.IsEOC = True
        design.Title.HariNum = 1
        design.Title.FileNum = 1
        design.ExtDataTypeNum = 3
        ' NormalizeDatas renumbers serials 1 to 6, moves EOC to the last record only, and leaves
        ' renban and title checks passing despite the HariNum, FileNum and ExtDataTypeNum changes.
        design.NormalizeDatas()
        Assert.Equal({1UI, 2UI, 3UI, 4UI, 5UI, 6UI}, design.DataRecords.Select(Function(r) r.RecordSerialNum))
        Assert.Equal({5}, Enumerable.Range(0, 6).Where(Function(i) design.DataRecords(i).ControlByte.IsEOC))
        Assert.True(design.CheckRenbanContinuity())
        Assert.True(design.CheckTitleBlock())

        design = NewDesign(3, 2)
        design.RenumberKoshiban(5)
        Assert.True(design.CheckKoshibanContinuity())

        design = NewDesign(50, 5)
        design.CreateRecordIndex()
        ' 50 koshi x 5 = 250 records. Entries fall at serials 100 and 200, which lie in koshi 100
        ' / 5 = 20 and 200 / 5 = 40.
        Assert.Equal({100UI, 200UI}, design.RecordIndexes.Select(Function(r) r.RecordSerialNum))
        Assert.Equal({20UI, 40UI}, design.RecordIndexes.Select(Function(r) r.Koshiban))
    End Sub

    ''' <summary>1越 x 3番で、針1と針3の立つ1番目を杼箱7・左から右へとしたもの</summary>
    Private Shared Function KoukanDesign() As CGSII
        Dim design As CGSII = NewDesign(1, 3)
        ' &H5 sets needles 1 and 3.
        design.DataRecords(0).Data(0) = &H5
        design.DataRecords(0).Hibako = 7
        design.DataRecords(0).ControlByte.HisouDirection = HisouDirection.LeftToRight
        design.DataRecords(1).Data(0) = &H4
        Return design
    End Function

    <Fact>
    Public Sub CopyKoukanData_CopiesOnlyTheKoukanNeedles()
        Dim design As CGSII = NewDesign(1, 3)
        design.Haritsukai.Create(708, 12, JacType.Kiryuu, 600)
        design.Haritsukai.SetKinouIDRange(design.Haritsukai.MonID, 1, 708)
        design.Haritsukai.SetKinouIDRange(design.Haritsukai.KoukanLeftID, 1, 2)
        design.Haritsukai.SetKinouID(design.Haritsukai.KoukanRightID, 3US)
        design.DataRecords(0).Data(0) = &HFF
        design.DataRecords(1).Data(0) = &H10

        ' Koukan needles 1 to 3 give mask &H07 on Data(0). Record 1 becomes (&H10 And &HF8) Or
        ' (&HFF And &H07) = &H17.
        design.CopyKoukanData(0, 1)
        ' With left needles only, the mask is &H03, so record 2 goes from 0 to &H03.
        design.CopyKoukanData(0, 2, design.Haritsukai.KoukanLeftID, design.Haritsukai.KoukanLeftID)
        Assert.Equal(&H17, design.DataRecords(1).Data(0))
        Assert.Equal(&H3, design.DataRecords(2).Data(0))

        design.Haritsukai.Create(16, 8, JacType.Kiryuu, 600)
        ' A 16-needle layout yields a 2-byte mask against 89 data bytes, so the sizes differ.
        AssertCgsError(CGSIIException.CGSE_DATAREC_MASKSIZE, Sub() design.CopyKoukanData(0, 1))
    End Sub

    <Fact>
    Public Sub SlideKoukan_MovesOnlyTheListedNeedlesHibakoAndDirection()
        Dim byList As CGSII = KoukanDesign()
        ' Needles 1 and 2 (mask &H03), hibako and direction move from record 0 into record 1.
        ' Record 1 becomes (&H4 And &HFC) Or (&H5 And &H03) = &H5. Record 0 keeps needle 3 as &H4
        ' and its hibako becomes 0. Record 2 stays 0.
        byList.SlideKoukan(1, New List(Of UShort) From {1, 2})
        Assert.Equal(New Byte() {&H4, &H5, 0}, byList.DataRecords.Select(Function(r) r.Data(0)))
        Assert.Equal(New Byte() {0, 7, 0}, byList.DataRecords.Select(Function(r) r.Hibako))
        Assert.Equal(HisouDirection.LeftToRight, byList.DataRecords(1).ControlByte.HisouDirection)
        Assert.Equal(2UI, byList.DataRecords(1).RecordSerialNum)

        Dim byRange As CGSII = KoukanDesign()
        byRange.SlideKoukan(1, 1US, 2US)
        Assert.Equal(byList.DataRecords, byRange.DataRecords)
        ' A range starting at needle 0, or a start after the end, throws.
        Assert.Throws(Of CGSIIException)(Sub() byRange.SlideKoukan(1, 0US, 2US))
        Assert.Throws(Of CGSIIException)(Sub() byRange.SlideKoukan(1, 3US, 2US))

        Dim byHibako As CGSII = KoukanDesign()
        Dim hibako As New HibakoData(KoukanType.BothSide, 1, 1, 1, 1)
        hibako.LeftHaribans(0) = 1
        hibako.RightHaribans(0) = 2
        ' A hibako whose left needle is 1 and right needle is 2 has the same effect as the list
        ' {1, 2}.
        byHibako.SlideKoukan(1, hibako)
        Assert.Equal(byList.DataRecords, byHibako.DataRecords)
        AssertCgsError(CGSIIException.CGSE_HIBAKO_NULL, Sub() byHibako.SlideKoukan(1, New HibakoData()))
    End Sub

    <Fact>
    Public Sub Clone_IsAnEqualDeepCopy()
        Dim design As CGSII = NewDesign(2, 3)
        design.DataRecords(1).Iroban = 300
        design.Write(InDir("a.CGS"))
        Dim read As New CGSII(InDir("a.CGS"))

        Dim copy As CGSII = CType(read.Clone(), CGSII)
        Assert.True(read.Equals(copy))
        Assert.False(read.Equals(Nothing))
        ' The copy's Data and control byte are changed, and the checks that follow find the
        ' original unaffected.
        copy.DataRecords(0).Data(0) = 1
        copy.DataRecords(0).ControlByte.IsEOD = True
        Assert.Equal(0, read.DataRecords(0).Data(0))
        Assert.False(read.DataRecords(0).ControlByte.IsEOD)
        Assert.False(read.Equals(copy))
    End Sub

    <Fact>
    Public Sub Palette_StartsAsDefaultsAndTakesAnEightBitPalette()
        Assert.Equal(Color.White.ToArgb(), CGSII.GetDefaultColor(255).ToArgb())
        ' (0, &H80, 0) is default colour 2. A colour not in the default table gives -1.
        Assert.Equal(2, CGSII.GetDefaultColorID(Color.FromArgb(0, &H80, 0)))
        Assert.Equal(-1, CGSII.GetDefaultColorID(Color.FromArgb(1, 2, 3)))
        Dim design As New CGSII()
        Assert.Equal(CGSII.GetDefaultColor(9), design.Graphics.ColorPalette(9))

        Dim bmpPath As String = Path.Combine(Dir, "palette.bmp")
        Dim bmp As New Bitmap(4, 4, Imaging.PixelFormat.Format8bppIndexed)
        Dim palette As Imaging.ColorPalette = bmp.Palette
        palette.Entries(9) = Color.FromArgb(255, 1, 2, 3)
        bmp.Palette = palette
        ' Palette entry 9 of an 8-bit indexed bitmap replaces ColorPalette(9). The bitmap is saved
        ' afterwards so the file variant reads the same palette.
        design.SetPaletteDataFromBitmap8(bmp)
        bmp.Save(bmpPath, Imaging.ImageFormat.Bmp)
        Assert.Equal(Color.FromArgb(1, 2, 3).ToArgb(), design.Graphics.ColorPalette(9).ToArgb())

        Dim fromFile As New CGSII()
        fromFile.SetPaletteDataFromBitmap8(bmpPath)
        Assert.Equal(Color.FromArgb(1, 2, 3).ToArgb(), fromFile.Graphics.ColorPalette(9).ToArgb())
        ' A bitmap created without a pixel format is not 8-bit indexed and is rejected.
        Assert.Throws(Of CGSIIException)(Sub() design.SetPaletteDataFromBitmap8(New Bitmap(2, 2)))
    End Sub

    <Fact>
    Public Sub ExtractMultipleColorList_IncludesTheLastKoshi()
        Dim design As CGSII = NewDesign(1, 3)
        For Each rec As DataRecord In design.DataRecords
            ' Needle 1 is up in all three records of the only koshi.
            rec.Data(0) = 1
        Next

        Assert.Equal(New Byte() {1, 2, 3}, Assert.Single(design.ExtractMultipleColorList(True, 2, 5)))
        Assert.Equal(New Byte() {3, 2, 1}, Assert.Single(design.ExtractMultipleColorList(True, 2, 5, Nothing, True, False)))
        ' With 2, 2 as arguments only hibans 2 and 3 remain.
        Assert.Equal(New Byte() {2, 3}, Assert.Single(design.ExtractMultipleColorList(True, 2, 2)))
        ' Arguments 4, 5 give no entry, because the koshi has only three hibans.
        Assert.Empty(design.ExtractMultipleColorList(True, 4, 5))
        Assert.Empty(design.ExtractMultipleColorList(True, 2, 5, New List(Of UShort) From {2}))
        For i As Integer = 0 To 2
            design.DataRecords(i).Iroban = CUShort(10 * (i + 1))
        Next
        ' With False the entries hold iroban values instead of hiban numbers.
        Assert.Equal(New Byte() {10, 20, 30}, Assert.Single(design.ExtractMultipleColorList(False, 2, 5)))
    End Sub

    <Fact>
    Public Sub ExtractMultipleColorList_SortsFewestColoursFirst()
        ' 1越目は針1が杼番 1, 2, 3 を、2越目は針2が杼番 1, 2 を通る
        Dim design As CGSII = NewDesign(2, 3)
        For i As Integer = 0 To 2
            design.DataRecords(i).Data(0) = 1
        Next
        design.DataRecords(3).Data(0) = 2
        design.DataRecords(4).Data(0) = 2

        Dim sorted As List(Of List(Of Byte)) = design.ExtractMultipleColorList(True, 2, 5)
        ' With sorting, the two-colour entry {1, 2} comes before the three-colour {1, 2, 3}.
        Assert.Equal(New Byte() {1, 2}, sorted(0))
        Assert.Equal(New Byte() {1, 2, 3}, sorted(1))
        Dim unsorted As List(Of List(Of Byte)) = design.ExtractMultipleColorList(True, 2, 5, Nothing, False)
        ' Unsorted output keeps koshi order, with each entry listed from the highest hiban down.
        Assert.Equal(New Byte() {3, 2, 1}, unsorted(0))
        Assert.Equal(New Byte() {2, 1}, unsorted(1))
    End Sub
End Class
