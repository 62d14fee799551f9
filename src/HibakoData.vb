Imports System.IO

''' <summary>
''' 杼箱データ
''' </summary>
Public Class HibakoData

#Region "プロパティ"
    ''' <summary>
    ''' 初期設定タイプ
    ''' </summary>
    Public Property SyokkiType As Byte = 255
    ''' <summary>
    ''' 交換タイプ
    ''' </summary>
    Public Property KoukanType As KoukanType
    ''' <summary>
    ''' 左杼箱数
    ''' </summary>
    Public Property LeftHibakoNum As Byte
    ''' <summary>
    ''' 右杼箱数
    ''' </summary>
    Public Property RightHibakoNum As Byte
    ''' <summary>
    ''' 左杼箱杼数
    ''' </summary>
    Public Property LeftHariNum As Byte
    ''' <summary>
    ''' 右杼箱杼数
    ''' </summary>
    Public Property RightHariNum As Byte
    ''' <summary>
    ''' 白杼の段数
    ''' </summary>
    Public Property HakuNum As HakuNum
    ''' <summary>
    ''' 左杼箱杼番
    ''' </summary>
    Public Property LeftHaribans As New List(Of UInt16)
    ''' <summary>
    ''' 右杼箱杼番
    ''' </summary>
    Public Property RightHaribans As New List(Of UInt16)
    ''' <summary>
    ''' 初期停止針の位置
    ''' </summary>
    Public Property SyokkiStopNum As UInt16 = 0
    ''' <summary>
    ''' 巻取停止針の位置
    ''' </summary>
    Public Property MakitoriStopNum As UInt16 = 0
    ''' <summary>
    ''' 白杼杼番
    ''' </summary>
    Public Property HakubariHariban As UInt16 = 0
    ''' <summary>
    ''' 白杼紫改杼当り杼番
    ''' </summary>
    Public Property ShirobariHariban As UInt16 = 0
    ''' <summary>
    ''' 白杼赤改杼当り杼番
    ''' </summary>
    Public Property AkabariHariban As UInt16 = 0
    ''' <summary>
    ''' 左杼箱データ
    ''' </summary>
    Public Property LeftHibakoDatas As New List(Of List(Of Boolean))
    ''' <summary>
    ''' 右杼箱データ
    ''' </summary>
    Public Property RightHibakoDatas As New List(Of List(Of Boolean))
    ''' <summary>
    ''' ファイルパス
    ''' </summary>
    Public Property FilePath() As String
        Get
            Return _filePath
        End Get
        Private Set(ByVal value As String)
            _filePath = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' デフォルトコンストラクタ
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' 杼箱ファイルから読み込むコンストラクタ
    ''' </summary>
    ''' <param name="filePath">杼箱ファイルパス</param>
    Public Sub New(ByVal filePath As String)
        ' Goes through the public Read, so the .CHG extension check and the remembered-folder
        ' setting both apply here as well.
        Read(filePath)
    End Sub

    ''' <summary>
    ''' 杼箱の数から新規作成するコンストラクタ
    ''' </summary>
    ''' <param name="hakuNum">白杼の段数</param>
    Public Sub New(ByVal koukanType As KoukanType, ByVal leftHibakoNum As Byte, ByVal rightHibakoNum As Byte, ByVal leftHariNum As Byte, ByVal rightHariNum As Byte, Optional ByVal hakuNum As HakuNum = CGSIIUtil.HakuNum.UnUsed)
        ' Builds an all-zero object ready for Write. Each side gets HariNum shuttle numbers of
        ' 0 and HibakoNum rows of HariNum False flags. A count of 0 makes the loop bound -1
        ' and leaves that list empty, and Write rejects an empty LeftHibakoDatas.
        Me.KoukanType = koukanType
        Me.LeftHibakoNum = leftHibakoNum
        Me.RightHibakoNum = rightHibakoNum
        Me.LeftHariNum = leftHariNum
        Me.RightHariNum = rightHariNum
        Me.HakuNum = hakuNum

        '杼箱杼番を初期化
        For i As Integer = 0 To leftHariNum - 1
            LeftHaribans.Add(0)
        Next
        For i As Integer = 0 To rightHariNum - 1
            RightHaribans.Add(0)
        Next

        '杼箱データを初期化(0で埋める)
        For i As Integer = 0 To leftHibakoNum - 1
            ' One row per box with one flag per shuttle, the same shape Write expects.
            Dim hibakoData As New List(Of Boolean)
            For j As Integer = 0 To leftHariNum - 1
                hibakoData.Add(False)
            Next
            LeftHibakoDatas.Add(hibakoData)
        Next
        For i As Integer = 0 To rightHibakoNum - 1
            Dim hibakoData As New List(Of Boolean)
            For j As Integer = 0 To rightHariNum - 1
                hibakoData.Add(False)
            Next
            RightHibakoDatas.Add(hibakoData)
        Next
    End Sub

#Region "ファイル入出力"
    ''' <summary>
    ''' 杼箱ファイルから読み込む
    ''' </summary>
    ''' <param name="filePath">杼箱ファイルパス</param>
    Public Sub Read(ByVal filePath As String)
        '拡張子チェック
        If filePath.Substring(filePath.Length - 4, 4).ToUpper <> ".CHG" Then
            Throw New CGSIIException(CGSIIException.CGSE_HIBAKO_INVALID_EXTENSION)
        End If

        ' Set before the private Read, which opens whatever FilePath holds. If reading fails,
        ' it still points at the rejected file.
        Me.FilePath = filePath

        Read()

        ' When the setting is on, the part before the last backslash is remembered. A path
        ' with no backslash names no folder, and the one already remembered is kept.
        If CGSIISettings.LastHibakoDirPathMode(True) Then
            Dim delimiterInd As Integer = filePath.LastIndexOf("\")
            If delimiterInd >= 0 Then CGSIISettings.HibakoDirPath(True) = filePath.Substring(0, delimiterInd)
        End If
    End Sub

    ''' <summary>
    ''' Layout is 7 header bytes (setting type, exchange type, left and right box counts, left
    ''' and right shuttle counts, white-shuttle tier). Then come the shuttle numbers as UInt16,
    ''' left then right, and the two stop positions. After that come 0, 2 or 6 bytes of
    ''' white-shuttle numbers depending on the tier, and finally one byte per shuttle per box,
    ''' left boxes first. The lists are emptied first, so they hold only this file's values.
    ''' </summary>
    Private Sub Read()
        Using fs As FileStream = File.Open(FilePath, FileMode.Open, FileAccess.Read)
            LeftHaribans.Clear()
            RightHaribans.Clear()
            LeftHibakoDatas.Clear()
            RightHibakoDatas.Clear()

            ' ReadByte returns -1 at end of file. A header cut short fails when that value is
            ' stored in a Byte property, and is reported as a format error.
            Try
                '杼箱数などを読み込み
                SyokkiType = fs.ReadByte '初期設定タイプ
                ' Only 1 and 2 are recognised. Any other byte, including -1 at end of file,
                ' reads as UnDefined rather than failing.
                Select Case fs.ReadByte
                    Case 1 '交換タイプ
                        KoukanType = KoukanType.OneSide
                    Case 2
                        KoukanType = KoukanType.BothSide
                    Case Else
                        KoukanType = KoukanType.UnDefined
                End Select
                LeftHibakoNum = fs.ReadByte '杼箱数
                RightHibakoNum = fs.ReadByte
                LeftHariNum = fs.ReadByte '杼数
                RightHariNum = fs.ReadByte
                '白杼の段数
                Select Case fs.ReadByte
                    Case 1
                        HakuNum = HakuNum.IchidanHaku
                    Case 2
                        HakuNum = HakuNum.NidanHaku
                    Case Else
                        HakuNum = HakuNum.UnUsed
                End Select
            Catch ex As Exception
                Throw New CGSIIException(CGSIIException.CGSE_HIBAKO_FORMAT)
            End Try

            '読み込むバイト数を計算
            Dim byteNum As Integer = 2 * LeftHariNum + 2 * RightHariNum '杼番
            byteNum += 2 + 2 '針位置
            byteNum += CInt(LeftHibakoNum) * LeftHariNum
            byteNum += CInt(RightHibakoNum) * RightHariNum
            If HakuNum = HakuNum.IchidanHaku Then
                byteNum += 2
            ElseIf HakuNum = HakuNum.NidanHaku Then
                byteNum += 6
            End If

            'fsからbyte配列に読み込む
            Dim bytes(byteNum - 1) As Byte
            ' A short read is treated as a damaged file. Bytes beyond byteNum are never read
            ' or checked.
            If fs.Read(bytes, 0, byteNum) < byteNum Then
                Throw New CGSIIException(CGSIIException.CGSE_HIBAKO_FORMAT)
            End If

            '杼番を設定
            For i As Integer = 0 To LeftHariNum - 1
                ' BitConverter uses the machine's byte order, low byte first on Windows. Write
                ' uses it the same way, so the two stay consistent.
                LeftHaribans.Add(BitConverter.ToUInt16(bytes, 2 * i))
            Next

            Dim bytesInd As Integer = 2 * LeftHariNum '杼番読み込みが終わったインデックス+1

            For i As Integer = 0 To RightHariNum - 1
                RightHaribans.Add(BitConverter.ToUInt16(bytes, bytesInd + 2 * i))
            Next

            bytesInd += 2 * RightHariNum

            '初期停止針の位置
            SyokkiStopNum = BitConverter.ToUInt16(bytes, bytesInd)
            bytesInd += 2

            '巻取停止針の位置
            MakitoriStopNum = BitConverter.ToUInt16(bytes, bytesInd)
            bytesInd += 2

            '白杼杼番
            If HakuNum = HakuNum.IchidanHaku OrElse HakuNum = HakuNum.NidanHaku Then
                HakubariHariban = BitConverter.ToUInt16(bytes, bytesInd)
                bytesInd += 2
            End If

            If HakuNum = HakuNum.NidanHaku Then
                '紫改杼当り杼番
                ShirobariHariban = BitConverter.ToUInt16(bytes, bytesInd)
                bytesInd += 2

                '赤改杼当り杼番
                AkabariHariban = BitConverter.ToUInt16(bytes, bytesInd)
                bytesInd += 2
            End If

            '杼箱データを設定
            For i As Integer = 0 To LeftHibakoNum - 1
                Dim hibakoData As New List(Of Boolean)
                For j As Integer = 0 To LeftHariNum - 1
                    ' Any nonzero byte counts as set; Write stores only 0 or 1.
                    hibakoData.Add(bytes(bytesInd + j) > 0)
                Next
                LeftHibakoDatas.Add(hibakoData)
                bytesInd += LeftHariNum
            Next
            For i As Integer = 0 To RightHibakoNum - 1
                Dim hibakoData As New List(Of Boolean)
                For j As Integer = 0 To RightHariNum - 1
                    hibakoData.Add(bytes(bytesInd + j) > 0)
                Next
                RightHibakoDatas.Add(hibakoData)
                bytesInd += RightHariNum
            Next
        End Using
    End Sub

    ''' <summary>
    ''' 杼箱ファイルへ書き込み
    ''' </summary>
    ''' <param name="filePath">杼箱ファイルパス</param>
    Public Sub Write(ByVal filePath As String)
        ' Only the left side is checked, so even a one-sided loom needs at least one left box.
        If LeftHibakoDatas.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_HIBAKO_NULL)
        End If
        ' The bytes are built in memory and the file is replaced only once they are complete. An
        ' exception below, such as from a list shorter than its count, leaves the file as it was.
        Using fs As New MemoryStream
            Try
                'ファイルに書き込むbyte列の長さを算出
                If KoukanType = KoukanType.OneSide Then
                    RightHariNum = 0
                    RightHibakoNum = 0
                End If
                ' Example: 2 left boxes of 4 shuttles, one-sided, one white tier gives 7 + 8 +
                ' 4 + 2 + 8 = 29 bytes.
                Dim byteNum As Integer = 1 + 1 + 1 + 1 + 1 + 1 + 1 '設定タイプ、交換タイプ、左杼箱数、右杼箱数、左杼数、右杼数、白杼の段数
                byteNum += 2 * LeftHariNum + 2 * RightHariNum '杼番
                byteNum += 2 + 2 '針位置
                byteNum += CInt(LeftHibakoNum) * LeftHariNum
                byteNum += CInt(RightHibakoNum) * RightHariNum
                If HakuNum = HakuNum.IchidanHaku Then
                    byteNum += 2
                ElseIf HakuNum = HakuNum.NidanHaku Then
                    byteNum += 6
                End If

                Dim bytes(byteNum - 1) As Byte
                Dim byteTemp As Byte()

                'byte配列にデータを代入

                bytes(0) = SyokkiType
                ' Enum values are stored as their numeric byte. Read maps only 1 and 2 back
                ' for both this field and the tier.
                bytes(1) = KoukanType
                bytes(2) = LeftHibakoNum
                bytes(3) = RightHibakoNum
                bytes(4) = LeftHariNum
                bytes(5) = RightHariNum
                bytes(6) = HakuNum

                Dim bytesInd As Integer = 7 '現在代入すべきインデックス

                '杼番
                For i As Integer = 0 To LeftHariNum - 1
                    ' LeftHaribans must hold at least LeftHariNum entries; any extra entries
                    ' are not written.
                    byteTemp = BitConverter.GetBytes(LeftHaribans(i))
                    bytes(bytesInd + i * 2) = byteTemp(0)
                    bytes(bytesInd + i * 2 + 1) = byteTemp(1)
                Next
                bytesInd += 2 * LeftHariNum
                For i As Integer = 0 To RightHariNum - 1
                    byteTemp = BitConverter.GetBytes(RightHaribans(i))
                    bytes(bytesInd + i * 2) = byteTemp(0)
                    bytes(bytesInd + i * 2 + 1) = byteTemp(1)
                Next
                bytesInd += 2 * RightHariNum

                '針位置
                byteTemp = BitConverter.GetBytes(SyokkiStopNum)
                bytes(bytesInd) = byteTemp(0)
                bytes(bytesInd + 1) = byteTemp(1)
                bytesInd += 2
                byteTemp = BitConverter.GetBytes(MakitoriStopNum)
                bytes(bytesInd) = byteTemp(0)
                bytes(bytesInd + 1) = byteTemp(1)
                bytesInd += 2

                '白杼杼番
                If HakuNum = HakuNum.IchidanHaku OrElse HakuNum = HakuNum.NidanHaku Then
                    byteTemp = BitConverter.GetBytes(HakubariHariban)
                    bytes(bytesInd) = byteTemp(0)
                    bytes(bytesInd + 1) = byteTemp(1)
                    bytesInd += 2

                End If
                If HakuNum = HakuNum.NidanHaku Then
                    byteTemp = BitConverter.GetBytes(ShirobariHariban)
                    bytes(bytesInd) = byteTemp(0)
                    bytes(bytesInd + 1) = byteTemp(1)
                    bytesInd += 2

                    byteTemp = BitConverter.GetBytes(AkabariHariban)
                    bytes(bytesInd) = byteTemp(0)
                    bytes(bytesInd + 1) = byteTemp(1)
                    bytesInd += 2
                End If

                '杼箱データ
                For i As Integer = 0 To LeftHibakoNum - 1
                    For j As Integer = 0 To LeftHariNum - 1
                        bytes(bytesInd + j) = If(LeftHibakoDatas(i)(j), 1, 0)
                    Next
                    bytesInd += LeftHariNum
                Next
                For i As Integer = 0 To RightHibakoNum - 1
                    For j As Integer = 0 To RightHariNum - 1
                        bytes(bytesInd + j) = If(RightHibakoDatas(i)(j), 1, 0)
                    Next
                    bytesInd += RightHariNum
                Next

                fs.Write(bytes, 0, byteNum)
                File.WriteAllBytes(filePath, fs.ToArray())

                ' Recorded only after the whole file has been written.
                Me.FilePath = filePath
            Catch ex As Exception
                Throw ex
            End Try
        End Using
    End Sub
#End Region

#Region "メンバ変数"
    Dim _filePath As String
#End Region
End Class
