' Keeps a grid of per-needle function bytes (HariKinouData) together with its size, hole positions
' and Tsurikata records, and turns it into a binary file, a bitmap and per-function bit masks.
' Read fills the fields from a 30-byte header, then HariNum function bytes, then Tsurikata records
' up to end of file, and Write emits the same layout in the same order. Setting HariNum or HoleNum
' rebuilds the function array or the hole list, so those setters must run before the entries they
' size are filled, as Read, Create and Clone do. The grid is GyouNum columns by RetsuNum rows,
' with needle 1 in the bottom-right cell, and GetBitmap, BitmapCoordinateToHariban,
' HaribanToBitmapRect and GetRectHaribans share that mapping.
Imports System.Runtime.InteropServices

''' <summary>
''' 針使いデータを扱うクラスです。
''' </summary>
Public Class HaritsukaiData
    Implements ICloneable

#Region "Public Property"

    ''' <summary>
    ''' Stored at file offset 0. It is also the length of _hariKinouData once the setter has run.
    ''' </summary>
    Private _hariNum As UInt16
    ''' <summary>
    ''' 針数を取得または設定します。
    ''' </summary>
    Public Property HariNum() As UInt16
        Get
            Return _hariNum
        End Get
        Set(ByVal value As UInt16)
            _hariNum = value

            ' Any existing function bytes are discarded on every set, even when the value does not
            ' change, so HariNum must be assigned before the array is filled. For a value of 0,
            ' _hariNum - 1 evaluates as Integer -1 and the array becomes empty.
            ReDim _hariKinouData(_hariNum - 1)
            For i As Integer = 0 To _hariNum - 1
                ' Every needle starts as &HFF. GetBitmap checks for this value before it draws
                ' holes, and GetFuzokuBitMask leaves it out of the mask.
                _hariKinouData(i) = &HFFS
            Next
        End Set
    End Property

    ''' <summary>
    ''' SplitNum, DotSize, SplitWdith, MaxX and MaxY are only stored here. They are carried through
    ''' Read, Write, Clone and Equals at header offsets 2, 4, 8, 10 and 12.
    ''' </summary>
    Private _SplitNum As UInt16
    Public Property SplitNum() As UInt16
        Get
            Return _SplitNum
        End Get
        Set(ByVal value As UInt16)
            _SplitNum = value
        End Set
    End Property

    Private _DotSize As UInt16
    Public Property DotSize() As UInt16
        Get
            Return _DotSize
        End Get
        Set(ByVal value As UInt16)
            _DotSize = value
        End Set
    End Property

    ''' <summary>
    ''' This value is not in the file. Read and Create derive it as HariNum \ RetsuNum, and it sets
    ''' how many columns GetBitmap draws.
    ''' </summary>
    Private _GyouNum As UInt16
    ''' <summary>
    ''' 行数を取得または設定します。
    ''' </summary>
    Public Property GyouNum() As UInt16
        Get
            Return _GyouNum
        End Get
        Set(ByVal value As UInt16)
            _GyouNum = value
        End Set
    End Property

    ''' <summary>
    ''' Stored at offset 6. It is the row count of the grid and the divisor in every needle-to-cell
    ''' conversion, so a value of 0 makes Read and Create throw DivideByZeroException.
    ''' </summary>
    Private _RetsuNum As UInt16
    ''' <summary>
    ''' 列数を取得または設定します。
    ''' </summary>
    Public Property RetsuNum() As UInt16
        Get
            Return _RetsuNum
        End Get
        Set(ByVal value As UInt16)
            _RetsuNum = value
        End Set
    End Property

    Private _SplitWdith As UInt16
    Public Property SplitWdith() As UInt16
        Get
            Return _SplitWdith
        End Get
        Set(ByVal value As UInt16)
            _SplitWdith = value
        End Set
    End Property

    Private _MaxX As UInt16
    Public Property MaxX() As UInt16
        Get
            Return _MaxX
        End Get
        Set(ByVal value As UInt16)
            _MaxX = value
        End Set
    End Property

    Private _MaxY As UInt16
    Public Property MaxY() As UInt16
        Get
            Return _MaxY
        End Get
        Set(ByVal value As UInt16)
            _MaxY = value
        End Set
    End Property

    ''' <summary>
    ''' Only the value's low two bits fit in byte 14 of the file (the top two bits), so only values
    ''' 0 to 3 survive a Write and Read.
    ''' </summary>
    Private _JacType As JacType
    ''' <summary>
    ''' 振り動作の種類を取得または設定します。
    ''' </summary>
    Public Property JacType() As JacType
        Get
            Return _JacType
        End Get
        Set(ByVal value As JacType)
            _JacType = value
        End Set
    End Property

    ''' <summary>
    ''' The file stores KuchiNum \ 100 in six bits. Write truncates any remainder, so 1250 reads
    ''' back as 1200, and values of 6400 or more read back as 0.
    ''' </summary>
    Private _KuchiNum As UInt16
    ''' <summary>
    ''' 口数を取得または設定します。
    ''' </summary>
    Public Property KuchiNum() As UInt16
        Get
            Return _KuchiNum
        End Get
        Set(ByVal value As UInt16)
            _KuchiNum = value
        End Set
    End Property

    ''' <summary>
    ''' 穴数を取得または設定します。
    ''' </summary>
    Private _holeNum As UInt16
    ''' <summary>
    ''' The file has room for six hole entries at offsets 18 to 29, but HoleNum itself is stored
    ''' unchanged at offset 16.
    ''' </summary>
    Public Property HoleNum() As UInt16
        Get
            Return _holeNum
        End Get
        Set(ByVal value As UInt16)
            _holeNum = value

            ' The argument here is only the list's capacity. The loop below supplies the HoleNum
            ' zero entries that Read and Clone later overwrite by index.
            HoleHaribans = New List(Of UInt16)(_holeNum)
            For i As Integer = 0 To _holeNum - 1
                HoleHaribans.Add(0)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Each entry is the 0-based index of the lower corner of a 2x2 block. For an entry h,
    ''' GetBitmap paints cells h, h + 1, h + RetsuNum and h + RetsuNum + 1, and an entry of 0 is
    ''' never drawn.
    ''' </summary>
    Private _HoleHaribans As New List(Of UInt16)
    ''' <summary>
    ''' 穴針番を取得または設定します。
    ''' </summary>
    Public Property HoleHaribans() As List(Of UInt16)
        Get
            Return _HoleHaribans
        End Get
        Set(ByVal value As List(Of UInt16))
            _HoleHaribans = value
        End Set
    End Property

    Private _kinouIDList As New List(Of Byte)
    ''' <summary>
    ''' 使用されている機能番号のList(Of Byte)を取得します。
    ''' </summary>
    Public Property KinouIDList() As List(Of Byte)
        Get
            ' The list is rebuilt from _hariKinouData on each read, and the same list object is
            ' returned every time. A caller that kept an earlier result will see it change on the
            ' next read.
            _kinouIDList.Clear()
            For i As Integer = 0 To HariNum - 1
                If _kinouIDList.IndexOf(_hariKinouData(i)) = -1 Then
                    _kinouIDList.Add(_hariKinouData(i))
                End If
            Next

            ' For example, function bytes {3, 255, 1, 3} give {1, 3, 255}: each value appears
            ' once, in ascending order.
            _kinouIDList.Sort()
            Return _kinouIDList
        End Get
        Private Set(ByVal value As List(Of Byte))
            _kinouIDList = value
        End Set
    End Property

    ''' <summary>
    ''' 各針の機能データを取得します。
    ''' </summary>
    Public Property HariKinouData() As Byte()
        Get
            ' This returns the live array rather than a copy, so writes through it change this
            ' object, and Equals and the bit-mask methods see those changes.
            Return _hariKinouData
        End Get
        Private Set(ByVal value As Byte())
            _hariKinouData = value
        End Set
    End Property
    Private _hariKinouData As Byte() = {}

    Private _filePath As String
    ''' <summary>
    ''' 読み込み中の針使いファイルのパスを取得します。
    ''' </summary>
    Public Property FilePath() As String
        Get
            Return _filePath
        End Get
        Private Set(ByVal value As String)
            _filePath = value
        End Set
    End Property

    ''' <summary>
    ''' The value is set only in Read, as the 1-based position of the first needle whose byte equals
    ''' MakitoriStopID. SetKinouID does not update it, and if the file has no such needle the
    ''' previous value, 0 for a new object, remains.
    ''' </summary>
    Private _makitoriStopHariban As UInt16
    ''' <summary>
    ''' 巻取停止点の針番を取得します。
    ''' </summary>
    Public Property MakitoriStopHariban() As UInt16
        Get
            Return _makitoriStopHariban
        End Get
        Private Set(ByVal value As UInt16)
            _makitoriStopHariban = value
        End Set
    End Property

    ''' <summary>
    ''' Set the same way as MakitoriStopHariban, from the first needle whose byte equals
    ''' ShokkiStopID.
    ''' </summary>
    Private _shokkiStopHariban As UInt16
    ''' <summary>
    ''' 織機停止点の針番を取得します。
    ''' </summary>
    Public Property ShokkiStopHariban() As UInt16
        Get
            Return _shokkiStopHariban
        End Get
        Private Set(ByVal value As UInt16)
            _shokkiStopHariban = value
        End Set
    End Property

    ''' <summary>
    ''' Read compares each function byte with this value. It therefore has to be set before Read
    ''' runs, which is why Init sets it before the constructor reads a file.
    ''' </summary>
    Private _MakitoriStopID As Byte
    ''' <summary>
    ''' 巻き取り停止点の機能番号を保持します。
    ''' </summary>
    Public Property MakitoriStopID() As Byte
        Get
            Return _MakitoriStopID
        End Get
        Set(ByVal value As Byte)
            _MakitoriStopID = value
        End Set
    End Property

    Private _ShokkiStopID As Byte
    ''' <summary>
    ''' 織機停止点の機能番号を保持します。
    ''' </summary>
    Public Property ShokkiStopID() As Byte
        Get
            Return _ShokkiStopID
        End Get
        Set(ByVal value As Byte)
            _ShokkiStopID = value
        End Set
    End Property

    ''' <summary>
    ''' GetMonBitMask() and GetFuzokuBitMask() take this value as the function that separates Mon
    ''' needles from all the others.
    ''' </summary>
    Private _MonID As Byte
    ''' <summary>
    ''' 紋の機能番号を保持します。
    ''' </summary>
    Public Property MonID() As Byte
        Get
            Return _MonID
        End Get
        Set(ByVal value As Byte)
            _MonID = value
        End Set
    End Property

    Private _KoukanRightID As Byte
    ''' <summary>
    ''' 交互織りの機能番号を保持します。
    ''' </summary>
    Public Property KoukanRightID() As Byte
        Get
            Return _KoukanRightID
        End Get
        Set(ByVal value As Byte)
            _KoukanRightID = value
        End Set
    End Property

    Private _KoukanLeftID As Byte
    ''' <summary>
    ''' 交互織りの機能番号を保持します。
    ''' </summary>
    Public Property KoukanLeftID() As Byte
        Get
            Return _KoukanLeftID
        End Get
        Set(ByVal value As Byte)
            _KoukanLeftID = value
        End Set
    End Property

    Private _BoutouID As Byte
    ''' <summary>
    ''' 棒頭の機能番号を保持します。
    ''' </summary>
    Public Property BoutouID() As Byte
        Get
            Return _BoutouID
        End Get
        Set(ByVal value As Byte)
            _BoutouID = value
        End Set
    End Property

    Private _FumiseID As Byte
    ''' <summary>
    ''' 踏ませの機能番号を保持します。
    ''' </summary>
    Public Property FumiseID() As Byte
        Get
            Return _FumiseID
        End Get
        Set(ByVal value As Byte)
            _FumiseID = value
        End Set
    End Property

    ''' <summary>
    ''' 吊方を表すTsurikataのListを取得または設定します。
    ''' </summary>
    Public Property TsurikataList() As List(Of Tsurikata)
        Set(ByVal value As List(Of Tsurikata))
            _TsurikataList = value
        End Set
        Get
            Return _TsurikataList
        End Get
    End Property
    ''' <summary>
    ''' Each Tsurikata holds one function ID and an ordering of that function's needles. GetHaribans
    ''' uses the first record with a matching KinouID, and Clone copies the list item by item
    ''' through Tsurikata.Clone.
    ''' </summary>
    Private _TsurikataList As New List(Of Tsurikata)

    ''' <summary>
    ''' 穴数の色を取得または設定します。
    ''' </summary>
    Public Property HoleColor() As Color = Color.FromArgb(255, 64, 64, 64)


#End Region

#Region "Public Method"

    ''' <summary>
    ''' There is one entry for every possible Byte function value (0 to 255), so any byte from
    ''' _hariKinouData can index it directly.
    ''' </summary>
    Private _haritsukaiColor(255) As Color

    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal filePath As String)
        ' This checks the three characters that come just before the last character, so "a.EF2"
        ' passes and "a.EF" does not. A path shorter than four characters makes Substring throw
        ' ArgumentOutOfRangeException before the check is made.
        If Not filePath.Substring(filePath.Length - 4, 3).ToUpper = ".EF" Then
            Throw New CGSIIException(CGSIIException.CGSE_HARITSUKAI_INVALID_EXTENSION)
        End If
        ' Init runs first, so the stop and Mon IDs are set before Read searches the function bytes
        ' for them.
        Init()

        Read(filePath)
    End Sub

    ''' <summary>
    ''' コンストラクタから呼ばれる初期化用関数です。
    ''' </summary>
    Private Sub Init()
        '一応MakiCGSIIと同じ機能番号に設定しておく
        MakitoriStopID = 1
        ' BoutouID and FumiseID are not set here and stay 0.
        ShokkiStopID = 2
        MonID = 3
        KoukanLeftID = 4
        KoukanRightID = 5

        For i As Integer = 0 To 255
            ' Each ID starts with the color that CGSII.GetDefaultColor gives. SetHaritsukaiColor
            ' can replace it later.
            _haritsukaiColor(i) = CGSII.GetDefaultColor(i)
        Next
    End Sub

    ''' <summary>
    ''' 針使いデータを新規作成します。
    ''' </summary>
    Public Sub Create(ByVal hariNum As UInt16, ByVal retsuNum As UInt16, ByVal jacType As JacType, ByVal kuchiNum As UInt16)
        ' Setting HariNum resets every function byte to &HFF, so Create always produces a blank
        ' grid.
        Me.HariNum = hariNum
        Me.RetsuNum = retsuNum
        ' Integer division: with 400 needles and 8 rows this gives 50 columns, and any remainder
        ' is dropped.
        Me.GyouNum = hariNum \ retsuNum
        Me.KuchiNum = kuchiNum
        Me.JacType = jacType

        ' For example, Nishijin with kuchiNum 400, 50 columns and 8 rows gives {3, 195, 387}.
        HoleHaribans = CalcHoleHaribans(jacType, kuchiNum, GyouNum, retsuNum)
        ' The field is set directly because the HoleNum setter would replace the list just
        ' computed with zeros.
        _holeNum = HoleHaribans.Count
    End Sub

    ''' <summary>
    ''' ファイルから針使いデータを読み込みます。
    ''' </summary>
    Private Sub Read()
        Try
            ' FilePath is already set by Read(filePath). If Open throws, the exception reaches the
            ' caller and FilePath still names the file that was attempted.
            Using file As IO.FileStream = IO.File.Open(FilePath, IO.FileMode.Open, IO.FileAccess.Read)
                Try
                    Dim buf(29) As Byte

                    ' BitConverter reads in the machine's byte order, little-endian on the usual
                    ' Windows platform, and Write uses the same order. Byte 15 is never read.
                    file.Read(buf, 0, 30)
                    ' This setter sizes _hariKinouData to HariNum and fills it with &HFF before
                    ' the bytes at offset 30 are read into it.
                    HariNum = BitConverter.ToUInt16(buf, 0)
                    SplitNum = BitConverter.ToUInt16(buf, 2)
                    DotSize = BitConverter.ToUInt16(buf, 4)
                    RetsuNum = BitConverter.ToUInt16(buf, 6)
                    ' RetsuNum has to be read first. A value of 0 throws DivideByZeroException
                    ' here.
                    GyouNum = HariNum \ RetsuNum
                    SplitWdith = BitConverter.ToUInt16(buf, 8)
                    MaxX = BitConverter.ToUInt16(buf, 10)
                    MaxY = BitConverter.ToUInt16(buf, 12)
                    ' For example, a byte 14 of &H4C gives KuchiNum (&H4C And &H3F) * 100 = 12 *
                    ' 100 = 1200, and the next line gives JacType &H4C >> 6 = 1.
                    KuchiNum = (buf(14) And &H3FS) * 100
                    JacType = CType((buf(14) And &HC0S) >> 6, JacType)
                    ' Setting HoleNum rebuilds HoleHaribans as HoleNum zeros, which the guarded
                    ' lines below then fill. Entries past the sixth stay 0 because the header has
                    ' no room for them.
                    HoleNum = BitConverter.ToUInt16(buf, 16)
                    If HoleNum > 0 Then HoleHaribans(0) = BitConverter.ToUInt16(buf, 18)
                    If HoleNum > 1 Then HoleHaribans(1) = BitConverter.ToUInt16(buf, 20)
                    If HoleNum > 2 Then HoleHaribans(2) = BitConverter.ToUInt16(buf, 22)
                    If HoleNum > 3 Then HoleHaribans(3) = BitConverter.ToUInt16(buf, 24)
                    If HoleNum > 4 Then HoleHaribans(4) = BitConverter.ToUInt16(buf, 26)
                    If HoleNum > 5 Then HoleHaribans(5) = BitConverter.ToUInt16(buf, 28)

                    ' If the file ends early, the needles not read keep their &HFF fill.
                    file.Read(_hariKinouData, 0, HariNum)

                    ' The IDs are Bytes, so IndexOf looks for an exact byte match. Adding 1 makes
                    ' the result a 1-based needle number.
                    Dim iMakitoriStopHariPos As Integer = Array.IndexOf(_hariKinouData, MakitoriStopID)
                    If iMakitoriStopHariPos >= 0 Then MakitoriStopHariban = iMakitoriStopHariPos + 1
                    Dim iShokkiStopHariPos As Integer = Array.IndexOf(_hariKinouData, ShokkiStopID)
                    If iShokkiStopHariPos >= 0 Then ShokkiStopHariban = iShokkiStopHariPos + 1


                    '吊方データ
                    TsurikataList.Clear()
                    Do While (file.Position < file.Length)
                        ' Each record is 1 byte of KinouID, a 2-byte count, and then that many
                        ' UInt16 values. Records repeat until the end of the file, and TsurikataList
                        ' holds only this file's records.
                        Dim tsurikata As New Tsurikata

                        tsurikata.KinouID = file.ReadByte()
                        file.Read(buf, 0, 2)
                        tsurikata.HariNum = BitConverter.ToUInt16(buf, 0)
                        ' At least 2 bytes are kept, so a record with a count of 0 still leaves
                        ' room for the next record's count.
                        ReDim buf(Math.Max(tsurikata.HariNum * 2, 2) - 1)
                        ' buf was 30 bytes for the header and is resized per record. It is always
                        ' large enough for 2 * HariNum bytes.
                        file.Read(buf, 0, tsurikata.HariNum * 2)

                        For i As Integer = 0 To tsurikata.HariNum - 1
                            tsurikata.TsurijunData.Add(BitConverter.ToUInt16(buf, i * 2))
                        Next

                        TsurikataList.Add(tsurikata)
                    Loop

                Catch ex As Exception
                    Throw ex
                End Try
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' 針使いファイルを読み込みます。
    ''' </summary>
    ''' <param name="filePath">読み込む針使いファイルのフルパス</param>
    Public Sub Read(ByVal filePath As String)
        ' FilePath is set before the read because Read() opens the file through this property.
        Me.FilePath = filePath
        Read()

        ' The directory is stored only after a read has succeeded, because an exception from
        ' Read() leaves this method before this point.
        If CGSIISettings.LastHaritsukaiDirPathMode(True) Then
            ' This stores the folder part of the path. A path with no backslash names no folder,
            ' and the one already stored is kept.
            Dim i As Integer = filePath.LastIndexOf("\")
            If i >= 0 Then CGSIISettings.HaritsukaiDirPath(True) = filePath.Substring(0, i)
        End If
    End Sub

    ''' <summary>
    ''' 針使いファイルへ書き込みます。
    ''' </summary>
    ''' <param name="filePath">書き込む針使いファイルのフルパス</param>
    Public Sub Write(ByVal filePath As String)
        ' The bytes are gathered in memory, so a failure part-way leaves an existing file as it was.
        Using file As New IO.MemoryStream
            Try
                ' This holds the 30-byte header plus one byte per needle. Bytes not assigned
                ' below, such as byte 15, are written as 0.
                Dim datas(30 + HariNum - 1) As Byte
                Dim tempBuf As Byte()

                tempBuf = BitConverter.GetBytes(HariNum)
                datas(0) = tempBuf(0)
                datas(1) = tempBuf(1)

                tempBuf = BitConverter.GetBytes(SplitNum)
                datas(2) = tempBuf(0)
                datas(3) = tempBuf(1)

                tempBuf = BitConverter.GetBytes(DotSize)
                datas(4) = tempBuf(0)
                datas(5) = tempBuf(1)

                tempBuf = BitConverter.GetBytes(RetsuNum)
                datas(6) = tempBuf(0)
                datas(7) = tempBuf(1)

                tempBuf = BitConverter.GetBytes(SplitWdith)
                datas(8) = tempBuf(0)
                datas(9) = tempBuf(1)

                tempBuf = BitConverter.GetBytes(MaxX)
                datas(10) = tempBuf(0)
                datas(11) = tempBuf(1)

                tempBuf = BitConverter.GetBytes(MaxY)
                datas(12) = tempBuf(0)
                datas(13) = tempBuf(1)

                ' 6400 is the first count whose hundreds (64) no longer fit in the six low bits.
                ' For example, KuchiNum 1200 with JacType 1 gives 12 + (1 << 6) = 76 (&H4C), which
                ' Read decodes back to 1200 and 1.
                If KuchiNum < 6400 Then
                    datas(14) = KuchiNum \ 100 + (CType(JacType, Byte) << 6)
                Else
                    ' Only the type bits are kept, so Read will give KuchiNum 0 for this file.
                    datas(14) = CType(JacType, Byte) << 6
                End If

                ' HoleNum is written as it is, even when it is above six. Only the first six
                ' entries have slots, and any unused slots are zero-filled.
                tempBuf = BitConverter.GetBytes(HoleNum)
                datas(16) = tempBuf(0)
                datas(17) = tempBuf(1)

                If HoleNum > 0 Then
                    tempBuf = BitConverter.GetBytes(HoleHaribans(0))
                    datas(18) = tempBuf(0)
                    datas(19) = tempBuf(1)
                Else
                    datas(18) = 0
                    datas(19) = 0
                End If

                If HoleNum > 1 Then
                    tempBuf = BitConverter.GetBytes(HoleHaribans(1))
                    datas(20) = tempBuf(0)
                    datas(21) = tempBuf(1)
                Else
                    datas(20) = 0
                    datas(21) = 0
                End If

                If HoleNum > 2 Then
                    tempBuf = BitConverter.GetBytes(HoleHaribans(2))
                    datas(22) = tempBuf(0)
                    datas(23) = tempBuf(1)
                Else
                    datas(22) = 0
                    datas(23) = 0
                End If

                If HoleNum > 3 Then
                    tempBuf = BitConverter.GetBytes(HoleHaribans(3))
                    datas(24) = tempBuf(0)
                    datas(25) = tempBuf(1)
                Else
                    datas(24) = 0
                    datas(25) = 0
                End If

                If HoleNum > 4 Then
                    tempBuf = BitConverter.GetBytes(HoleHaribans(4))
                    datas(26) = tempBuf(0)
                    datas(27) = tempBuf(1)
                Else
                    datas(26) = 0
                    datas(27) = 0
                End If

                If HoleNum > 5 Then
                    tempBuf = BitConverter.GetBytes(HoleHaribans(5))
                    datas(28) = tempBuf(0)
                    datas(29) = tempBuf(1)
                Else
                    datas(28) = 0
                    datas(29) = 0
                End If

                ' The function bytes go straight after the header at offset 30, in needle order,
                ' which is where Read expects them.
                _hariKinouData.CopyTo(datas, 30)

                file.Write(datas, 0, datas.Count)

                '吊方データ
                For Each tsurikata In TsurikataList
                    ' Each record takes 3 + 2n bytes: the KinouID byte, the UInt16 count, then n
                    ' UInt16 values. This is the layout that Read's loop parses.
                    ReDim datas(3 + tsurikata.HariNum * 2 - 1)
                    datas(0) = tsurikata.KinouID
                    tempBuf = BitConverter.GetBytes(tsurikata.HariNum)
                    datas(1) = tempBuf(0)
                    datas(2) = tempBuf(1)

                    For i As Integer = 0 To tsurikata.HariNum - 1
                        tempBuf = BitConverter.GetBytes(tsurikata.TsurijunData(i))
                        datas(3 + i * 2) = tempBuf(0)
                        datas(3 + i * 2 + 1) = tempBuf(1)
                    Next

                    file.Write(datas, 0, 3 + tsurikata.HariNum * 2)
                Next

                ' FilePath is updated only after every byte has been written.
                IO.File.WriteAllBytes(filePath, file.ToArray())
                Me.FilePath = filePath

            Catch ex As Exception
                Throw ex
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' 複製します。
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' The parameterless constructor runs Init, and the color table is replaced further down.
        Dim hd As New HaritsukaiData

        ' This has to come before the function bytes are copied, because the setter reallocates
        ' hd's array and fills it with &HFF.
        hd.HariNum = HariNum
        hd.SplitNum = SplitNum
        hd.DotSize = DotSize
        ' GyouNum is copied as it is, not derived again, so a value set by hand survives the
        ' clone.
        hd.GyouNum = GyouNum
        hd.RetsuNum = RetsuNum
        hd.SplitWdith = SplitWdith
        hd.MaxX = MaxX
        hd.MaxY = MaxY
        hd.JacType = JacType
        hd.KuchiNum = KuchiNum
        ' The HoleNum setter gives hd a fresh list of zeros, which the loop then fills one index
        ' at a time.
        hd.HoleNum = HoleNum
        For i As Integer = 0 To HoleNum - 1
            hd.HoleHaribans(i) = HoleHaribans(i)
        Next
        If HariNum > 0 Then
            ' This sizes the array from HariNum, not from the length of this object's array.
            ReDim hd._hariKinouData(HariNum - 1)
            Me._hariKinouData.CopyTo(hd._hariKinouData, 0)
        End If
        hd.FilePath = FilePath
        hd.MakitoriStopHariban = MakitoriStopHariban
        hd.ShokkiStopHariban = ShokkiStopHariban

        hd.MakitoriStopID = MakitoriStopID
        hd.ShokkiStopID = ShokkiStopID
        hd.MonID = MonID
        hd.KoukanLeftID = KoukanLeftID
        hd.KoukanRightID = KoukanRightID
        hd.BoutouID = BoutouID
        hd.FumiseID = FumiseID
        ' The Tsurikata records are copied one by one, so editing the clone's records leaves this
        ' object's records unchanged.
        hd.TsurikataList = TsurikataList.Select(Function(t) CType(t.Clone(), Tsurikata)).ToList()

        ' Arrays are reference types, so this shares the same color table. SetHaritsukaiColor on
        ' either object affects both.
        hd._haritsukaiColor = _haritsukaiColor

        Return hd
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim hd As HaritsukaiData = TryCast(obj, HaritsukaiData)
        If hd Is Nothing Then Return False

        ' Only the layout fields, the hole list and the function bytes are compared. Two objects
        ' with different FilePath, ID settings, Tsurikata records or colors can still be Equal.
        If HariNum <> hd.HariNum Then Return False
        If SplitNum <> hd.SplitNum Then Return False
        If DotSize <> hd.DotSize Then Return False
        If GyouNum <> hd.GyouNum Then Return False
        If RetsuNum <> hd.RetsuNum Then Return False
        If SplitWdith <> hd.SplitWdith Then Return False
        If MaxX <> hd.MaxX Then Return False
        If MaxY <> hd.MaxY Then Return False
        If JacType <> hd.JacType Then Return False
        If KuchiNum <> hd.KuchiNum Then Return False
        If HoleNum <> hd.HoleNum Then Return False
        ' SequenceEqual compares both element order and length.
        If Not HoleHaribans.SequenceEqual(hd.HoleHaribans) Then Return False
        If Not HariKinouData.SequenceEqual(hd.HariKinouData) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' 織機端末等に表示するためのビットマップを取得します。
    ''' </summary>
    ''' <param name="pxWidth">各針の間隔を含めた幅</param>
    Public Function GetBitmap(ByVal pxWidth As Integer, ByVal displaysHole As Boolean) As Bitmap
        ' Each cell is pxWidth pixels, with a 1-pixel line before it and one extra closing line.
        ' For example, 50 columns at pxWidth 4 give 50 * 5 + 1 = 251 pixels across.
        Dim b As New Bitmap(GyouNum * pxWidth + GyouNum + 1, RetsuNum * pxWidth + RetsuNum + 1, Imaging.PixelFormat.Format32bppArgb)
        Dim lockedBits As Imaging.BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), Imaging.ImageLockMode.ReadWrite, b.PixelFormat)

        Dim stride As Integer = lockedBits.Stride
        Dim datas(lockedBits.Stride * b.Height - 1) As Byte
        ' The pixels are copied into a managed array, changed there, and copied back at the end.
        ' The bitmap stays locked until UnlockBits.
        Marshal.Copy(lockedBits.Scan0, datas, 0, datas.Length)

        For gyou As Integer = 0 To GyouNum - 1
            For retsu As Integer = 0 To RetsuNum - 1
                ' hariban here is the 0-based index into _hariKinouData, and a row holds RetsuNum
                ' consecutive needles.
                Dim hariban As Integer = gyou * RetsuNum + retsu
                Dim kinouID As Byte = _hariKinouData(hariban)
                Dim monColor As Color
                ' Hole cells are drawn only over needles that still hold the &HFF fill. A needle
                ' given a function keeps its own color even inside a hole block.
                If kinouID = &HFFS Then
                    If displaysHole Then
                        ' For each of the first six holes with a non-zero entry h, the block is h,
                        ' h + 1, h + RetsuNum and h + RetsuNum + 1. With RetsuNum 8 and h = 3,
                        ' cells 3, 4, 11 and 12 are painted HoleColor.
                        If HoleNum() > 0 AndAlso HoleHaribans(0) > 0 Then
                            If hariban = HoleHaribans(0) OrElse hariban = HoleHaribans(0) + 1 OrElse _
                            hariban = HoleHaribans(0) + RetsuNum OrElse hariban = HoleHaribans(0) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 1 AndAlso HoleHaribans(1) > 0 Then
                            If hariban = HoleHaribans(1) OrElse hariban = HoleHaribans(1) + 1 OrElse _
                            hariban = HoleHaribans(1) + RetsuNum OrElse hariban = HoleHaribans(1) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 2 AndAlso HoleHaribans(2) > 0 Then
                            If hariban = HoleHaribans(2) OrElse hariban = HoleHaribans(2) + 1 OrElse _
                            hariban = HoleHaribans(2) + RetsuNum OrElse hariban = HoleHaribans(2) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 3 AndAlso HoleHaribans(3) > 0 Then
                            If hariban = HoleHaribans(3) OrElse hariban = HoleHaribans(3) + 1 OrElse _
                            hariban = HoleHaribans(3) + RetsuNum OrElse hariban = HoleHaribans(3) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 4 AndAlso HoleHaribans(4) > 0 Then
                            If hariban = HoleHaribans(4) OrElse hariban = HoleHaribans(4) + 1 OrElse _
                            hariban = HoleHaribans(4) + RetsuNum OrElse hariban = HoleHaribans(4) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 5 AndAlso HoleHaribans(5) > 0 Then
                            If hariban = HoleHaribans(5) OrElse hariban = HoleHaribans(5) + 1 OrElse _
                            hariban = HoleHaribans(5) + RetsuNum OrElse hariban = HoleHaribans(5) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        ' If no hole block matches, an &HFF needle is drawn in the color stored
                        ' for ID 255.
                        monColor = GetHaritsukaiColor(kinouID)
                    Else
                        monColor = GetHaritsukaiColor(kinouID)
                    End If
                Else
                    monColor = GetHaritsukaiColor(kinouID)
                End If

setColor:
                For x As Integer = 0 To pxWidth - 1
                    For y As Integer = 0 To pxWidth - 1
                        ' Columns and rows are both reversed, so hariban 0 lands in the
                        ' bottom-right cell. Each pixel takes 4 bytes in B, G, R, A order for
                        ' Format32bppArgb, and each row of pixels starts stride bytes after the
                        ' previous one.
                        datas((x + (GyouNum - 1 - gyou) * (pxWidth + 1) + 1) * 4 + (y + (RetsuNum - 1 - retsu) * (pxWidth + 1) + 1) * stride) = monColor.B
                        datas((x + (GyouNum - 1 - gyou) * (pxWidth + 1) + 1) * 4 + 1 + (y + (RetsuNum - 1 - retsu) * (pxWidth + 1) + 1) * stride) = monColor.G
                        datas((x + (GyouNum - 1 - gyou) * (pxWidth + 1) + 1) * 4 + 2 + (y + (RetsuNum - 1 - retsu) * (pxWidth + 1) + 1) * stride) = monColor.R
                        datas((x + (GyouNum - 1 - gyou) * (pxWidth + 1) + 1) * 4 + 3 + (y + (RetsuNum - 1 - retsu) * (pxWidth + 1) + 1) * stride) = monColor.A
                    Next
                Next
            Next
        Next

        '横縦枠
        For x As Integer = 0 To b.Width - 1
            ' These lines draw the horizontal grid lines at rows k * (pxWidth + 1), for k = 0 to
            ' RetsuNum, across the full width.
            For y As Integer = 0 To RetsuNum
                datas(x * 4 + y * (pxWidth + 1) * stride) = Color.Black.B
                datas(x * 4 + 1 + y * (pxWidth + 1) * stride) = Color.Black.G
                datas(x * 4 + 2 + y * (pxWidth + 1) * stride) = Color.Black.R
                datas(x * 4 + 3 + y * (pxWidth + 1) * stride) = Color.Black.A
            Next
        Next
        ' In this loop x is the pixel row and y the column line index. It draws the vertical grid
        ' lines at k * (pxWidth + 1), for k = 0 to GyouNum.
        For x As Integer = 0 To b.Height - 1
            For y As Integer = 0 To GyouNum
                datas(y * (pxWidth + 1) * 4 + x * stride) = Color.Black.B
                datas(y * (pxWidth + 1) * 4 + 1 + x * stride) = Color.Black.G
                datas(y * (pxWidth + 1) * 4 + 2 + x * stride) = Color.Black.R
                datas(y * (pxWidth + 1) * 4 + 3 + x * stride) = Color.Black.A
            Next
        Next

        ' The whole array is written back, grid lines included, before the bits are unlocked.
        ' Skipping either step leaves the bitmap unchanged or still locked.
        Marshal.Copy(datas, 0, lockedBits.Scan0, datas.Length)
        b.UnlockBits(lockedBits)

        Return b
    End Function

    ''' <summary>
    ''' 織機端末等に表示するためのビットマップを取得します。
    ''' </summary>
    ''' <param name="pxWidth">各針の間隔を含めた幅</param>
    Public Function GetBitmap(ByVal pxWidth As Integer, ByVal displaysHole As Boolean, ByVal selectedHariban As UInt16) As Bitmap
        ' This overload draws the same picture as the two-argument one and also highlights one
        ' needle. selectedHariban is 1-based.
        Dim b As New Bitmap(GyouNum * pxWidth + GyouNum + 1, RetsuNum * pxWidth + RetsuNum + 1, Imaging.PixelFormat.Format32bppArgb)
        Dim lockedBits As Imaging.BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), Imaging.ImageLockMode.ReadWrite, b.PixelFormat)

        Dim stride As Integer = lockedBits.Stride
        Dim datas(lockedBits.Stride * b.Height - 1) As Byte
        Marshal.Copy(lockedBits.Scan0, datas, 0, datas.Length)

        For gyou As Integer = 0 To GyouNum - 1
            For retsu As Integer = 0 To RetsuNum - 1
                Dim hariban As Integer = gyou * RetsuNum + retsu
                Dim kinouID As Byte = _hariKinouData(hariban)
                Dim monColor As Color
                If kinouID = &HFFS Then
                    If displaysHole Then
                        If HoleNum() > 0 AndAlso HoleHaribans(0) > 0 Then
                            If hariban = HoleHaribans(0) OrElse hariban = HoleHaribans(0) + 1 OrElse _
                            hariban = HoleHaribans(0) + RetsuNum OrElse hariban = HoleHaribans(0) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 1 AndAlso HoleHaribans(1) > 0 Then
                            If hariban = HoleHaribans(1) OrElse hariban = HoleHaribans(1) + 1 OrElse _
                            hariban = HoleHaribans(1) + RetsuNum OrElse hariban = HoleHaribans(1) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 2 AndAlso HoleHaribans(2) > 0 Then
                            If hariban = HoleHaribans(2) OrElse hariban = HoleHaribans(2) + 1 OrElse _
                            hariban = HoleHaribans(2) + RetsuNum OrElse hariban = HoleHaribans(2) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 3 AndAlso HoleHaribans(3) > 0 Then
                            If hariban = HoleHaribans(3) OrElse hariban = HoleHaribans(3) + 1 OrElse _
                            hariban = HoleHaribans(3) + RetsuNum OrElse hariban = HoleHaribans(3) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 4 AndAlso HoleHaribans(4) > 0 Then
                            If hariban = HoleHaribans(4) OrElse hariban = HoleHaribans(4) + 1 OrElse _
                            hariban = HoleHaribans(4) + RetsuNum OrElse hariban = HoleHaribans(4) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 5 AndAlso HoleHaribans(5) > 0 Then
                            If hariban = HoleHaribans(5) OrElse hariban = HoleHaribans(5) + 1 OrElse _
                            hariban = HoleHaribans(5) + RetsuNum OrElse hariban = HoleHaribans(5) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        monColor = GetHaritsukaiColor(kinouID)
                    Else
                        monColor = GetHaritsukaiColor(kinouID)
                    End If
                Else
                    monColor = GetHaritsukaiColor(kinouID)
                End If

setColor:
                ' The 1-based selectedHariban is compared with the 0-based index. A
                ' selectedHariban of 0 evaluates to -1, so no cell is highlighted.
                If hariban = selectedHariban - 1 Then
                    ' White cells become yellow. Any other color keeps its RGB and has its alpha
                    ' halved, so 255 becomes 127.
                    If monColor.ToArgb = Color.White.ToArgb Then
                        monColor = Color.Yellow
                    Else
                        monColor = Color.FromArgb(monColor.A \ 2, monColor.R, monColor.G, monColor.B)
                    End If
                End If

                For x As Integer = 0 To pxWidth - 1
                    For y As Integer = 0 To pxWidth - 1
                        datas((x + (GyouNum - 1 - gyou) * (pxWidth + 1) + 1) * 4 + (y + (RetsuNum - 1 - retsu) * (pxWidth + 1) + 1) * stride) = monColor.B
                        datas((x + (GyouNum - 1 - gyou) * (pxWidth + 1) + 1) * 4 + 1 + (y + (RetsuNum - 1 - retsu) * (pxWidth + 1) + 1) * stride) = monColor.G
                        datas((x + (GyouNum - 1 - gyou) * (pxWidth + 1) + 1) * 4 + 2 + (y + (RetsuNum - 1 - retsu) * (pxWidth + 1) + 1) * stride) = monColor.R
                        datas((x + (GyouNum - 1 - gyou) * (pxWidth + 1) + 1) * 4 + 3 + (y + (RetsuNum - 1 - retsu) * (pxWidth + 1) + 1) * stride) = monColor.A
                    Next
                Next
            Next
        Next

        '横縦枠
        For x As Integer = 0 To b.Width - 1
            For y As Integer = 0 To RetsuNum
                datas(x * 4 + y * (pxWidth + 1) * stride) = Color.Black.B
                datas(x * 4 + 1 + y * (pxWidth + 1) * stride) = Color.Black.G
                datas(x * 4 + 2 + y * (pxWidth + 1) * stride) = Color.Black.R
                datas(x * 4 + 3 + y * (pxWidth + 1) * stride) = Color.Black.A
            Next
        Next
        For x As Integer = 0 To b.Height - 1
            For y As Integer = 0 To GyouNum
                datas(y * (pxWidth + 1) * 4 + x * stride) = Color.Black.B
                datas(y * (pxWidth + 1) * 4 + 1 + x * stride) = Color.Black.G
                datas(y * (pxWidth + 1) * 4 + 2 + x * stride) = Color.Black.R
                datas(y * (pxWidth + 1) * 4 + 3 + x * stride) = Color.Black.A
            Next
        Next

        Marshal.Copy(datas, 0, lockedBits.Scan0, datas.Length)
        b.UnlockBits(lockedBits)

        Return b
    End Function

    ''' <summary>
    ''' 織機端末等に表示するためのビットマップを取得します。
    ''' </summary>
    ''' <param name="pxWidth">各針の間隔を含めた幅</param>
    Public Function GetBitmap(ByVal pxWidth As Integer, ByVal displaysHole As Boolean, ByVal selectedHaribans As List(Of UInt16)) As Bitmap
        ' This overload highlights every needle in a list. The list holds 1-based numbers, which
        ' is why the check adds 1 to the index.
        Dim b As New Bitmap(GyouNum * pxWidth + GyouNum + 1, RetsuNum * pxWidth + RetsuNum + 1, Imaging.PixelFormat.Format32bppArgb)
        Dim lockedBits As Imaging.BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), Imaging.ImageLockMode.ReadWrite, b.PixelFormat)

        Dim stride As Integer = lockedBits.Stride
        Dim datas(lockedBits.Stride * b.Height - 1) As Byte
        Marshal.Copy(lockedBits.Scan0, datas, 0, datas.Length)

        For gyou As Integer = 0 To GyouNum - 1
            For retsu As Integer = 0 To RetsuNum - 1
                Dim hariban As Integer = gyou * RetsuNum + retsu
                Dim kinouID As Byte = _hariKinouData(hariban)
                Dim monColor As Color
                If kinouID = &HFFS Then
                    If displaysHole Then
                        If HoleNum() > 0 AndAlso HoleHaribans(0) > 0 Then
                            If hariban = HoleHaribans(0) OrElse hariban = HoleHaribans(0) + 1 OrElse _
                            hariban = HoleHaribans(0) + RetsuNum OrElse hariban = HoleHaribans(0) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 1 AndAlso HoleHaribans(1) > 0 Then
                            If hariban = HoleHaribans(1) OrElse hariban = HoleHaribans(1) + 1 OrElse _
                            hariban = HoleHaribans(1) + RetsuNum OrElse hariban = HoleHaribans(1) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 2 AndAlso HoleHaribans(2) > 0 Then
                            If hariban = HoleHaribans(2) OrElse hariban = HoleHaribans(2) + 1 OrElse _
                            hariban = HoleHaribans(2) + RetsuNum OrElse hariban = HoleHaribans(2) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 3 AndAlso HoleHaribans(3) > 0 Then
                            If hariban = HoleHaribans(3) OrElse hariban = HoleHaribans(3) + 1 OrElse _
                            hariban = HoleHaribans(3) + RetsuNum OrElse hariban = HoleHaribans(3) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 4 AndAlso HoleHaribans(4) > 0 Then
                            If hariban = HoleHaribans(4) OrElse hariban = HoleHaribans(4) + 1 OrElse _
                            hariban = HoleHaribans(4) + RetsuNum OrElse hariban = HoleHaribans(4) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        If HoleNum() > 5 AndAlso HoleHaribans(5) > 0 Then
                            If hariban = HoleHaribans(5) OrElse hariban = HoleHaribans(5) + 1 OrElse _
                            hariban = HoleHaribans(5) + RetsuNum OrElse hariban = HoleHaribans(5) + RetsuNum + 1 Then
                                monColor = HoleColor
                                GoTo setColor
                            End If
                        End If
                        monColor = GetHaritsukaiColor(kinouID)
                    Else
                        monColor = GetHaritsukaiColor(kinouID)
                    End If
                Else
                    monColor = GetHaritsukaiColor(kinouID)
                End If

setColor:
                ' Contains scans the whole list for each cell, so the work grows with the cell
                ' count times the list length.
                If selectedHaribans.Contains(hariban + 1) Then
                    If monColor.ToArgb = Color.White.ToArgb Then
                        monColor = Color.Yellow
                    Else
                        monColor = Color.FromArgb(monColor.A \ 2, monColor.R, monColor.G, monColor.B)
                    End If
                End If

                For x As Integer = 0 To pxWidth - 1
                    For y As Integer = 0 To pxWidth - 1
                        datas((x + (GyouNum - 1 - gyou) * (pxWidth + 1) + 1) * 4 + (y + (RetsuNum - 1 - retsu) * (pxWidth + 1) + 1) * stride) = monColor.B
                        datas((x + (GyouNum - 1 - gyou) * (pxWidth + 1) + 1) * 4 + 1 + (y + (RetsuNum - 1 - retsu) * (pxWidth + 1) + 1) * stride) = monColor.G
                        datas((x + (GyouNum - 1 - gyou) * (pxWidth + 1) + 1) * 4 + 2 + (y + (RetsuNum - 1 - retsu) * (pxWidth + 1) + 1) * stride) = monColor.R
                        datas((x + (GyouNum - 1 - gyou) * (pxWidth + 1) + 1) * 4 + 3 + (y + (RetsuNum - 1 - retsu) * (pxWidth + 1) + 1) * stride) = monColor.A
                    Next
                Next
            Next
        Next

        '横縦枠
        For x As Integer = 0 To b.Width - 1
            For y As Integer = 0 To RetsuNum
                datas(x * 4 + y * (pxWidth + 1) * stride) = Color.Black.B
                datas(x * 4 + 1 + y * (pxWidth + 1) * stride) = Color.Black.G
                datas(x * 4 + 2 + y * (pxWidth + 1) * stride) = Color.Black.R
                datas(x * 4 + 3 + y * (pxWidth + 1) * stride) = Color.Black.A
            Next
        Next
        For x As Integer = 0 To b.Height - 1
            For y As Integer = 0 To GyouNum
                datas(y * (pxWidth + 1) * 4 + x * stride) = Color.Black.B
                datas(y * (pxWidth + 1) * 4 + 1 + x * stride) = Color.Black.G
                datas(y * (pxWidth + 1) * 4 + 2 + x * stride) = Color.Black.R
                datas(y * (pxWidth + 1) * 4 + 3 + x * stride) = Color.Black.A
            Next
        Next

        Marshal.Copy(datas, 0, lockedBits.Scan0, datas.Length)
        b.UnlockBits(lockedBits)

        Return b
    End Function

    ''' <summary>
    ''' Getコンストラクタに渡すudoc内での座標を針番に変換します。
    ''' </summary>
    ''' <param name="x">Getコンストラクタに渡すuDocでの座標</param>
    ''' <returns>針番</returns>
    Public Function BitmapCoordinateToHariban(ByVal x As Integer, ByVal y As Integer, ByVal pxWidth As Integer) As UInt16
        Dim gyou As Integer
        ' A click on the closing grid line at the far right still maps to the last column instead
        ' of one past it. The Retsu check below does the same for the bottom edge.
        If x = GyouNum * (pxWidth + 1) Then
            gyou = GyouNum - 1
        Else
            ' For example, with pxWidth 4 each column spans 5 pixels, so x = 7 lies in column 1.
            gyou = x \ (pxWidth + 1)
        End If

        Dim retsu As Integer
        If y = RetsuNum * (pxWidth + 1) Then
            retsu = RetsuNum - 1
        Else
            retsu = y \ (pxWidth + 1)
        End If

        ' Points past the grid throw. The message text is passed as it is.
        If gyou < 0 OrElse gyou > GyouNum - 1 OrElse retsu < 0 OrElse retsu > RetsuNum - 1 Then
            Throw New CGSIIException("Hanigai!(kari)")
        End If

        ' This undoes the reversal done by GetBitmap. With 50 columns, 8 rows, column 1 and row 2,
        ' it gives (8 - 2 - 1 + 1) + (50 - 1 - 1) * 8 = 390, a 1-based needle number.
        Return RetsuNum - retsu - 1 + 1 + (GyouNum - gyou - 1) * RetsuNum
    End Function

    ''' <summary>
    ''' 針番からビットマップ上での座標に変換します。
    ''' </summary>
    ''' <param name="hariban">変換する針番号</param>
    ''' <param name="pxWidth">各針の間隔を含めた幅</param>
    Public Function HaribanToBitmapRect(ByVal hariban As UInt16, ByVal pxWidth As Integer) As Rectangle
        ' Needle numbers count from the bottom-right corner, so rHariban counts from the top-left
        ' instead. For needle 390 in a 50 x 8 grid this gives 400 - 390 + 1 = 11.
        Dim rHariban As Integer = GyouNum * RetsuNum - hariban + 1

        ' Continuing the example, (11 - 1) \ 8 = column 1 and (11 - 1) Mod 8 = row 2. This matches
        ' BitmapCoordinateToHariban.
        Dim gyou As Integer = (rHariban - 1) \ RetsuNum
        Dim retsu As Integer = (rHariban - 1) Mod RetsuNum

        '座標計算 - START -
        Dim x As Integer = gyou * (pxWidth + 1)
        ' The rectangle starts on the grid line before the cell and has size pxWidth + 2, so it
        ' covers both border lines. For needle 390 at pxWidth 4 that is (5, 10, 6, 6).
        Dim y As Integer = retsu * (pxWidth + 1)
        '座標計算 - END -

        Return New Rectangle(x, y, pxWidth + 2, pxWidth + 2)
    End Function

    ''' <summary>
    ''' 針番2つからビットマップ上での座標に変換します。
    ''' </summary>
    ''' <param name="hariban1">変換する針番号１</param>
    ''' <param name="hariban2">変換する針番号２</param>
    ''' <param name="pxWidth">各針の間隔を含めた幅</param>
    Public Function HaribanRectToBitmapRect(ByVal hariban1 As UInt16, ByVal hariban2 As UInt16, ByVal pxWidth As Integer) As Rectangle
        Dim rHariban1 As Integer = GyouNum * RetsuNum - hariban1 + 1
        Dim rHariban2 As Integer = GyouNum * RetsuNum - hariban2 + 1

        Dim gyou1 As Integer = (rHariban1 - 1) \ RetsuNum
        Dim retsu1 As Integer = (rHariban1 - 1) Mod RetsuNum
        Dim gyou2 As Integer = (rHariban2 - 1) \ RetsuNum
        Dim retsu2 As Integer = (rHariban2 - 1) Mod RetsuNum

        '座標計算 - START -
        Dim x1, x2, y1, y2 As Integer
        ' The two cells may be given in any order, because the smaller column and the smaller row
        ' always give the top-left corner.
        If gyou1 <= gyou2 Then
            x1 = gyou1 * (pxWidth + 1)
            ' x2 is the grid line after the far column, and the + 1 in the returned width includes
            ' that line.
            x2 = (gyou2 + 1) * (pxWidth + 1)
        Else
            x1 = gyou2 * (pxWidth + 1)
            x2 = (gyou1 + 1) * (pxWidth + 1)
        End If

        If retsu1 <= retsu2 Then
            y1 = retsu1 * (pxWidth + 1)
            y2 = (retsu2 + 1) * (pxWidth + 1)
        Else
            y1 = retsu2 * (pxWidth + 1)
            y2 = (retsu1 + 1) * (pxWidth + 1)
        End If
        '座標計算 - END -

        Return New Rectangle(x1, y1, x2 - x1 + 1, y2 - y1 + 1)
    End Function

    ''' <summary>
    ''' 紋機能番号のみ1が設定されたビットマスクを返します。
    ''' </summary>
    Public Function GetMonBitMask() As Byte()
        Dim bitMask((HariNum - 1) \ 8) As Byte
        Dim hasMonID As Boolean = False

        For i As Integer = 0 To _hariKinouData.Count - 1
            If _hariKinouData(i) = MonID Then
                bitMask(i \ 8) = bitMask(i \ 8) Or (1 << i Mod 8)

                hasMonID = True
            End If
        Next

        If Not hasMonID Then Throw New CGSIIException(CGSIIException.CGSE_HARITSUKAI_INVALIDKINOUID)

        Return bitMask
    End Function

    ''' <summary>
    ''' This returns the 1-based needles in the rectangle spanned by two needles. The walk starts at
    ''' hariban1's cell and moves towards hariban2, so the first element is always hariban1. When
    ''' both arguments are equal it returns a one-element list.
    ''' </summary>
    Public Function GetRectHaribans(ByVal hariban1 As UInt16, ByVal hariban2 As UInt16) As List(Of UInt16)
        Dim haribans As New List(Of UInt16)

        Dim rHariban1 As Integer = GyouNum * RetsuNum - hariban1 + 1
        Dim rHariban2 As Integer = GyouNum * RetsuNum - hariban2 + 1

        Dim gyou1 As Integer = (rHariban1 - 1) \ RetsuNum
        Dim retsu1 As Integer = (rHariban1 - 1) Mod RetsuNum
        Dim gyou2 As Integer = (rHariban2 - 1) \ RetsuNum
        Dim retsu2 As Integer = (rHariban2 - 1) Mod RetsuNum

        '座標計算 - START -
        Dim gyou1To2 As Integer = If(gyou1 <= gyou2, 1, -1)
        ' The step follows the direction from the first cell to the second, so the For loops also
        ' run when hariban2 lies above or to the left.
        Dim retsu1To2 As Integer = If(retsu1 <= retsu2, 1, -1)

        For i As Integer = gyou1 To gyou2 Step gyou1To2
            For j As Integer = retsu1 To retsu2 Step retsu1To2
                ' This uses the same cell-to-needle formula as BitmapCoordinateToHariban, giving
                ' numbers that SetKinouID and the GetBitmap overloads accept.
                haribans.Add(RetsuNum - j - 1 + 1 + (GyouNum - i - 1) * RetsuNum)
            Next
        Next
        '座標計算 - END -

        Return haribans
    End Function

    ''' <summary>
    ''' 指定した機能番号のビットが設定されたMonBitMaskを取得します。
    ''' </summary>
    Public Function GetMonBitMask(ByVal monID As Byte) As Byte()
        ' The mask takes one bit per needle, LSB first. Needle index 10 sets bit 2 (value 4) of
        ' byte 1. With 400 needles the mask is 50 bytes.
        Dim bitMask((HariNum - 1) \ 8) As Byte
        Dim hasMonID As Boolean = False

        For i As Integer = 0 To _hariKinouData.Count - 1
            If _hariKinouData(i) = monID Then
                ' VB evaluates Mod before <<, so this shifts 1 by (i Mod 8).
                bitMask(i \ 8) = bitMask(i \ 8) Or (1 << i Mod 8)

                hasMonID = True
            End If
        Next

        ' A mask with no bits set is never returned. If no needle carries monID, this throws
        ' instead.
        If Not hasMonID Then Throw New CGSIIException(CGSIIException.CGSE_HARITSUKAI_INVALIDKINOUID)

        Return bitMask
    End Function

    ''' <summary>
    ''' 交互織りの機能番号のみビットが設定されたMonBitMaskを取得します。
    ''' </summary>
    Public Function GetKoukanBitMask() As Byte()
        ' Unlike the two-argument overload, this one returns an all-zero mask when no needle
        ' carries either Koukan ID.
        Dim bitMask((HariNum - 1) \ 8) As Byte

        For i As Integer = 0 To _hariKinouData.Count - 1
            ' Needles carrying either the left or the right ID set the same bit. The mask does not
            ' tell the two sides apart.
            If _hariKinouData(i) = KoukanLeftID OrElse _hariKinouData(i) = KoukanRightID Then
                bitMask(i \ 8) = bitMask(i \ 8) Or (1 << i Mod 8)
            End If
        Next

        Return bitMask
    End Function

    ''' <summary>
    ''' 指定された交互織りの機能番号のみビットが設定されたMonBitMaskを取得します。
    ''' </summary>
    Public Function GetKoukanBitMask(ByVal koukanLeftID As Byte, ByVal koukanRightID As Byte) As Byte()
        Dim bitMask((HariNum - 1) \ 8) As Byte
        Dim hasID As Boolean = False

        For i As Integer = 0 To _hariKinouData.Count - 1
            If _hariKinouData(i) = koukanLeftID OrElse _hariKinouData(i) = koukanRightID Then
                bitMask(i \ 8) = bitMask(i \ 8) Or (1 << i Mod 8)

                hasID = True
            End If
        Next

        ' This throws only when neither ID appears. One of them is enough.
        If Not hasID Then Throw New CGSIIException(CGSIIException.CGSE_HARITSUKAI_INVALIDKINOUID)

        Return bitMask
    End Function

    ''' <summary>
    ''' 特殊機能用の兎耳が設定されたビットマスクを返します。
    ''' </summary>
    Public Function GetFuzokuBitMask() As Byte()
        Dim bitMask((HariNum - 1) \ 8) As Byte

        For i As Integer = 0 To _hariKinouData.Count - 1
            ' A needle is set in the mask when its byte is anything other than 0, &HFF or MonID.
            ' This includes the stop, Koukan, Boutou and Fumise IDs.
            If Not _
                _hariKinouData(i) = &H0S AndAlso _
                Not _hariKinouData(i) = &HFFS AndAlso _
                Not _hariKinouData(i) = MonID Then

                bitMask(i \ 8) = bitMask(i \ 8) Or (1 << i Mod 8)
            End If
        Next

        Return bitMask
    End Function

    ''' <summary>
    ''' 紋機能番号以外の運針機能番号の値が入っている針の番目に1が入っているビットマスクを取得します。
    ''' </summary>
    ''' <param name="monID">紋として扱う機能番号</param>
    ''' <returns>ビットリストの番目の値が1である場合、紋としてCGSII織機へ送信され処理されます。</returns>
    Public Function GetFuzokuBitMask(ByVal monID As Byte) As Byte()
        Dim bitMask((HariNum - 1) \ 8) As Byte

        For i As Integer = 0 To _hariKinouData.Count - 1
            ' This is the same filter as the overload above, with the Mon value supplied by the
            ' caller instead of the MonID property.
            If Not _
                _hariKinouData(i) = &H0S AndAlso _
                Not _hariKinouData(i) = &HFFS AndAlso _
                Not _hariKinouData(i) = monID Then

                bitMask(i \ 8) = bitMask(i \ 8) Or (1 << i Mod 8)
            End If
        Next

        Return bitMask
    End Function

    ''' <summary>
    ''' 実体針使いデータでの色を取得します。
    ''' </summary>
    ''' <param name="kinouID">取得する色の機能番号</param>
    Public Function GetHaritsukaiColor(ByVal kinouID As Integer) As Color
        ' kinouID is used directly as the index, so only 0 to 255 are valid. Anything else throws
        ' IndexOutOfRangeException.
        Return _haritsukaiColor(kinouID)
    End Function

    ''' <summary>
    ''' 実体針使いデータでの色を設定します。
    ''' </summary>
    ''' <param name="kinouID">色を設定する機能番号</param>
    ''' <param name="color">設定する色</param>
    Public Sub SetHaritsukaiColor(ByVal kinouID As Integer, ByVal color As Color)
        ' The color changes for every needle that carries this ID, in all later GetBitmap calls,
        ' and also in any clone that shares this table.
        _haritsukaiColor(kinouID) = color
    End Sub

    Public Function GetKinouID(ByVal hariban As UInt16) As Byte
        ' hariban is 1-based. A value of 0 evaluates to index -1 and throws.
        Return _hariKinouData(hariban - 1)
    End Function
    Public Sub SetKinouID(ByVal kinouID As Byte, ByVal hariban As UInt16)
        ' Only the function byte is changed. MakitoriStopHariban and ShokkiStopHariban are not
        ' recalculated.
        _hariKinouData(hariban - 1) = kinouID
    End Sub
    Public Sub SetKinouID(ByVal kinouID As Byte, ByVal ParamArray haribans() As UInt16)
        For Each h As UInt16 In haribans
            ' A number that appears more than once is simply written again. Any number outside 1
            ' to HariNum throws partway, and the earlier entries stay written.
            _hariKinouData(h - 1) = kinouID
        Next
    End Sub
    Public Sub SetKinouIDRange(ByVal kinouID As Byte, ByVal haribanStart As UInt16, ByVal haribanEnd As UInt16)
        ' Both ends are included and 1-based, so (7, 3, 5) sets needles 3, 4 and 5. A start after
        ' the end changes nothing.
        For i As Integer = haribanStart - 1 To haribanEnd - 1
            _hariKinouData(i) = kinouID
        Next
    End Sub

    Public Function GetHaribans(ByVal kinouID As Byte, Optional ByVal ordersByTsurijun As Boolean = True) As List(Of UInt16)
        Dim haribans As New List(Of UInt16)

        For i As Integer = 0 To Me.HariKinouData.Count - 1
            If Me.HariKinouData(i) = kinouID Then
                ' The needles are collected in ascending 1-based order, which is the order the
                ' Tsurikata ranks refer to.
                haribans.Add(i + 1)
            End If
        Next

        If ordersByTsurijun AndAlso TsurikataList.Count > 0 Then
            For Each tsurikata In TsurikataList
                If tsurikata.KinouID = kinouID Then
                    Dim orderedHaribans As New List(Of UInt16)
                    For i As Integer = 0 To haribans.Count - 1
                        ' TsurijunData(j) is read as the rank of the j-th collected needle, and
                        ' the output lists needles by rank 1, 2 and so on. For example, needles
                        ' {5, 9, 12} with TsurijunData {2, 3, 1} give {12, 5, 9}. Every rank from
                        ' 1 up to the needle count must be present, because a missing rank gives
                        ' index -1, which throws.
                        orderedHaribans.Add(haribans(tsurikata.TsurijunData.IndexOf(i + 1)))
                    Next
                    ' Only the first record with this KinouID is used, so later records for the
                    ' same ID are ignored.
                    Return orderedHaribans
                End If
            Next
        End If

        Return haribans
    End Function

#End Region

#Region "Public Static Function"

    ''' <summary>
    ''' 穴針番を取得します。
    ''' </summary>
    ''' <param name="jacType">JacType</param>
    ''' <param name="kuchiNum">口数</param>
    ''' <param name="gyouNum">行数</param>
    ''' <param name="retsuNum">列数</param>
    Public Shared Function CalcHoleHaribans(ByVal jacType As JacType, ByVal kuchiNum As UInt16, ByVal gyouNum As UInt16, ByVal retsuNum As UInt16) As List(Of UInt16)
        ' Each entry is the 0-based index of a hole block's lower corner, in the form GetBitmap
        ' expects. It is a row offset of RetsuNum \ 2 - 1 plus a column offset of retsuNum times a
        ' column index. An unlisted jacType or kuchiNum gives an empty list.
        Dim haribans As New List(Of UInt16)

        Select Case jacType
            Case JacType.Nishijin
                Select Case kuchiNum
                    Case 200
                        ' For example, with 8 rows and 50 columns the two holes are at 3 and 8 *
                        ' 48 + 3 = 387, which is the first and the second-to-last column.
                        haribans.Add(retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * (gyouNum - 2)) + retsuNum \ 2 - 1)
                    Case 400, 600, 700
                        haribans.Add(retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * (gyouNum \ 2 - 1)) + retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * (gyouNum - 2)) + retsuNum \ 2 - 1)
                    Case 900, 1000
                        haribans.Add(retsuNum \ 2 - 1)
                        ' The holes are split into three equal spans of (gyouNum - 2) \ 3 columns.
                        ' With 50 columns that is 16, so the holes are at columns 0, 16, 32 and
                        ' 48.
                        haribans.Add((retsuNum * ((gyouNum - 2) \ 3)) + retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * (((gyouNum - 2) \ 3) * 2)) + retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * (gyouNum - 2)) + retsuNum \ 2 - 1)
                    Case 1200
                        haribans.Add(retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * ((gyouNum - 2) \ 4)) + retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * (((gyouNum - 2) \ 4) * 2)) + retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * (((gyouNum - 2) \ 4) * 3)) + retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * (gyouNum - 2)) + retsuNum \ 2 - 1)
                End Select
            Case JacType.Kiryuu
                Select Case kuchiNum
                    ' Kiryuu at 1200 deliberately returns no holes, the same as Endless and any
                    ' kuchiNum not listed.
                    Case 1200
                    Case 400, 600, 700, 800, 900, 1000
                        haribans.Add(retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * (gyouNum - 2)) + retsuNum \ 2 - 1)
                End Select
            Case JacType.Bansanji
                Select Case kuchiNum
                    Case 900, 1000, 1200
                        ' This case places a single hole in column gyouNum \ 2 - 1. With 8 rows
                        ' and 100 columns that is 8 * 49 + 3 = 395.
                        haribans.Add((retsuNum * (gyouNum \ 2 - 1)) + retsuNum \ 2 - 1)
                    Case 1300, 1500, 1800
                        haribans.Add(retsuNum \ 2 - 1)
                        ' These six holes are the most any case produces, and they exactly fill
                        ' the six slots in the file header.
                        haribans.Add((retsuNum * ((gyouNum - 2) \ 3 - 2)) + retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * ((gyouNum - 2) \ 3 + 1)) + retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * (((gyouNum - 2) \ 3) * 2 - 1)) + retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * (((gyouNum - 2) \ 3) * 2 + 2)) + retsuNum \ 2 - 1)
                        haribans.Add((retsuNum * (gyouNum - 2)) + retsuNum \ 2 - 1)
                End Select
            Case JacType.Endless
        End Select

        Return haribans
    End Function

#End Region

End Class
