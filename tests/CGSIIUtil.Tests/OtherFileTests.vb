''' <summary>
''' Round-trips the smaller file types and the settings store, each through a file in TestBase's
''' temporary folder. HibakoData is written and read in both of its layouts and at sizes beyond 255.
''' SoshikiData is checked for its slide offset, byte output, error cases and mirrored bitmap.
''' FuzokubariData is read from a hand-built file. The last two tests check that CGSIISettings
''' survives a write and read. They also check that constructing each reader records its folder in
''' the settings depending on the matching mode flag.
''' </summary>
Public Class OtherFileTests
    Inherits TestBase

    <Fact>
    Public Sub Hibako_WriteThenReadBothLayouts()
        Dim oneSide As New HibakoData(KoukanType.OneSide, 2, 0, 4, 0, HakuNum.IchidanHaku)
        oneSide.LeftHaribans(3) = 104
        oneSide.SyokkiStopNum = 7
        oneSide.MakitoriStopNum = 8
        oneSide.HakubariHariban = 9
        oneSide.LeftHibakoDatas(1)(2) = True
        oneSide.Write(InDir("a.CHG"))
        ' Expected length for this layout with these counts, no right side and one Haku level.
        Assert.Equal(29, New FileInfo(InDir("a.CHG")).Length)

        Dim read As New HibakoData(InDir("a.CHG"))
        Assert.Equal(KoukanType.OneSide, read.KoukanType)
        Assert.Equal(HakuNum.IchidanHaku, read.HakuNum)
        Assert.Equal({0US, 0US, 0US, 104US}, read.LeftHaribans)
        Assert.Equal({7US, 8US, 9US}, {read.SyokkiStopNum, read.MakitoriStopNum, read.HakubariHariban})
        Assert.Equal({False, False, True, False}, read.LeftHibakoDatas(1))
        ' The one-sided layout reads back with no right-side data.
        Assert.Empty(read.RightHibakoDatas)

        Dim bothSides As New HibakoData(KoukanType.BothSide, 1, 1, 2, 2, HakuNum.NidanHaku)
        bothSides.RightHaribans(1) = 300
        bothSides.ShirobariHariban = 5
        bothSides.AkabariHariban = 6
        bothSides.RightHibakoDatas(0)(1) = True
        bothSides.Write(InDir("b.CHG"))
        read = New HibakoData(InDir("b.CHG"))
        Assert.Equal(KoukanType.BothSide, read.KoukanType)
        Assert.Equal({0US, 300US}, read.RightHaribans)
        Assert.Equal({5US, 6US}, {read.ShirobariHariban, read.AkabariHariban})
        Assert.Equal({False, True}, read.RightHibakoDatas(0))
        ' Reading the one-sided file into the object that held two-sided data must clear the right
        ' side.
        read.Read(InDir("a.CHG"))
        Assert.Equal({0US, 0US, 0US, 104US}, read.LeftHaribans)
        Assert.Empty(read.RightHibakoDatas)

        ' 片側の杼箱数 x 杼数が255を超えても読み書きでき、書き込みに失敗しても既存のファイルは残る
        Dim large As New HibakoData(KoukanType.BothSide, 16, 16, 16, 16)
        large.RightHibakoDatas(15)(15) = True
        ' Each side holds 16 x 16 = 256 flags, one more than a byte count could hold.
        large.Write(InDir("b.CHG"))
        Assert.True(New HibakoData(InDir("b.CHG")).RightHibakoDatas(15)(15))
        large.RightHaribans.RemoveAt(0)
        ' One side now has 15 needles against 16 boxes, so Write throws.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() large.Write(InDir("b.CHG")))
        ' The file still has the length from the successful write, so the failed write did not
        ' touch it.
        Assert.Equal(7 + 64 + 4 + 512, New FileInfo(InDir("b.CHG")).Length)
    End Sub

    <Fact>
    Public Sub Hibako_RejectsMissingShortAndMisnamedFiles()
        AssertCgsError(CGSIIException.CGSE_HIBAKO_NULL, Sub() Call New HibakoData().Write(InDir("a.CHG")))
        ' Nine bytes are too short for the layout this header describes, so reading fails with a
        ' format error.
        File.WriteAllBytes(InDir("a.CHG"), New Byte() {0, 1, 2, 0, 4, 0, 1, 0, 0})
        AssertCgsError(CGSIIException.CGSE_HIBAKO_FORMAT, Sub() Call New HibakoData().Read(InDir("a.CHG")))
        AssertCgsError(CGSIIException.CGSE_HIBAKO_INVALID_EXTENSION, Sub() Call New HibakoData().Read(InDir("a.CGS")))
    End Sub

    <Fact>
    Public Sub Soshiki_ValuesFollowTheSlideAndSurviveWriteAndRead()
        Dim soshiki As New SoshikiData(5, 1)
        soshiki.DX = 2
        soshiki.SetBlack(0, 0)
        ' DX is set twice with the same value. The read-back below is expected to match the cell
        ' written at (0, 0).
        soshiki.DX = 2
        Assert.Equal(1, soshiki.GetValue(0, 0))
        ' The cell at the opposite end stays white under the same slide.
        Assert.Equal(0, soshiki.GetValue(4, 0))
        soshiki.SetReturnValue(1, 0)
        soshiki.SetWhite(1, 0)
        Assert.Equal(0, soshiki.GetValue(1, 0))

        soshiki.Write(InDir("a.FB"))
        ' The written bytes are expected to match exactly.
        Assert.Equal(New Byte() {5, 0, 1, 0, 0, 0, 0, 1, 0}, File.ReadAllBytes(InDir("a.FB")))
        Dim read As New SoshikiData(InDir("a.FB"))
        Assert.True(soshiki.Equals(read))
        ' The file has no slide, so the read copy reports the black cell at column 3.
        Assert.Equal(1, read.GetValue(3, 0))
        Assert.False(read.Equals(Nothing))

        ' A slide equal to the width of 5 is rejected.
        AssertCgsError(CGSIIException.CGSE_SOSHIKI_SLIDEVALUE, Sub() read.DX = 5)
        ' The width is 5, so columns run from 0 to 4.
        AssertCgsError(CGSIIException.CGSE_SOSHIKI_OUTOFRANGE, Sub() read.GetValue(5, 0))
        AssertCgsError(CGSIIException.CGSE_SOSHIKI_INVALID_EXTENSION, Sub() read.Read(InDir("a.FBX")))
    End Sub

    <Fact>
    Public Sub Soshiki_BitmapIsMirroredAndMapsBack()
        Dim soshiki As New SoshikiData(5, 1)
        soshiki.SetBlack(0, 0)
        Dim bmp As Bitmap = soshiki.GetBitmap(8)

        ' Cells are 8 pixels plus a 1-pixel line, a pitch of 9: 5 * 9 + 1 = 46 by 1 * 9 + 1 = 10.
        Assert.Equal(New Size(46, 10), bmp.Size)
        ' Columns are mirrored: column 0 starts at (4 - 0) * 9 + 1 = 37.
        Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(37, 1).ToArgb())
        Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(28, 1).ToArgb())
        Assert.Equal(New Point(0, 0), soshiki.BitmapCoordinateToSoshikiCoordinate(37, 1))
        ' x = 30 falls in 28 to 36, the cell of column (4 - 1) = 3 from the left, which is column
        ' 1.
        Assert.Equal(New Point(1, 0), soshiki.BitmapCoordinateToSoshikiCoordinate(30, 1))
    End Sub

    <Fact>
    Public Sub Fuzokubari_ReadsOneBasedNeedles()
        File.WriteAllBytes(InDir("a.FKD"), New Byte() {3, 0, 0, 0, 9, 0, 1, 1})
        Dim fuzokubari As New FuzokubariData(InDir("a.FKD"))
        Assert.Equal(3US, fuzokubari.HariNum)
        Assert.Equal({1US, 10US, 258US}, fuzokubari.HaribanList)
        AssertCgsError(CGSIIException.CGSE_FUZOKUBARI_INVALID_EXTENSION, Sub() fuzokubari.Read(InDir("a.FKX")))
    End Sub

    <Fact>
    Public Sub Settings_WriteThenReadRestoresValues()
        CGSIISettings.MtrDirPath(False) = "D:\柄"
        CGSIISettings.LastBmpDirPathMode(False) = False
        CGSIISettings.WritesRecordIndex(False) = True
        CGSIISettings.Write(InDir("s.xml"))
        ' Values are cleared after writing, so Read has to bring back each one.
        CGSIISettings.MtrDirPath(False) = ""
        CGSIISettings.LastBmpDirPathMode(False) = True
        CGSIISettings.WritesRecordIndex(False) = False

        CGSIISettings.Read(InDir("s.xml"))
        Assert.Equal("D:\柄", CGSIISettings.MtrDirPath)
        Assert.False(CGSIISettings.LastBmpDirPathMode)
        Assert.True(CGSIISettings.GetBoolean(CGSIISettings.SaveFlags.WritesRecordIndex))
        ' An unknown root element makes Read fail with a format error.
        File.WriteAllText(InDir("bad.xml"), "<Unknown>1</Unknown>")
        AssertCgsError(CGSIIException.CGSE_SETTINGS_FORMAT, Sub() CGSIISettings.Read(InDir("bad.xml")))
    End Sub

    <Fact>
    Public Sub Readers_SaveTheirFoldersInTheSettingsFile()
        NewDesign(1, 1).Write(InDir("a.CGS"))
        Dim h As New HaritsukaiData()
        h.Create(16, 8, JacType.Kiryuu, 600)
        h.Write(InDir("a.EF1"))
        Call New HibakoData(KoukanType.OneSide, 1, 0, 1, 0).Write(InDir("a.CHG"))
        Call New SoshikiData(2, 2).Write(InDir("a.FB"))
        File.WriteAllBytes(InDir("a.FKD"), New Byte() {0, 0})
        CGSIISettings.LastCGSIIDirPathMode(False) = True
        CGSIISettings.LastHaritsukaiDirPathMode(False) = True
        CGSIISettings.LastHibakoDirPathMode(False) = True
        CGSIISettings.LastSoshikiDirPathMode(False) = True

        Assert.NotNull(New CGSII(InDir("a.CGS")))
        Assert.NotNull(New HibakoData(InDir("a.CHG")))
        Assert.NotNull(New SoshikiData(InDir("a.FB")))
        Assert.NotNull(New HaritsukaiData(InDir("a.EF1")))
        ' Read reloads from the default settings location, so the folders asserted below must
        ' already have been saved there.
        CGSIISettings.Read()
        Assert.Equal({Dir, Dir, Dir, Dir},
                     {CGSIISettings.CGSIIDirPath, CGSIISettings.HaritsukaiDirPath, CGSIISettings.HibakoDirPath, CGSIISettings.SoshikiDirPath})

        CGSIISettings.HaritsukaiDirPath = ""
        ' Reading a FuzokubariData file records its folder in HaritsukaiDirPath.
        Assert.NotNull(New FuzokubariData(InDir("a.FKD")))
        Assert.Equal(Dir, CGSIISettings.HaritsukaiDirPath)
        CGSIISettings.LastCGSIIDirPathMode = False
        CGSIISettings.CGSIIDirPath = "kept"
        Assert.NotNull(New CGSII(InDir("a.CGS")))
        ' With the mode flag False, reading a CGSII file leaves CGSIIDirPath unchanged.
        Assert.Equal("kept", CGSIISettings.CGSIIDirPath)
    End Sub
End Class
