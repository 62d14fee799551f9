''' <summary>
''' Exercises HaritsukaiData end to end: building a needle layout from needle count, column count,
''' type and mouth count, assigning function IDs to needles, writing and re-reading the file,
''' drawing the layout as a bitmap and mapping pixels back to needles. SmallHaritsukai builds a
''' 32-needle layout that the bitmap, coordinate and mask tests share. CellColor locates one
''' needle's cell in that layout's bitmap. Each test starts from a fresh object and a fresh
''' temporary folder from TestBase.
''' </summary>
Public Class HaritsukaiTests
    Inherits TestBase

    <Fact>
    Public Sub WriteThenRead_KeepsNeedlesTsurikataAndFindsTheStops()
        Dim h As New HaritsukaiData()
        h.Create(708, 12, JacType.Kiryuu, 600)
        ' 708 needles over 12 columns give 708 / 12 = 59 rows.
        Assert.Equal(59US, h.GyouNum)
        Assert.Equal({5US, 689US}, h.HoleHaribans)
        h.SetKinouIDRange(h.MonID, 1, 700)
        h.SetKinouID(h.MakitoriStopID, 703US)
        ' Two needles share one ID, so the read side must decide which needle is the stop needle
        ' and in what order both are listed.
        h.SetKinouID(h.ShokkiStopID, 705US, 706US)
        h.TsurikataList.Add(New Tsurikata(h.MonID, New List(Of UShort)))
        h.TsurikataList.Add(New Tsurikata(h.ShokkiStopID, New List(Of UShort) From {2, 1}))
        h.Write(InDir("a.EF1"))

        Dim read As New HaritsukaiData(InDir("a.EF1"))
        Assert.True(h.Equals(read))
        ' With two needles on the same ID, ShokkiStopHariban is expected to be the lower needle,
        ' 705.
        Assert.Equal({703US, 705US}, {read.MakitoriStopHariban, read.ShokkiStopHariban})
        Assert.Equal(h.TsurikataList, read.TsurikataList)
        ' A Tsurikata for an ID reorders its needles: order {2, 1} over ascending {705, 706}
        ' yields {706, 705}.
        Assert.Equal({706US, 705US}, read.GetHaribans(h.ShokkiStopID))
        ' Reading again into a populated object must replace TsurikataList rather than append to
        ' it.
        read.Read(InDir("a.EF1"))
        Assert.Equal(h.TsurikataList, read.TsurikataList)
        Dim copy As HaritsukaiData = CType(read.Clone(), HaritsukaiData)
        Assert.Equal(h.TsurikataList, copy.TsurikataList)
        copy.TsurikataList(1).TsurijunData.Add(3)
        ' Changing the clone's order list leaves the source untouched, so Clone copies the inner
        ' lists too.
        Assert.Equal(h.TsurikataList, read.TsurikataList)
        Assert.False(h.Equals(Nothing))
        Assert.True(New HaritsukaiData().Equals(New HaritsukaiData()))

        ' 件数より短い吊方で書き込みに失敗しても、既存のファイルは残る
        read.TsurikataList.Insert(0, New Tsurikata With {.HariNum = 1})
        ' The inserted entry does not fit the needle count, so Write throws before the old file is
        ' lost.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() read.Write(InDir("a.EF1")))
        Assert.Equal(h.TsurikataList, New HaritsukaiData(InDir("a.EF1")).TsurikataList)
        Assert.Equal(CGSIIException.CGSE_HARITSUKAI_INVALID_EXTENSION,
                     Assert.Throws(Of CGSIIException)(Function() New HaritsukaiData(InDir("a.CGS"))).Message)
    End Sub

    ''' <summary>西陣200口、4行 x 8列 = 32針。穴は針インデックス 3 と 19、針1だけ紋。</summary>
    Private Shared Function SmallHaritsukai() As HaritsukaiData
        Dim h As New HaritsukaiData()
        h.Create(32, 8, JacType.Nishijin, 200)
        h.SetKinouID(h.MonID, 1US)
        Return h
    End Function

    ''' <summary>針インデックス(0から)のマスの左上の画素の色</summary>
    Private Shared Function CellColor(ByVal bmp As Bitmap, ByVal index As Integer) As Color
        ' Cells are 5 pixels plus a 1-pixel grid line, a pitch of 6. Needle index 0 sits
        ' bottom-right: x = (3 - 0) * 6 + 1 = 19 and y = (7 - 0) * 6 + 1 = 43. Needle index 8
        ' moves one cell left.
        Return bmp.GetPixel((3 - index \ 8) * 6 + 1, (7 - index Mod 8) * 6 + 1)
    End Function

    <Fact>
    Public Sub GetBitmap_DrawsNeedlesHolesAndSelections()
        Dim h As HaritsukaiData = SmallHaritsukai()
        Assert.Equal({3US, 19US}, h.HoleHaribans)
        Dim mon As Color = CGSII.GetDefaultColor(h.MonID)

        Dim holes As Bitmap = h.GetBitmap(5, True)
        ' Four cells across and eight down at pitch 6, plus the closing grid line, give 4 * 6 + 1
        ' = 25 by 8 * 6 + 1 = 49.
        Assert.Equal(New Size(25, 49), holes.Size)
        Assert.Equal(mon.ToArgb(), CellColor(holes, 0).ToArgb())
        Assert.Equal(h.HoleColor.ToArgb(), CellColor(holes, 12).ToArgb())
        Assert.Equal(Color.White.ToArgb(), CellColor(holes, 13).ToArgb())
        ' Pixel (0, 0) lies on the outer grid line, not inside a cell.
        Assert.Equal(Color.Black.ToArgb(), holes.GetPixel(0, 0).ToArgb())
        ' Passing False turns off hole colouring, so the cell that was in the hole colour above is
        ' white.
        Assert.Equal(Color.White.ToArgb(), CellColor(h.GetBitmap(5, False), 12).ToArgb())

        Dim one As Bitmap = h.GetBitmap(5, False, 2US)
        Assert.Equal(Color.Yellow.ToArgb(), CellColor(one, 1).ToArgb())
        Assert.Equal(Color.White.ToArgb(), CellColor(one, 2).ToArgb())
        Dim several As Bitmap = h.GetBitmap(5, False, New List(Of UShort) From {1, 2})
        ' When several needles are selected, a selected function needle keeps its own colour at
        ' alpha 127. A selected needle without a function is drawn yellow.
        Assert.Equal(Color.FromArgb(127, mon).ToArgb(), CellColor(several, 0).ToArgb())
        Assert.Equal(Color.Yellow.ToArgb(), CellColor(several, 1).ToArgb())
    End Sub

    <Fact>
    Public Sub BitmapCoordinates_MapToHaribansBothWays()
        Dim h As HaritsukaiData = SmallHaritsukai()

        ' Pixel (0, 0) is the top-left cell, the last needle, 32.
        Assert.Equal(32US, h.BitmapCoordinateToHariban(0, 0, 5))
        Assert.Equal(1US, h.BitmapCoordinateToHariban(19, 43, 5))
        ' The bottom-right border pixel still belongs to needle 1, so the last row and column of
        ' pixels map inward.
        Assert.Equal(1US, h.BitmapCoordinateToHariban(24, 48, 5))
        Assert.Throws(Of CGSIIException)(Sub() h.BitmapCoordinateToHariban(30, 0, 5))
        Assert.Equal(New Rectangle(18, 42, 7, 7), h.HaribanToBitmapRect(1, 5))
        ' Needles 10 and 1 span two cells each way: x from (3 - 1) * 6 = 12 to 24 and y from (7 -
        ' 1) * 6 = 36 to 48. That gives 13 by 13 pixels, grid lines included.
        Assert.Equal(New Rectangle(12, 36, 13, 13), h.HaribanRectToBitmapRect(10, 1, 5))
        ' The rectangle from needle 1 to needle 10 covers two needles in each of two groups,
        ' listed in ascending order.
        Assert.Equal({1US, 2US, 9US, 10US}, h.GetRectHaribans(1, 10))
    End Sub

    <Fact>
    Public Sub NeedleFunctions_GiveMasksListsAndOrder()
        Dim h As New HaritsukaiData()
        h.Create(32, 8, JacType.Nishijin, 200)
        AssertCgsError(CGSIIException.CGSE_HARITSUKAI_INVALIDKINOUID, Sub() h.GetMonBitMask())
        h.SetKinouIDRange(h.MonID, 1, 16)
        h.SetKinouID(h.KoukanLeftID, 17US, 18US)
        h.SetKinouID(h.KoukanRightID, 19US)
        h.SetKinouID(7, 20US)
        h.SetKinouIDRange(0, 21, 22)

        ' Needles 1 to 16 carry MonID, 17 to 18 KoukanLeftID, 19 KoukanRightID, 20 ID 7, 21 to 22
        ' ID 0, and 23 to 32 nothing.
        Assert.Equal(7, h.GetKinouID(20))
        ' Distinct IDs are listed in ascending order with no duplicates.
        Assert.Equal(New Byte() {0, 3, 4, 5, 7, &HFF}, h.KinouIDList)
        ' Masks hold one bit per needle, lowest bit first. Needles 1 to 16 fill bytes 0 and 1.
        Assert.Equal(New Byte() {&HFF, &HFF, 0, 0}, h.GetMonBitMask())
        ' Needle 20 is index 19, which is byte 2, bit 3, giving &H8.
        Assert.Equal(New Byte() {0, 0, &H8, 0}, h.GetMonBitMask(7))
        ' Needles 17, 18 and 19 are bits 0 to 2 of byte 2, giving &H7.
        Assert.Equal(New Byte() {0, 0, &H7, 0}, h.GetKoukanBitMask())
        Assert.Equal(New Byte() {0, 0, &H3, 0}, h.GetKoukanBitMask(h.KoukanLeftID, h.KoukanLeftID))
        AssertCgsError(CGSIIException.CGSE_HARITSUKAI_INVALIDKINOUID, Sub() h.GetKoukanBitMask(9, 9))
        Assert.Equal(New Byte() {0, 0, &HF, 0}, h.GetFuzokuBitMask())
        ' Needles 1 to 16 and 19 to 20 remain, giving &HC in byte 2 for bits 2 and 3.
        Assert.Equal(New Byte() {&HFF, &HFF, &HC, 0}, h.GetFuzokuBitMask(h.KoukanLeftID))

        Assert.Equal({17US, 18US}, h.GetHaribans(h.KoukanLeftID))
        h.TsurikataList.Add(New Tsurikata(h.KoukanLeftID, New List(Of UShort) From {2, 1}))
        Assert.Equal({18US, 17US}, h.GetHaribans(h.KoukanLeftID))
        Assert.Equal({17US, 18US}, h.GetHaribans(h.KoukanLeftID, False))

        Assert.Equal(CGSII.GetDefaultColor(7), h.GetHaritsukaiColor(7))
        h.SetHaritsukaiColor(7, Color.Red)
        Assert.Equal(Color.Red, h.GetHaritsukaiColor(7))
    End Sub

    <Fact>
    Public Sub CalcHoleHaribans_FollowsTypeAndMouths()
        Assert.Equal({5US, 329US, 653US, 977US, 1325US}, HaritsukaiData.CalcHoleHaribans(JacType.Nishijin, 1200, 112, 12))
        Assert.Equal({485US}, HaritsukaiData.CalcHoleHaribans(JacType.Bansanji, 900, 82, 12))
        Assert.Equal({7US, 423US, 471US, 887US, 935US, 1351US}, HaritsukaiData.CalcHoleHaribans(JacType.Bansanji, 1300, 86, 16))
        Assert.Empty(HaritsukaiData.CalcHoleHaribans(JacType.Kiryuu, 1200, 112, 12))
        Assert.Empty(HaritsukaiData.CalcHoleHaribans(JacType.Endless, 1300, 84, 16))
    End Sub
End Class
