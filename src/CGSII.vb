' Keeps one CGS file in memory as a 12-byte header, a TitleBlock, a list of fixed-size DataRecord
' entries and an optional list of RecordIndex entries, and moves it between that form and disk.
' Read parses with validation, throwing on hard format errors and packing softer findings into
' DataProblem; ReadForce parses the same layout with few checks; Create builds a new record set
' from dimensions; Write serializes the current state and normalizes it first by default. The
' Koshiban, Hiban, Iroban and Renban lists and the OTR, DLT and EOD position lists hold no lasting
' state, because each get rebuilds them from DataRecords. The Check methods only report
' inconsistencies, the correction methods rewrite serials, Renban, Koshiban, EOC flags, title
' fields and the record index, and a shared 256-entry colour table with palette and
' colour-extraction helpers completes the class.
Imports System.Drawing
Imports System.IO
Imports System.Text

''' <summary>
''' Most query, check and correction methods start by throwing CGSIIException with CGSE_CGSII_NULL
''' when DataRecords is empty. The list-valued properties return the same internal List object on
''' every get, after clearing and refilling it, so a list a caller keeps from one get changes when
''' the property is read again.
''' </summary>
Public Class CGSII
    Implements ICloneable


#Region "Properties"
    ''' <summary>
    ''' Byte length of the header that comes before the title block. GetHeaderBytes and Read place
    ''' the signature text in bytes 0 to 9 and ExtDataTypeNum in bytes 10 and 11. It is also the
    ''' first term of every record index offset computed in this class.
    ''' </summary>
    Public Const HEADER_SIZE As Integer = 12

    Private _Title As TitleBlock
    ''' <summary>
    ''' Read, ReadForce and Create replace this as a whole. CheckTitleBlock compares its fields with
    ''' the records and TableData, CorrectsTitleBlock overwrites most of them, and Write serializes
    ''' it through GetBytes directly after the header.
    ''' </summary>
    Public Property Title() As TitleBlock
        Get
            Return _Title
        End Get
        Set(ByVal value As TitleBlock)
            _Title = value
        End Set
    End Property

    Private _DataRecords As List(Of DataRecord)
    ''' <summary>
    ''' The records in file order, including DLT, OTR and EOC ones; every derived list, DataNum and
    ''' the check methods read it live. Read and ReadForce clear it in place, Create replaces it
    ''' with a new list, and SlideKoukan replaces its elements with clones, so references held to
    ''' individual records can go stale.
    ''' </summary>
    Public Property DataRecords() As List(Of DataRecord)
        Get
            Return _DataRecords
        End Get
        Set(ByVal value As List(Of DataRecord))
            _DataRecords = value
        End Set
    End Property

    Private _RecordIndexes As List(Of RecordIndex)
    ''' <summary>
    ''' Filled from the bytes after the data records by Read and ReadForce, or rebuilt by
    ''' CreateRecordIndex with one entry per 100 records. Create replaces it only when hasIndex is
    ''' True. Write emits it only when the WritesRecordIndex setting is on, and rebuilds it before
    ''' writing.
    ''' </summary>
    Public Property RecordIndexes() As List(Of RecordIndex)
        Get
            Return _RecordIndexes
        End Get
        Set(ByVal value As List(Of RecordIndex))
            _RecordIndexes = value
        End Set
    End Property

    Private _Haritsukai As HaritsukaiData
    ''' <summary>
    ''' Supplies the bit masks that CopyKoukanData uses; Clone copies it through its own Clone
    ''' method.
    ''' </summary>
    Public Property Haritsukai() As HaritsukaiData
        Get
            Return _Haritsukai
        End Get
        Set(ByVal value As HaritsukaiData)
            _Haritsukai = value
        End Set
    End Property

    Private _TableData As JacTableData
    ''' <summary>
    ''' Result of a JacTable lookup by JacType, record size, GyouNum and RetsuNum. The read methods
    ''' allow for it being Nothing before they compute hole positions. CheckTitleBlock,
    ''' CorrectsTitleBlock and ExtractMultipleColorList read its members directly and need it set.
    ''' </summary>
    Public Property TableData() As JacTableData
        Get
            Return _TableData
        End Get
        Set(ByVal value As JacTableData)
            _TableData = value
        End Set
    End Property

    Private _filePath As String
    ''' <summary>
    ''' Written in three places only: Read stores the absolute path before parsing, ReadForce stores
    ''' the path exactly as given, and Write stores its target after the bytes reach disk. Equals
    ''' compares it, so the same data loaded from two paths is unequal.
    ''' </summary>
    Public Property FilePath() As String
        Get
            Return _filePath
        End Get
        Private Set(ByVal value As String)
            _filePath = value
        End Set
    End Property

    Private _monNum As Integer
    ''' <summary>
    ''' Number of records that are neither DLT nor OTR. Read and ReadForce count it after Init has
    ''' set it to 0, and Create sets it to koshiNum × monNumPerOneKoshi. Later edits to DataRecords
    ''' do not update it.
    ''' </summary>
    Public Property MonNum() As Integer
        Get
            Return _monNum
        End Get
        Private Set(ByVal value As Integer)
            _monNum = value
        End Set
    End Property

    ''' <summary>
    ''' Always the live DataRecords.Count, DLT and OTR records included. The check methods loop from
    ''' 0 to DataNum - 1, and CheckTitleBlock uses DataNum - 1 as the position of the last record.
    ''' </summary>
    Public Property DataNum() As Integer
        Get
            Return DataRecords.Count
        End Get
        Private Set(ByVal value As Integer)
        End Set
    End Property

    Private _firstKoshiban As UInteger
    ''' <summary>
    ''' Equals the first item of KoshibanList: the first Koshiban above 0, in list order, carried by
    ''' a record that is neither DLT nor OTR. CheckKoshibanContinuity uses it as its starting point.
    ''' Each get rebuilds the whole list, so reading this inside a loop costs a full scan per read.
    ''' </summary>
    Public Property FirstKoshiban() As UInteger
        Get
            ' KoshibanList rebuilds the list from DataRecords, and 0 is returned when there is no
            ' qualifying record.
            If KoshibanList.Count < 1 Then
                _firstKoshiban = 0
            Else
                _firstKoshiban = _koshibanList.Item(0)
            End If

            Return _firstKoshiban
        End Get
        Private Set(ByVal value As UInteger)
            _firstKoshiban = value
        End Set
    End Property

    Private _finalKoshiban As UInteger
    ''' <summary>
    ''' Last item of KoshibanList. That item is the largest Koshiban of any counted record, because
    ''' the list only grows by values above its last entry. For counted Koshibans 2, 5, 3 the list
    ''' is {2, 5}, so this returns 5.
    ''' </summary>
    Public Property FinalKoshiban() As UInteger
        Get
            ' Reading KoshibanList refills _koshibanList, so the field read on the lines below is
            ' current for this get.
            If KoshibanList.Count < 1 Then
                _finalKoshiban = 0
            Else
                _finalKoshiban = _koshibanList.Item(_koshibanList.Count - 1)
            End If

            Return _finalKoshiban
        End Get
        Private Set(ByVal value As UInteger)
            _finalKoshiban = value
        End Set
    End Property

    Private _koshiNum As Integer
    ''' <summary>
    ''' Length of KoshibanList, which counts rising steps rather than distinct values. Counted
    ''' Koshibans 1, 3, 2 give the list {1, 3} and a result of 2, although three values occur.
    ''' </summary>
    Public Property KoshiNum() As Integer
        Get
            _koshiNum = KoshibanList.Count
            Return _koshiNum
        End Get
        Private Set(ByVal value As Integer)
            _koshiNum = value
        End Set
    End Property

    ''' <summary>
    ''' Buffer behind KoshibanList. Init and Create clear it. Clone copies it and Equals compares it
    ''' through the field, so those two see whatever the last KoshibanList get or Create left in it,
    ''' not a fresh rebuild.
    ''' </summary>
    Private _koshibanList As New List(Of UInteger)
    ''' <summary>
    ''' Rebuilt on every get by scanning DataRecords in order. DLT and OTR records are skipped, and
    ''' a Koshiban is appended only when it exceeds the last one appended, starting from 0. So
    ''' Koshiban 0 never appears, and a value lower than an earlier one is dropped: 2, 2, 3, 1, 4
    ''' gives {2, 3, 4}.
    ''' </summary>
    Public Property KoshibanList() As List(Of UInteger)
        Get
            _koshibanList.Clear()

            Dim prevKoshiban As UInteger = 0

            For i As Integer = 0 To DataRecords.Count - 1
                If DataRecords(i).ControlByte.IsDLT = False AndAlso _
                    DataRecords(i).ControlByte.IsOTR = False Then
                    If DataRecords(i).Koshiban > prevKoshiban Then
                        _koshibanList.Add(DataRecords(i).Koshiban)
                        prevKoshiban = DataRecords(i).Koshiban
                    End If
                End If
            Next

            Return _koshibanList
        End Get
        Private Set(ByVal value As List(Of UInteger))
            _koshibanList = value
        End Set
    End Property

    Private _hibanList As New List(Of Byte)
    ''' <summary>
    ''' Distinct Hibans of records that are neither DLT nor OTR, in order of first appearance and
    ''' including 0: Hibans 3, 1, 3, 2 give {3, 1, 2}. Because of the IndexOf search, each get costs
    ''' up to records × distinct values comparisons.
    ''' </summary>
    Public Property HibanList() As List(Of Byte)
        Get
            _hibanList.Clear()

            For Each rec As DataRecord In DataRecords
                If (rec.ControlByte.IsDLT = False AndAlso rec.ControlByte.IsOTR = False) AndAlso _
                    _hibanList.IndexOf(rec.Hiban) < 0 Then
                    _hibanList.Add(rec.Hiban)
                End If
            Next

            Return _hibanList
        End Get
        Private Set(ByVal value As List(Of Byte))
            _hibanList = value
        End Set
    End Property

    Private _irobanList As New List(Of UInt16)
    ''' <summary>
    ''' Same first-appearance distinct rule as HibanList, applied to the UInt16 Iroban of each
    ''' counted record.
    ''' </summary>
    Public Property IrobanList() As List(Of UInt16)
        Get
            _irobanList.Clear()

            For Each rec As DataRecord In DataRecords
                If (rec.ControlByte.IsDLT = False AndAlso rec.ControlByte.IsOTR = False) AndAlso _
                    _irobanList.IndexOf(rec.Iroban) < 0 Then
                    _irobanList.Add(rec.Iroban)
                End If
            Next

            Return _irobanList
        End Get
        Private Set(ByVal value As List(Of UInt16))
            _irobanList = value
        End Set
    End Property

    Private _renbanList As New List(Of Byte)
    ''' <summary>
    ''' Same first-appearance distinct rule, applied to Renban. The result does not show in which
    ''' Koshiban a value occurred.
    ''' </summary>
    Public Property RenbanList() As List(Of Byte)
        Get
            _renbanList.Clear()

            For Each rec As DataRecord In DataRecords
                If (rec.ControlByte.IsDLT = False AndAlso rec.ControlByte.IsOTR = False) AndAlso _
                    _renbanList.IndexOf(rec.Renban) < 0 Then
                    _renbanList.Add(rec.Renban)
                End If
            Next

            Return _renbanList
        End Get
        Private Set(ByVal value As List(Of Byte))
            _renbanList = value
        End Set
    End Property

    Private _otrPositionList As New List(Of UInteger)
    ''' <summary>
    ''' RecordSerialNum of each OTR record, in list order with duplicates kept. The DLT flag is not
    ''' tested, so a record marked both OTR and DLT appears here and also in DltPositionList.
    ''' </summary>
    Public Property OtrPositionList() As List(Of UInteger)
        Get
            _otrPositionList.Clear()

            For Each rec As DataRecord In DataRecords
                If rec.ControlByte.IsOTR Then
                    _otrPositionList.Add(rec.RecordSerialNum)
                End If
            Next

            Return _otrPositionList
        End Get
        Private Set(ByVal value As List(Of UInteger))
        End Set
    End Property

    Private _dltPositionList As New List(Of UInteger)
    ''' <summary>
    ''' RecordSerialNum of each DLT record in list order, whether or not the record is also OTR.
    ''' </summary>
    Public Property DltPositionList() As List(Of UInteger)
        Get
            _dltPositionList.Clear()

            For Each rec As DataRecord In DataRecords
                If rec.ControlByte.IsDLT Then
                    _dltPositionList.Add(rec.RecordSerialNum)
                End If
            Next
            Return _dltPositionList
        End Get
        Private Set(ByVal value As List(Of UInteger))
            _dltPositionList = value
        End Set
    End Property

    Private _eodPositionList As New List(Of UInteger)
    ''' <summary>
    ''' RecordSerialNum of each record with the EOD flag. Unlike the Koshiban, Hiban, Iroban and
    ''' Renban lists, this one does not exclude DLT and OTR records.
    ''' </summary>
    Public Property EodPositionList() As List(Of UInteger)
        Get
            _eodPositionList.Clear()

            For Each rec As DataRecord In DataRecords
                If rec.ControlByte.IsEOD Then
                    _eodPositionList.Add(rec.RecordSerialNum)
                End If
            Next

            Return _eodPositionList
        End Get
        Private Set(ByVal value As List(Of UInteger))
            _eodPositionList = value
        End Set
    End Property

    Private _eocPosition As UInteger
    ''' <summary>
    ''' Serial number of the EOC record that ended the last read, or the last serial Create
    ''' produced. Init does not reset it, so a read that reaches end of file without an EOC record
    ''' keeps the value from before that read.
    ''' </summary>
    Public Property EocPosition() As UInteger
        Get
            Return _eocPosition
        End Get
        Private Set(ByVal value As UInteger)
            _eocPosition = value
        End Set
    End Property

    Private _CgsSign As String
    ''' <summary>
    ''' Header signature text. Read checks only its first five characters. GetHeaderBytes copies
    ''' exactly the first ten ASCII bytes, so for Write it must encode to at least ten bytes, and
    ''' anything beyond ten is not written.
    ''' </summary>
    Public Property CgsSign() As String
        Get
            Return _CgsSign
        End Get
        Set(ByVal value As String)
            _CgsSign = value
        End Set
    End Property

    Private _ExtDataTypeNum As UInt16
    ''' <summary>
    ''' Two-byte header field that follows the signature. CheckTitleBlock flags any value other than
    ''' 0, and CorrectsTitleBlock sets it back to 0.
    ''' </summary>
    Public Property ExtDataTypeNum() As UInt16
        Get
            Return _ExtDataTypeNum
        End Get
        Set(ByVal value As UInt16)
            _ExtDataTypeNum = value
        End Set
    End Property


    Private _Graphics As CGSIIGraphics
    ''' <summary>
    ''' Each constructor creates this with a reference to the new instance, and the palette methods
    ''' write into its ColorPalette. Clone does not copy it, so a clone gets its own fresh one from
    ''' its constructor.
    ''' </summary>
    Public Property Graphics() As CGSIIGraphics
        Get
            Return _Graphics
        End Get
        Set(ByVal value As CGSIIGraphics)
            _Graphics = value
        End Set
    End Property

    Private _DataProblem As DataProblem
    ''' <summary>
    ''' Holds the packed findings of the last successful Read. The constructors start it at 0.
    ''' ReadForce, Create and Write never change it, and a Read that throws leaves the previous
    ''' value in place.
    ''' </summary>
    Public Property DataProblem() As DataProblem
        Get
            Return _DataProblem
        End Get
        Set(ByVal value As DataProblem)
            _DataProblem = value
        End Set
    End Property

#Region "Properties_CheckFlgs"
    ''' <summary>
    ''' CheckTitleBlock writes each IsTrue flag, and Read turns each False flag into a DataProblem
    ''' bit. The constructors set all of these flags to True except IsTrueExtDataTypeNum, which
    ''' stays False until CheckTitleBlock first runs.
    ''' </summary>
    Private _isTrueExtDataTypeNum As Boolean
    Public Property IsTrueExtDataTypeNum() As Boolean
        Get
            Return _isTrueExtDataTypeNum
        End Get
        Private Set(ByVal value As Boolean)
            _isTrueExtDataTypeNum = value
        End Set
    End Property

    Private _isTrueFileNum As Boolean
    Public Property IsTrueFileNum() As Boolean
        Get
            Return _isTrueFileNum
        End Get
        Private Set(ByVal value As Boolean)
            _isTrueFileNum = value
        End Set
    End Property

    Private _isTrueFileSerialNum As Boolean
    Public Property IsTrueFileSerialNum() As Boolean
        Get
            Return _isTrueFileSerialNum
        End Get
        Private Set(ByVal value As Boolean)
            _isTrueFileSerialNum = value
        End Set
    End Property

    Private _isTrueEOFFlg As Boolean
    Public Property IsTrueEOFFlg() As Boolean
        Get
            Return _isTrueEOFFlg
        End Get
        Private Set(ByVal value As Boolean)
            _isTrueEOFFlg = value
        End Set
    End Property

    Private _isTrueStartRecSerialNum As Boolean
    Public Property IsTrueStartRecSerialNum() As Boolean
        Get
            Return _isTrueStartRecSerialNum
        End Get
        Private Set(ByVal value As Boolean)
            _isTrueStartRecSerialNum = value
        End Set
    End Property

    Private _isTrueEndRecSerialNum As Boolean
    Public Property IsTrueEndRecSerialNum() As Boolean
        Get
            Return _isTrueEndRecSerialNum
        End Get
        Private Set(ByVal value As Boolean)
            _isTrueEndRecSerialNum = value
        End Set
    End Property

    Private _isTrueRecIndexOffset As Boolean
    ''' <summary>
    ''' This is the only IsTrue flag with a public setter; the next CheckTitleBlock call overwrites
    ''' any value set here.
    ''' </summary>
    Public Property IsTrueRecIndexOffset() As Boolean
        Get
            Return _isTrueRecIndexOffset
        End Get
        Set(ByVal value As Boolean)
            _isTrueRecIndexOffset = value
        End Set
    End Property

    Private _isTrueFileIndexOffset As Boolean
    Public Property IsTrueFileIndexOffset() As Boolean
        Get
            Return _isTrueFileIndexOffset
        End Get
        Private Set(ByVal value As Boolean)
            _isTrueFileIndexOffset = value
        End Set
    End Property

    Private _isTrueHariNum As Boolean
    Public Property IsTrueHariNum() As Boolean
        Get
            Return _isTrueHariNum
        End Get
        Private Set(ByVal value As Boolean)
            _isTrueHariNum = value
        End Set
    End Property

    Private _isTrueGyouNum As Boolean
    Public Property IsTrueGyouNum() As Boolean
        Get
            Return _isTrueGyouNum
        End Get
        Private Set(ByVal value As Boolean)
            _isTrueGyouNum = value
        End Set
    End Property

    Private _isTrueRetsuNum As Boolean
    Public Property IsTrueRetsuNum() As Boolean
        Get
            Return _isTrueRetsuNum
        End Get
        Private Set(ByVal value As Boolean)
            _isTrueRetsuNum = value
        End Set
    End Property

    Private _isTrueStdDataByteNum As Boolean
    Public Property IsTrueStdDataByteNum() As Boolean
        Get
            Return _isTrueStdDataByteNum
        End Get
        Private Set(ByVal value As Boolean)
            _isTrueStdDataByteNum = value
        End Set
    End Property

    Private _isTrueExtByteNum As Boolean
    Public Property IsTrueExtByteNum() As Boolean
        Get
            Return _isTrueExtByteNum
        End Get
        Private Set(ByVal value As Boolean)
            _isTrueExtByteNum = value
        End Set
    End Property
#End Region

#End Region


#Region "Constructors"
    ''' <summary>
    ''' Builds an empty instance: new title, record and index collections, a DataProblem of 0, the
    ''' validity flags below set to True, and then Init. Nothing is read here; call Read, ReadForce
    ''' or Create to fill it.
    ''' </summary>
    Public Sub New()
        Me.Title = New TitleBlock
        Me.DataRecords = New List(Of DataRecord)
        Me.RecordIndexes = New List(Of RecordIndex)
        Me.Haritsukai = New HaritsukaiData
        Me.TableData = New JacTableData
        Me.Graphics = New CGSIIGraphics(Me)
        Me.DataProblem = New DataProblem(0)
        Me._isTrueFileNum = True
        Me._isTrueFileSerialNum = True
        Me._isTrueEOFFlg = True
        Me._isTrueStartRecSerialNum = True
        Me._isTrueEndRecSerialNum = True
        Me._isTrueRecIndexOffset = True
        Me._isTrueFileIndexOffset = True
        Me._isTrueHariNum = True
        Me._isTrueGyouNum = True
        Me._isTrueRetsuNum = True
        Me._isTrueStdDataByteNum = True
        Me._isTrueExtByteNum = True
        Init()
    End Sub

    ''' <summary>
    ''' Same setup as the parameterless constructor, followed by a full Read in place of Init (Read
    ''' runs Init itself). Extension, signature, split-file, Koshiban order and EOC errors all
    ''' propagate out of the constructor.
    ''' </summary>
    Public Sub New(ByVal filePath As String)
        Me.Title = New TitleBlock
        Me.DataRecords = New List(Of DataRecord)
        Me.RecordIndexes = New List(Of RecordIndex)
        Me.Haritsukai = New HaritsukaiData
        Me.TableData = New JacTableData
        Me.Graphics = New CGSIIGraphics(Me)
        Me.DataProblem = New DataProblem(0)
        Me._isTrueFileNum = True
        Me._isTrueFileSerialNum = True
        Me._isTrueEOFFlg = True
        Me._isTrueStartRecSerialNum = True
        Me._isTrueEndRecSerialNum = True
        Me._isTrueRecIndexOffset = True
        Me._isTrueFileIndexOffset = True
        Me._isTrueHariNum = True
        Me._isTrueGyouNum = True
        Me._isTrueRetsuNum = True
        Me._isTrueStdDataByteNum = True
        Me._isTrueExtByteNum = True
        Me.Read(filePath)
    End Sub

    ''' <summary>
    ''' Resets only MonNum and the Koshiban buffer. The read methods replace Title and clear
    ''' DataRecords and RecordIndexes later, while EocPosition, DataProblem and the IsTrue flags are
    ''' left as they are.
    ''' </summary>
    Private Sub Init()
        Me.MonNum = 0
        Me._koshibanList.Clear()

        Return
    End Sub
#End Region

#Region "Methods"
#Region "Read"
    ''' <summary>
    ''' Parses the file at FilePath, which must already be set, in this order: header, title block,
    ''' data records up to an EOC record or end of file, then record indexes. Hard format errors
    ''' throw CGSIIException and leave this instance partly refilled. Softer findings are ORed into
    ''' problem, which becomes DataProblem only after the file is closed and CheckTitleBlock has
    ''' run.
    ''' </summary>
    Private Sub Read()
        Dim problem As Integer = 0

        Try
            ' On a missing file, FileMode.Open throws before Init runs, so nothing else on this
            ' instance changes. The Using closes the stream on every path out, including the
            ' throws below.
            Using fs As FileStream = File.Open(Me.FilePath, FileMode.Open, FileAccess.Read)

                Try
                    Init()

                    Dim readBytes(CGSII.HEADER_SIZE - 1) As Byte
                    ' Any bytes the stream cannot supply stay 0 in the new array, so a file
                    ' shorter than the header fails the signature test below.
                    fs.Read(readBytes, 0, CGSII.HEADER_SIZE)

                    'シグネチャ
                    Me.CgsSign = Encoding.ASCII.GetString(readBytes, 0, 10)
                    ' Only the first five characters must read CGSII. Characters 5 to 9 are kept
                    ' in CgsSign without a check, and ExtDataTypeNum is then read from bytes 10
                    ' and 11 with BitConverter.
                    If Me.CgsSign.Substring(0, 5) <> "CGSII" Then
                        Throw New CGSIIException(CGSIIException.CGSE_CGSII_CGSSIGN)
                    End If

                    '拡張データ形式
                    Me.ExtDataTypeNum = BitConverter.ToUInt16(readBytes, 10)

                    'タイトルブロック
                    ReDim readBytes(TitleBlock.TITLEBLOCK_SIZE - 1)
                    ' The title block is fixed at 98 bytes, so records start at offset 110
                    ' (HEADER_SIZE + TITLEBLOCK_SIZE), the base of every RecIndexOffset calculation.
                    fs.Read(readBytes, 0, TitleBlock.TITLEBLOCK_SIZE)

                    ' Every later step depends on this block: RecordByteNum sizes each record, and
                    ' JacType, GyouNum and RetsuNum select the table data.
                    Me.Title = New TitleBlock(readBytes)

                    ' A FileNum above 1 aborts the read, while 0 and 1 continue. CheckTitleBlock
                    ' later flags 1 as a problem, which leaves 0 as the only clean value.
                    If Me.Title.FileNum > 1 Then
                        Throw New CGSIIException(CGSIIException.CGSE_SPLIT_FILE_MODE)
                    End If

                    Dim recordByteNum As UInt16 = Me.Title.RecordByteNum

                    'テーブルデータ
                    Dim table As New JacTable(JacTable.DefaultFilePath)
                    ' The JacTable file is opened at its default path on every read. Unlike
                    ' ReadForce, any exception from this lookup aborts the read.
                    Me.TableData = table.GetTableData(Me.Title.JacType, recordByteNum, Me.Title.GyouNum, Me.Title.RetsuNum)

                    '葉突穴位置情報計算
                    Dim isCalced As Boolean = False
                    ' One hole list is computed for the whole file and passed to every record
                    ' below. If TableData is Nothing or CalcHoleHaribans throws, the exception is
                    ' swallowed and the records get no HoleHaribans.
                    Dim haribanList As List(Of UInt16) = Nothing
                    If Not Me.TableData Is Nothing Then
                        Try
                            haribanList = HaritsukaiData.CalcHoleHaribans(Me.TableData.JacType, Me.TableData.KuchiNum, _
                                                     Me.TableData.GyouNum, Me.TableData.RetsuNum)
                            isCalced = True
                        Catch ex As Exception
                        End Try
                    End If

                    'データレコード
                    Me.DataRecords.Clear()
                    ' The buffer is sized once from RecordByteNum and refilled for every record.
                    ReDim readBytes(recordByteNum - 1)
                    Dim prevKoshiban As UInteger = 0
                    ' Starts at 0, so the first record is expected to carry serial 1.
                    Dim prevSerialNum As UInteger = 0
                    Dim prevRenban As Byte = 0
                    Dim isContinueEocOldFile As Boolean = False
                    Dim isEocOldFile As Boolean = False
                    Dim eocProblem As Integer = 0

                    ' The loop runs while a full record can be read. A final read that returns
                    ' fewer than RecordByteNum bytes ends it without creating a record. Without an
                    ' EOC record the loop consumes the rest of the file, so index entries after
                    ' the data are read by the second loop only when an EOC record stops this one.
                    While fs.Read(readBytes, 0, recordByteNum) = recordByteNum
                        Dim rec As New DataRecord(readBytes)
                        Me.DataRecords.Add(rec)

                        If isEocOldFile Then
                            '明示的な終了位置が不明な旧仕様ファイル 終了判定処理

                            If rec.RecordSerialNum <> prevSerialNum + 1 Then
                                If prevSerialNum = Me.EocPosition Then   'TRUE -> EOC終了, FALSE -> その他エラー
                                    eocProblem = 2
                                ElseIf prevSerialNum = Me.Title.EndRecSerialNum Then
                                    eocProblem = 3
                                Else
                                    eocProblem = 4
                                End If

                                Exit While
                            Else
                                prevSerialNum = rec.RecordSerialNum
                            End If

                            Continue While
                        ElseIf isContinueEocOldFile Then
                            '開始レコードシリアル番号の確認
                            If rec.RecordSerialNum <> Me.Title.StartRecSerialNum Then
                                problem = problem Or ProblemType.StartSerialNum
                            End If

                            isContinueEocOldFile = False
                        End If

                        'データレコードのチェック開始
                        If isCalced Then
                            rec.HoleHaribans = haribanList
                        End If
                        ' Each serial must be exactly one more than the previous record's, DLT and
                        ' OTR records included. A gap sets only the RecSerialNumContinuity bit and
                        ' the read continues. The check then resumes from the actual serial, so 1,
                        ' 2, 5, 6 is reported once.
                        If rec.RecordSerialNum <> prevSerialNum + 1 Then
                            problem = problem Or ProblemType.RecSerialNumContinuity  'RecSerial不連続
                        End If
                        prevSerialNum = rec.RecordSerialNum

                        ' Only records that are neither DLT nor OTR count toward MonNum and take
                        ' part in the Renban and Koshiban checks.
                        If rec.ControlByte.IsDLT = False AndAlso _
                            rec.ControlByte.IsOTR = False Then
                            Me._monNum += 1
                            ' A Renban of 0 or 1 is accepted without comparison, which lets the
                            ' count restart at each Koshiban. Any larger Renban must be one more
                            ' than the previous counted record's: 1, 2, 3, 1, 2 passes, while 1,
                            ' 2, 4 sets the RenbanContinuity bit.
                            If rec.Renban > 1 AndAlso rec.Renban <> prevRenban + 1 Then
                                problem = problem Or ProblemType.RenbanContinuity '連番不連続
                            End If
                            prevRenban = rec.Renban
                            ' Among counted records, Koshiban may repeat or rise but never fall.
                            ' For example 3, 3, 4, 2 throws CGSE_CGSII_KOSHIBANDECREASE and
                            ' abandons the whole read, unlike the serial and Renban findings.
                            If rec.Koshiban < prevKoshiban Then
                                Throw New CGSIIException(CGSIIException.CGSE_CGSII_KOSHIBANDECREASE)
                            ElseIf rec.Koshiban > prevKoshiban Then
                                prevKoshiban = rec.Koshiban

                            End If
                        End If

                        ' Any EOC record ends the data section. When its serial equals the title's
                        ' EndRecSerialNum, the read continues normally with EocPosition set to
                        ' that serial.
                        If rec.ControlByte.IsEOC Then
                            ' A mismatch makes Read throw CGSE_CGSII_UNCLEAREOC after the loop.
                            ' Traced through the code, an EOC at serial 120 with EndRecSerialNum
                            ' 100 exits here with code 1. An EOC at serial 80 with EndRecSerialNum
                            ' 100 stores EocPosition 80 and leaves the loop, and because
                            ' prevSerialNum is also 80 the check after the loop picks code 2.
                            If Me.Title.EndRecSerialNum <> rec.RecordSerialNum Then
                                isEocOldFile = True

                                If Me.Title.EndRecSerialNum < rec.RecordSerialNum Then
                                    eocProblem = 1
                                    Exit While
                                End If
                            End If

                            Me.EocPosition = rec.RecordSerialNum
                            Exit While
                        ElseIf fs.Length = fs.Position Then
                            ' End of file reached without any EOC record; EocPosition keeps its
                            ' value from before this read.
                            Exit While
                        End If
                    End While

                    If isEocOldFile Then
                        If eocProblem = 0 Then
                            If prevSerialNum = Me.EocPosition Then   'TRUE -> EOC終了, FALSE -> その他エラー
                                eocProblem = 2
                            ElseIf prevSerialNum = Me.Title.EndRecSerialNum Then
                                eocProblem = 3
                            Else
                                eocProblem = 4
                            End If
                        End If

                        ' The code is appended as six digits in parentheses after the constant
                        ' message, for example (000002).
                        Throw New CGSIIException(CGSIIException.CGSE_CGSII_UNCLEAREOC & " (" & eocProblem.ToString("000000") & ")")
                    End If

                    'レコードインデックス
                    Me.RecordIndexes.Clear()
                    ' Index entries are read from wherever the data loop stopped, until a short
                    ' read or end of file. Their position is not compared with
                    ' Title.RecIndexOffset here; CheckTitleBlock compares that offset only with
                    ' the value computed from the record count.
                    ReDim readBytes(RecordIndex.RECORDINDEX_SIZE - 1)
                    While fs.Read(readBytes, 0, RecordIndex.RECORDINDEX_SIZE) = RecordIndex.RECORDINDEX_SIZE
                        Dim ri As New RecordIndex(readBytes)
                        Me.RecordIndexes.Add(ri)

                        If fs.Length = fs.Position Then
                            Exit While
                        End If
                    End While

                Catch ex As Exception
                    ' Rethrowing inside the Using means the file is closed as the exception
                    ' leaves, and the findings gathered in problem are discarded.
                    Throw ex
                End Try
            End Using
        Catch ex As Exception
            Throw ex
        End Try

        ' DataProblem packs every finding into one Integer. The title checks add 1 for
        ' ExtDataTypeNum, 2 for FileNum, 4 for FileSerialNum, 8 for EOFFlg, 16 for StartRecSerialNum,
        ' 32 for EndRecSerialNum, 64 for RecIndexOffset, 128 for FileIndexOffset, 256 for HariNum,
        ' 512 for GyouNum, 1024 for RetsuNum, 2048 for StdDataByteNum and 4096 for ExtByteNum. The
        ' record loop adds 65536 for a serial gap and 262144 for a renban gap. These checks run
        ' only after the file is closed and only if parsing did not throw. CheckTitleBlock reads
        ' DataRecords(0) and TableData, so a file with no complete data record, or with no table
        ' data, fails here instead.
        If CheckTitleBlock() = False Then
            ' A FileNum above 1 has already thrown, so the CheckTitleBlock call just made wrote
            ' every flag tested here, and each one reflects this file.
            If Me.IsTrueExtDataTypeNum = False Then
                problem = problem Or ProblemType.ExtDataTypeNum
            End If

            If Me.IsTrueFileNum = False Then
                problem = problem Or ProblemType.FileNum
            End If
            If Me.IsTrueFileSerialNum = False Then
                problem = problem Or ProblemType.FileSerialNum
            End If
            If Me.IsTrueEOFFlg = False Then
                problem = problem Or ProblemType.EOFFlg
            End If

            If Me.IsTrueFileIndexOffset = False Then
                problem = problem Or ProblemType.FileIndexOffset
            End If
            If Me.IsTrueStartRecSerialNum = False Then
                problem = problem Or ProblemType.StartSerialNum
            End If
            If Me.IsTrueEndRecSerialNum = False Then
                problem = problem Or ProblemType.EndSerialNum
            End If
            If Me.IsTrueRecIndexOffset = False Then
                problem = problem Or ProblemType.RecordIndexOffset
            End If
            If Me.IsTrueHariNum = False Then
                problem = problem Or ProblemType.HariNum
            End If
            If Me.IsTrueGyouNum = False Then
                problem = problem Or ProblemType.GyouNum
            End If
            If Me.IsTrueRetsuNum = False Then
                problem = problem Or ProblemType.RetsuNum
            End If
            If Me.IsTrueStdDataByteNum = False Then
                problem = problem Or ProblemType.StdDataByteNum
            End If
            If Me.IsTrueExtByteNum = False Then
                problem = problem Or ProblemType.ExtByteNum
            End If
        End If

        ' Reached only when parsing and CheckTitleBlock have completed; an exception anywhere
        ' above leaves the earlier DataProblem untouched.
        Me.DataProblem = New DataProblem(problem)
    End Sub

    ''' <summary>
    ''' Public entry point. It checks the extension, stores the absolute path and parses; only after
    ''' a successful parse can it save the folder in settings.
    ''' </summary>
    Public Sub Read(ByVal filePath As String)

        ' Compares the last four characters with .CGS, ignoring case. A path shorter than four
        ' characters makes Substring throw ArgumentOutOfRangeException instead of CGSIIException.
        If filePath.Substring(filePath.Length - 4, 4).ToUpper <> ".CGS" Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_INVALID_EXTENSION)
        End If

        ' GetFullPath resolves a relative path against the current directory at this moment, so
        ' later directory changes do not affect FilePath. FilePath is set before parsing, so it
        ' names the file even when Read throws.
        Me.FilePath = Path.GetFullPath(filePath)
        Read()

        'フォルダパスを記録
        If CGSIISettings.GetBoolean(CGSIISettings.SaveFlags.LastCGSIIDirPathMode) Then
            ' Saves the directory of filePath as passed, not of the resolved FilePath, so a
            ' relative argument stores a relative folder.
            CGSIISettings.SetString(CGSIISettings.DataCategory.CGSIIDirPath, Path.GetDirectoryName(filePath))
        End If

        Return
    End Sub
#End Region

#Region "ReadForce"
    ''' <summary>
    ''' Lenient counterpart of Read, with the same layout and signature test. It accepts any
    ''' FileNum, ignores a failed table lookup and skips the serial, Renban and Koshiban order
    ''' checks. It stops at the first EOC whatever the title's end serial, and it neither runs
    ''' CheckTitleBlock nor changes DataProblem.
    ''' </summary>
    Private Sub ReadForce()
        Try
            Using fs As FileStream = File.Open(Me.FilePath, FileMode.Open, FileAccess.Read)

                Try
                    Init()

                    Dim readBytes(CGSII.HEADER_SIZE - 1) As Byte
                    fs.Read(readBytes, 0, CGSII.HEADER_SIZE)

                    'シグネチャ
                    Me.CgsSign = Encoding.ASCII.GetString(readBytes, 0, 10)
                    If Me.CgsSign.Substring(0, 5) <> "CGSII" Then
                        Throw New CGSIIException(CGSIIException.CGSE_CGSII_CGSSIGN)
                    End If

                    '拡張データ形式
                    Me.ExtDataTypeNum = BitConverter.ToUInt16(readBytes, 10)

                    'タイトルブロック
                    ReDim readBytes(TitleBlock.TITLEBLOCK_SIZE - 1)
                    fs.Read(readBytes, 0, TitleBlock.TITLEBLOCK_SIZE)

                    Me.Title = New TitleBlock(readBytes)
                    Dim recordByteNum As UInt16 = Me.Title.RecordByteNum

                    'テーブルデータ
                    Try
                        ' A failed lookup is swallowed, and TableData keeps whatever it held
                        ' before this call, which may come from an earlier file or from the
                        ' constructor.
                        Dim table As New JacTable(JacTable.DefaultFilePath)
                        Me.TableData = table.GetTableData(Me.Title.JacType, recordByteNum, Me.Title.GyouNum, Me.Title.RetsuNum)
                    Catch
                    End Try

                    '葉突穴位置情報計算
                    Dim isCalcedHole As Boolean = False
                    Dim haribanList As List(Of UInt16) = Nothing
                    ' Same hole computation as in Read, so every record again receives the outcome
                    ' of a single CalcHoleHaribans call.
                    If Not Me.TableData Is Nothing Then
                        Try
                            haribanList = HaritsukaiData.CalcHoleHaribans(Me.TableData.JacType, Me.TableData.KuchiNum, _
                                                     Me.TableData.GyouNum, Me.TableData.RetsuNum)
                            isCalcedHole = True

                        Catch ex As Exception

                        End Try
                    End If

                    'データレコード
                    Me.DataRecords.Clear()
                    ReDim readBytes(recordByteNum - 1)
                    Dim prevKoshiban As UInteger = 0
                    ' Same fixed-size loop as in Read: without an EOC record, the rest of the file
                    ' is taken as records.
                    While fs.Read(readBytes, 0, recordByteNum) = recordByteNum
                        Dim rec As New DataRecord(readBytes)
                        Me.DataRecords.Add(rec)

                        If isCalcedHole Then
                            rec.HoleHaribans = haribanList
                        End If

                        ' MonNum counts the same records as in Read. The Koshiban comparison below
                        ' raises nothing, so falling Koshibans are loaded as they are.
                        If rec.ControlByte.IsDLT = False AndAlso _
                            rec.ControlByte.IsOTR = False Then
                            Me._monNum += 1

                            If rec.Koshiban > prevKoshiban Then
                                prevKoshiban = rec.Koshiban
                            End If
                        End If

                        ' The EOC serial becomes EocPosition with no comparison against
                        ' Title.EndRecSerialNum, so files that Read rejects for an unclear end
                        ' still load here.
                        If rec.ControlByte.IsEOC Then
                            Me.EocPosition = rec.RecordSerialNum
                            Exit While
                        ElseIf fs.Length = fs.Position Then
                            Exit While
                        End If
                    End While

                    'レコードインデックス
                    Me.RecordIndexes.Clear()
                    ReDim readBytes(RecordIndex.RECORDINDEX_SIZE - 1)
                    While fs.Read(readBytes, 0, RecordIndex.RECORDINDEX_SIZE) = RecordIndex.RECORDINDEX_SIZE
                        Dim ri As New RecordIndex(readBytes)
                        Me.RecordIndexes.Add(ri)

                        If fs.Length = fs.Position Then
                            Exit While
                        End If
                    End While

                Catch ex As Exception
                    Throw ex
                End Try
            End Using
        Catch ex As Exception
            Throw ex
        End Try

        Return
    End Sub

    ''' <summary>
    ''' Uses Path.GetExtension, so a short path or a path without an extension reaches the
    ''' comparison and gets CGSIIException rather than an index error. FilePath keeps the path as
    ''' given, and the folder setting is not updated.
    ''' </summary>
    Public Sub ReadForce(ByVal filePath As String)

        If Path.GetExtension(filePath).ToUpper <> ".CGS" Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_INVALID_EXTENSION)
        End If

        Me.FilePath = filePath
        ReadForce()
        Return
    End Sub
#End Region

#Region "Write"
    ''' <summary>
    ''' Serializes this instance to filePath and needs at least one record. With correctsData left
    ''' True, NormalizeDatas first rewrites EOC flags, serials, Renban and title fields on this
    ''' instance, so the in-memory data changes even if writing later fails. Records are written in
    ''' list order, DLT and OTR ones included.
    ''' </summary>
    Public Sub Write(ByVal filePath As String, Optional ByVal correctsData As Boolean = True)

        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' The bytes are gathered in memory and the file is replaced only once they are complete. An
        ' exception part-way therefore leaves an existing file as it was, and FilePath keeps its
        ' old value.
        Using fs As New MemoryStream
            Try
                ' Normalization runs before any bytes are produced, so if it throws, nothing is
                ' written.
                If correctsData Then
                    'データ整形
                    NormalizeDatas()
                End If

                'ヘッダ
                Dim bin As Byte() = GetHeaderBytes()
                fs.Write(bin, 0, bin.Count)

                'タイトルブロック
                bin = Me.Title.GetBytes()
                fs.Write(bin, 0, bin.Count)

                'データレコード
                For i As Integer = 0 To Me.DataRecords.Count - 1
                    bin = DataRecords(i).GetBytes()
                    fs.Write(bin, 0, bin.Count)
                Next

                'レコードインデックス
                If CGSIISettings.GetBoolean(CGSIISettings.SaveFlags.WritesRecordIndex) Then
                    ' CreateRecordIndex replaces RecordIndexes with freshly computed entries
                    ' before they are written. With the setting off, no index is written even if
                    ' RecordIndexes holds entries. CorrectsTitleBlock reads the same setting, so
                    ' with correctsData True the title's index offset agrees with what is written
                    ' here.
                    CreateRecordIndex()

                    For i As Integer = 0 To Me.RecordIndexes.Count - 1
                        bin = RecordIndexes.Item(i).GetBytes()
                        fs.Write(bin, 0, bin.Count)
                    Next
                End If

                ' WriteAllBytes creates or overwrites the target file in one call.
                File.WriteAllBytes(filePath, fs.ToArray())
                Me.FilePath = filePath

            Catch ex As Exception
                Throw ex
            End Try
        End Using

        Return
    End Sub
#End Region

#Region "Create"
    ''' <summary>
    ''' Fills the Hiban array with 1, 2, 3 ... up to monNumPerOneKoshi, used for every Koshiban; for
    ''' example, 4 per Koshiban gives Hibans 1, 2, 3, 4 repeated. A count above 255 makes the
    ''' conversion of i + 1 to Byte overflow.
    ''' </summary>
    Public Sub Create(ByVal jacType As JacType, _
                      ByVal hariNum As UInt16, ByVal gyouNum As UInt16, _
                      ByVal retsuNum As UInt16, ByVal garaName As String, _
                      ByVal koshiNum As Integer, ByVal monNumPerOneKoshi As Integer, _
                      Optional ByVal hasIndex As Boolean = False)
        Dim hiban(monNumPerOneKoshi - 1) As Byte
        For i As Integer = 0 To monNumPerOneKoshi - 1
            hiban(i) = i + 1
        Next
        Create(jacType, hariNum, gyouNum, retsuNum, garaName, koshiNum, monNumPerOneKoshi, hiban, hasIndex)
    End Sub

    ''' <summary>
    ''' Rebuilds this instance as koshiNum × monNumPerOneKoshi new records numbered in
    ''' Koshiban-major order, with a title block whose counts and offsets agree with them. Title and
    ''' DataRecords are replaced by new objects. RecordIndexes is replaced only when hasIndex is
    ''' True, and FilePath and DataProblem are left as they were.
    ''' </summary>
    Public Sub Create(ByVal jacType As JacType, _
                      ByVal hariNum As UInt16, ByVal gyouNum As UInt16, _
                      ByVal retsuNum As UInt16, ByVal garaName As String, _
                      ByVal koshiNum As Integer, ByVal monNumPerOneKoshi As Integer, _
                      ByVal hibanArray As Byte(), _
                       Optional ByVal hasIndex As Boolean = False)
        ' hibanArray(j) is read for every position j in a Koshiban, so its length must equal
        ' monNumPerOneKoshi. A mismatch throws a CGSIIException created without arguments.
        If monNumPerOneKoshi <> hibanArray.Count Then
            Throw New CGSIIException
        End If
        If LBound(hibanArray) <> 0 OrElse UBound(hibanArray) <> monNumPerOneKoshi - 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_ARRAYRANGE)
        End If

        ' Exactly ten characters, the number of signature bytes that GetHeaderBytes copies.
        Me.CgsSign = "CGSII1.00 "
        Me.ExtDataTypeNum = 0

        Me.Title = New TitleBlock
        Me.DataRecords = New List(Of DataRecord)
        If hasIndex Then
            Me.RecordIndexes = New List(Of RecordIndex)
        End If

        Me.Title.GaraName = garaName
        Me.Title.HariNum = hariNum
        Me.Title.JacType = jacType
        Me.Title.GyouNum = gyouNum
        ' RecordByteNum below takes GyouNum × RetsuNum bits, rounds up to whole bytes and adds 15.
        ' For example, 8 × 100 = 800 bits gives ((800 - 1) \ 8) + 1 = 100 bytes and a
        ' RecordByteNum of 115. StdDataByteNum is later set to the same value.
        Me.Title.RetsuNum = retsuNum

        'レコードバイト数
        Me.Title.RecordByteNum = (((gyouNum * retsuNum) - 1) \ 8) + 1 + 15
        Me.Title.UserData = ""
        Me.Title.FileNum = 0
        Me.Title.FileSerialNum = 0
        Me.Title.EOFFlg = True
        ' Serials run from 1 to EndRecSerialNum, which equals the total record count; 10 Koshibans
        ' × 4 gives 40.
        Me.Title.StartRecSerialNum = 1
        'レコードシリアルナンバーの終了位置=越数*一幅あたりの番数
        Me.Title.EndRecSerialNum = koshiNum * monNumPerOneKoshi

        ' With an index, the offset points just past the last record: 12 + 98 + 115 × 40 = 4710 in
        ' the example above. This is the same formula CheckTitleBlock and CorrectsTitleBlock
        ' apply; without an index the offset is 0.
        If hasIndex Then
            'レコードインデックス位置=ヘッダ(12)+タイトルブロック(98)+レコードバイト数*データ数
            Me.Title.RecIndexOffset = HEADER_SIZE + TitleBlock.TITLEBLOCK_SIZE + Me.Title.RecordByteNum * Me.Title.EndRecSerialNum
        Else
            Me.Title.RecIndexOffset = 0
        End If
        Me.Title.FileIndexOffset = 0
        Me.Title.StdDataByteNum = Me.Title.RecordByteNum
        Me.Title.ExtByteNum = 0

        'テーブルデータ
        Dim table As New JacTable(JacTable.DefaultFilePath)
        ' Unlike in ReadForce, a failing lookup throws out of Create, after Title and DataRecords
        ' have already been replaced.
        Me.TableData = table.GetTableData(Me.Title.JacType, Me.Title.RecordByteNum, gyouNum, retsuNum)

        '葉突穴位置情報計算
        Dim isCalcedHole As Boolean = False
        Dim haribanList As New List(Of UInt16)
        If Not Me.TableData Is Nothing Then
            Try
                haribanList = HaritsukaiData.CalcHoleHaribans(Me.TableData.JacType, Me.TableData.KuchiNum, _
                                         Me.TableData.GyouNum, Me.TableData.RetsuNum)
                isCalcedHole = True
            Catch ex As Exception
            End Try
        End If

        '作成
        For i As Integer = 0 To koshiNum - 1
            ' Index i counts Koshibans and j counts positions inside one Koshiban. The second
            ' argument to DataRecord, j + i × monNumPerOneKoshi + 1, runs 1, 2, 3 ... over all
            ' records; with 4 per Koshiban, i = 2 and j = 1 give 10. The next two arguments are i
            ' + 1 and j + 1, and the Hiban comes from hibanArray(j).
            For j As Integer = 0 To monNumPerOneKoshi - 1
                Dim cb As ControlByteData
                ' Only the very last record gets the other ControlByteData argument and IsEOC.
                ' Exactly one EOC therefore exists, on serial EndRecSerialNum, which is the value
                ' EocPosition receives below.
                If i = koshiNum - 1 AndAlso j = monNumPerOneKoshi - 1 Then
                    cb = New ControlByteData(128)
                Else
                    cb = New ControlByteData(0)
                End If
                Dim dr As New DataRecord(cb, j + i * monNumPerOneKoshi + 1, _
                      i + 1, j + 1, _
                      hibanArray(j), 0, 0, Me.Title.RecordByteNum)
                If i = koshiNum - 1 AndAlso j = monNumPerOneKoshi - 1 Then
                    dr.ControlByte.IsEOC = True
                End If
                If isCalcedHole Then
                    dr.HoleHaribans = haribanList
                End If
                Me.DataRecords.Add(dr)
            Next
        Next

        If hasIndex Then
            ' Runs only after all records exist, because CreateRecordIndex looks records up by
            ' serial number.
            CreateRecordIndex()
        End If

        Me.MonNum = koshiNum * monNumPerOneKoshi
        Me.DataNum = Me.MonNum

        Me.KoshibanList.Clear()
        For i As Integer = 0 To koshiNum - 1
            Me._koshibanList.Add(i + 1)
        Next

        ' Matches the serial of the last record, which carries the EOC flag.
        Me.EocPosition = Me.Title.EndRecSerialNum

        For i As Integer = 0 To monNumPerOneKoshi - 1
            Me.HibanList.Add(hibanArray(i))
        Next

        Return
    End Sub

    ''' <summary>
    ''' Takes JacType, HariNum, GyouNum and RetsuNum from an existing JacTableData. A Nothing
    ''' argument throws CGSE_JACTABLEDATA_NULL before this instance changes. Hibans default to 1, 2,
    ''' 3 ... as in the first overload.
    ''' </summary>
    Public Sub Create(ByRef jacTableData As JacTableData, _
                      ByVal garaName As String, _
                      ByVal koshiNum As Integer, ByVal monNumPerOneKoshi As Integer, _
                      Optional ByVal hasIndex As Boolean = False)
        If IsNothing(jacTableData) Then
            Throw New CGSIIException(CGSIIException.CGSE_JACTABLEDATA_NULL)
        End If

        Create(jacTableData.JacType, jacTableData.HariNum, jacTableData.GyouNum, jacTableData.RetsuNum, _
               garaName, koshiNum, monNumPerOneKoshi, hasIndex)
        Return
    End Sub

    ''' <summary>
    ''' Same as the overload above, but with explicit Hibans passed unchanged to the main Create.
    ''' </summary>
    Public Sub Create(ByRef jacTableData As JacTableData, _
                      ByVal garaName As String, _
                       ByVal koshiNum As Integer, ByVal monNumPerOneKoshi As Integer, _
                       ByVal hibanArray As Byte(), _
                      Optional ByVal hasIndex As Boolean = False)
        If IsNothing(jacTableData) Then
            Throw New CGSIIException(CGSIIException.CGSE_JACTABLEDATA_NULL)
        End If

        Create(jacTableData.JacType, jacTableData.HariNum, jacTableData.GyouNum, jacTableData.RetsuNum, _
               garaName, koshiNum, monNumPerOneKoshi, hibanArray, hasIndex)
        Return
    End Sub

#End Region

    ''' <summary>
    ''' Builds a new CGSII through the parameterless constructor. It copies the header values,
    ''' FilePath, MonNum, EocPosition and the Koshiban buffer, and copies Title, every record, every
    ''' index entry, Haritsukai and TableData through their own Clone methods. Graphics, DataProblem
    ''' and the IsTrue flags come from the new instance's constructor.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim copy As New CGSII()
        copy.CgsSign = Me.CgsSign
        copy.ExtDataTypeNum = Me.ExtDataTypeNum
        copy.FilePath = Me.FilePath
        copy.MonNum = Me.MonNum

        ' The buffer is copied field to field because Equals compares _koshibanList directly. The
        ' other derived lists are rebuilt from the copy's records whenever they are next read.
        For Each kb As UInteger In Me._koshibanList
            copy._koshibanList.Add(kb)
        Next
        For Each h As Byte In Me.HibanList
            copy.HibanList.Add(h)
        Next
        For Each i As UInt16 In Me.IrobanList
            copy.IrobanList.Add(i)
        Next

        For Each otr As UInteger In Me.OtrPositionList
            copy.OtrPositionList.Add(otr)
        Next
        For Each dlt As UInteger In Me.DltPositionList
            copy.DltPositionList.Add(dlt)
        Next
        For Each eod As UInteger In Me.EodPositionList
            copy.EodPositionList.Add(eod)
        Next

        copy.EocPosition = Me.EocPosition

        copy.Title = CType(Me.Title.Clone, TitleBlock)

        ' Records and indexes are added one by one in the same order, so SequenceEqual in Equals
        ' can line them up.
        For i As Integer = 0 To Me.DataRecords.Count - 1
            copy.DataRecords.Add(CType(Me.DataRecords(i).Clone, DataRecord))
        Next

        For i As Integer = 0 To Me.RecordIndexes.Count - 1
            copy.RecordIndexes.Add(CType(Me.RecordIndexes(i).Clone, RecordIndex))
        Next

        copy.Haritsukai = CType(Me.Haritsukai.Clone, HaritsukaiData)
        copy.TableData = CType(Me.TableData.Clone, JacTableData)

        Return copy
    End Function

    ''' <summary>
    ''' Compares the header values, FilePath, the derived lists, EocPosition, Title, and the record
    ''' and index lists element by element through each element's Equals. TableData, Haritsukai,
    ''' MonNum, DataProblem and the IsTrue flags take no part.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Nothing, or an obj that is not a CGSII, gives False. A CgsSign or FilePath of Nothing on
        ' this instance throws NullReferenceException.
        Dim other As CGSII = TryCast(obj, CGSII)
        If other Is Nothing Then Return False

        If Not Me.CgsSign.Equals(other.CgsSign) Then
            Return False
        End If
        If Me.ExtDataTypeNum <> other.ExtDataTypeNum Then
            Return False
        End If
        If Not Me.FilePath.Equals(other.FilePath) Then
            Return False
        End If

        ' Each side's _koshibanList is compared as it was last filled, whereas HibanList and the
        ' other lists below are first rebuilt from the records by their getters.
        If Not Me._koshibanList.SequenceEqual(other._koshibanList) Then
            Return False
        End If
        If Not Me.HibanList.SequenceEqual(other.HibanList) Then
            Return False
        End If
        If Not Me.IrobanList.SequenceEqual(other.IrobanList) Then
            Return False
        End If

        If Not Me.OtrPositionList.SequenceEqual(other.OtrPositionList) Then
            Return False
        End If
        If Not Me.DltPositionList.SequenceEqual(other.DltPositionList) Then
            Return False
        End If
        If Not Me.EodPositionList.SequenceEqual(other.EodPositionList) Then
            Return False
        End If

        If Not Me.EocPosition.Equals(other.EocPosition) Then
            Return False
        End If

        If Not Me.Title.Equals(other.Title) Then
            Return False
        End If

        If Not Me.DataRecords.SequenceEqual(other.DataRecords) Then
            Return False
        End If
        If Not Me.RecordIndexes.SequenceEqual(other.RecordIndexes) Then
            Return False
        End If

        Return True
    End Function

#Region "Get..."
    ''' <summary>
    ''' 指定の針番を通るデータレコードのシリアル番号を取得する
    ''' </summary>
    ''' <param name="stopHariban"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStopPositions(ByVal stopHariban As UInt16) As List(Of UInteger)
        ' Scans every record, DLT and OTR included, and collects in list order the serial numbers
        ' whose bit stopHariban - 1 is set. Haribans are one-based, so 1 tests bit 0, and an empty
        ' result means no record sets that bit.
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        Dim positions As New List(Of UInteger)

        For i As Integer = 0 To Me.DataRecords.Count - 1
            If Me.DataRecords(i).GetBit(stopHariban - 1) Then
                positions.Add(Me.DataRecords(i).RecordSerialNum)
            End If
        Next

        Return positions
    End Function

    ''' <summary>
    ''' レコードシリアル番号に対応するレコードを返す
    ''' </summary>
    ''' <param name="serialNum">レコードシリアル番号</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDataRecordsFromSerialNum(ByVal serialNum As UInteger) As List(Of DataRecord)
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' FindAll keeps list order, returns every record with that serial when there are
        ' duplicates, and gives an empty list rather than Nothing when none matches.
        ' CreateRecordIndex and CheckRecordIndex take Item(0) of the result, which throws when it
        ' is empty.
        Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].RecordSerialNum = serialNum)
    End Function

    ''' <summary>
    ''' 指定の越番に対応するレコードを返す
    ''' </summary>
    ''' <param name="koshiban">越番</param>
    ''' <returns></returns>
    ''' <remarks>DLTレコードを含む</remarks>
    Public Function GetDataRecordsFromKoshiban(ByVal koshiban As UInteger) As List(Of DataRecord)
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' No control byte is tested, so DLT and OTR records with this Koshiban are included.
        Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Koshiban = koshiban)
    End Function

    ''' <summary>
    ''' Both ends are inclusive, and a start above the end gives an empty list. Odd and Even test
    ''' the Koshiban value itself: range 1 to 6 with Even keeps records in Koshibans 2, 4 and 6. DLT
    ''' and OTR records are included.
    ''' </summary>
    Public Function GetDataRecordsFromKoshiban(ByVal startKoshiban As UInteger, ByVal endKoshiban As UInteger, _
                                               Optional ByVal koshibanCondition As KoshibanCondition = KoshibanCondition.All) As List(Of DataRecord)
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        If koshibanCondition = KoshibanCondition.Odd Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Koshiban >= startKoshiban AndAlso _
                         [record].Koshiban <= endKoshiban AndAlso _
                         [record].Koshiban Mod 2 = 1)
        ElseIf koshibanCondition = KoshibanCondition.Even Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Koshiban >= startKoshiban AndAlso _
                         [record].Koshiban <= endKoshiban AndAlso _
                         [record].Koshiban Mod 2 = 0)
        Else
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Koshiban >= startKoshiban AndAlso _
                        [record].Koshiban <= endKoshiban)
        End If
    End Function

    ''' <summary>
    ''' 連番に対応するレコードを返す
    ''' </summary>
    ''' <param name="renban">連番数</param>
    ''' <returns></returns>
    ''' <remarks>DLTレコードを含まない</remarks>
    Public Function GetDataRecordsFromRenban(ByVal renban As Byte, _
                                             Optional ByVal koshibanCondition As KoshibanCondition = KoshibanCondition.All) As List(Of DataRecord)
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' No control byte is tested, so DLT and OTR records with a matching Renban are returned
        ' too. Odd and Even select on the record's Koshiban, not on the Renban.
        If koshibanCondition = KoshibanCondition.Odd Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Renban = renban AndAlso _
                         [record].Koshiban Mod 2 = 1)
        ElseIf koshibanCondition = KoshibanCondition.Even Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Renban = renban AndAlso _
                         [record].Koshiban Mod 2 = 0)
        Else
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Renban = renban)
        End If
    End Function
    ''' <summary>
    ''' Adds an inclusive Koshiban range to the Renban match; the Odd and Even tests still apply to
    ''' Koshiban.
    ''' </summary>
    Public Function GetDataRecordsFromRenban(ByVal renban As Byte, ByVal startKoshiban As UInteger, _
                                             ByVal endKoshiban As UInteger, _
                                             Optional ByVal koshibanCondition As KoshibanCondition = KoshibanCondition.All) As List(Of DataRecord)
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        If koshibanCondition = KoshibanCondition.Odd Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Renban = renban AndAlso _
                                          [record].Koshiban >= startKoshiban AndAlso _
                                          [record].Koshiban <= endKoshiban AndAlso _
                                          [record].Koshiban Mod 2 = 1)
        ElseIf koshibanCondition = KoshibanCondition.Even Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Renban = renban AndAlso _
                                          [record].Koshiban >= startKoshiban AndAlso _
                                          [record].Koshiban <= endKoshiban AndAlso _
                                          [record].Koshiban Mod 2 = 0)
        Else
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Renban = renban AndAlso _
                                          [record].Koshiban >= startKoshiban AndAlso _
                                          [record].Koshiban <= endKoshiban)
        End If
    End Function

    ''' <summary>
    ''' 杼番に対応するレコードを返す
    ''' </summary>
    ''' <param name="hiban">杼番</param>
    ''' <returns></returns>
    ''' <remarks>DLTレコードを含まない</remarks>
    Public Function GetDataRecordsFromHiban(ByVal hiban As Byte, _
                                            Optional ByVal koshibanCondition As KoshibanCondition = KoshibanCondition.All) As List(Of DataRecord)
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' Matches on Hiban alone with no control byte test, so DLT and OTR records are included;
        ' Odd and Even filter on Koshiban.
        If koshibanCondition = KoshibanCondition.Odd Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Hiban = hiban AndAlso _
                         [record].Koshiban Mod 2 = 1)
        ElseIf koshibanCondition = KoshibanCondition.Even Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Hiban = hiban AndAlso _
                         [record].Koshiban Mod 2 = 0)
        Else
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Hiban = hiban)
        End If
    End Function
    ''' <summary>
    ''' Hiban match limited to an inclusive Koshiban range; a start above the end returns an empty
    ''' list.
    ''' </summary>
    Public Function GetDataRecordsFromHiban(ByVal hiban As Byte, ByVal startKoshiban As UInteger, _
                                            ByVal endKoshiban As UInteger, _
                                            Optional ByVal koshibanCondition As KoshibanCondition = KoshibanCondition.All) As List(Of DataRecord)
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        If koshibanCondition = KoshibanCondition.Odd Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Hiban = hiban AndAlso _
                                          [record].Koshiban >= startKoshiban AndAlso _
                                          [record].Koshiban <= endKoshiban AndAlso _
                                          [record].Koshiban Mod 2 = 1)
        ElseIf koshibanCondition = KoshibanCondition.Even Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Hiban = hiban AndAlso _
                                          [record].Koshiban >= startKoshiban AndAlso _
                                          [record].Koshiban <= endKoshiban AndAlso _
                                          [record].Koshiban Mod 2 = 0)
        Else
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Hiban = hiban AndAlso _
                                          [record].Koshiban >= startKoshiban AndAlso _
                                          [record].Koshiban <= endKoshiban)
        End If
    End Function

    ''' <summary>
    ''' 色番に対応するレコードを返す
    ''' </summary>
    ''' <param name="iroban">色番</param>
    ''' <returns></returns>
    ''' <remarks>DLTレコードを含まない</remarks>
    Public Function GetDataRecordsFromIroban(ByVal iroban As UInt16, _
                                             Optional ByVal koshibanCondition As KoshibanCondition = KoshibanCondition.All) As List(Of DataRecord)
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' Same selection as the Hiban version, applied to the UInt16 Iroban; DLT and OTR records
        ' are included.
        If koshibanCondition = KoshibanCondition.Odd Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Iroban = iroban AndAlso _
                         [record].Koshiban Mod 2 = 1)
        ElseIf koshibanCondition = KoshibanCondition.Even Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Iroban = iroban AndAlso _
                         [record].Koshiban Mod 2 = 0)
        Else
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Iroban = iroban)
        End If
    End Function
    ''' <summary>
    ''' Iroban match limited to the inclusive range startKoshiban to endKoshiban.
    ''' </summary>
    Public Function GetDataRecordsFromIroban(ByVal iroban As UInt16, ByVal startKoshiban As UInteger, _
                                             ByVal endKoshiban As UInteger, _
                                             Optional ByVal koshibanCondition As KoshibanCondition = KoshibanCondition.All) As List(Of DataRecord)
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        If koshibanCondition = KoshibanCondition.Odd Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Iroban = iroban AndAlso _
                                          [record].Koshiban >= startKoshiban AndAlso _
                                          [record].Koshiban <= endKoshiban AndAlso _
                                          [record].Koshiban Mod 2 = 1)
        ElseIf koshibanCondition = KoshibanCondition.Even Then
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Iroban = iroban AndAlso _
                                          [record].Koshiban >= startKoshiban AndAlso _
                                          [record].Koshiban <= endKoshiban AndAlso _
                                          [record].Koshiban Mod 2 = 0)
        Else
            Return Me.DataRecords.FindAll(Function([record] As DataRecord) [record].Iroban = iroban AndAlso _
                                          [record].Koshiban >= startKoshiban AndAlso _
                                          [record].Koshiban <= endKoshiban)
        End If
    End Function

    ''' <summary>
    ''' 杼箱番に対応するレコードを返す
    ''' </summary>
    ''' <param name="hibako">杼箱番</param>
    ''' <returns></returns>
    ''' <remarks>DLTレコードを含む</remarks>
    Public Function GetDataRecordsFromHibako(ByVal hibako As Byte) As List(Of DataRecord)
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' No control byte is tested, so DLT and OTR records with this Hibako are included.
        Return DataRecords.FindAll(Function([record] As DataRecord) [record].Hibako = hibako)
    End Function

    ''' <summary>
    ''' 指定の杼番の存在する越番一覧を取得する
    ''' </summary>
    ''' <param name="hiban"></param>
    ''' <returns></returns>
    ''' <remarks>DLTデータは含まない</remarks>
    Public Function GetKoshibansFromHiban(ByVal hiban As Byte) As List(Of UInteger)
        Dim koshibans As New List(Of UInteger)

        ' Fetches every record with this Hiban first; this throws CGSE_CGSII_NULL when there are
        ' no records at all.
        Dim matches As List(Of DataRecord) = GetDataRecordsFromHiban(hiban)
        Dim prevKoshiban As UInteger = 0

        For i As Integer = 0 To matches.Count - 1
            ' DLT and OTR matches are skipped, and a Koshiban is added only when it is above the
            ' last one added, so repeats and falls are dropped. Matches in Koshibans 1, 1, 2, 5, 3
            ' give {1, 2, 5}.
            If matches(i).ControlByte.IsOTR = False AndAlso matches(i).ControlByte.IsDLT = False AndAlso _
                matches(i).Koshiban > prevKoshiban Then
                koshibans.Add(matches(i).Koshiban)
                prevKoshiban = matches(i).Koshiban
            End If
        Next

        Return koshibans
    End Function

    ''' <summary>
    ''' Same filtering as GetKoshibansFromHiban, applied to the records whose Iroban matches.
    ''' </summary>
    Public Function GetKoshibansFromIroban(ByVal iroban As UInt16) As List(Of UInteger)
        Dim koshibans As New List(Of UInteger)

        Dim matches As List(Of DataRecord) = GetDataRecordsFromIroban(iroban)
        Dim prevKoshiban As UInteger = 0

        For i As Integer = 0 To matches.Count - 1
            If matches(i).ControlByte.IsOTR = False AndAlso matches(i).ControlByte.IsDLT = False AndAlso _
                matches(i).Koshiban > prevKoshiban Then
                koshibans.Add(matches(i).Koshiban)
                prevKoshiban = matches(i).Koshiban
            End If
        Next

        Return koshibans
    End Function
#End Region

#Region "Methods_Utils"
    ''' <summary>
    ''' レコード間で交換データをコピーする
    ''' </summary>
    ''' <param name="srcIndex">コピー元のインデックス</param>
    ''' <param name="dstIndex">コピー先のインデックス</param>
    ''' <remarks></remarks>
    Public Sub CopyKoukanData(ByVal srcIndex As Integer, ByVal dstIndex As Integer)
        ' srcIndex and dstIndex are positions in DataRecords, not serial numbers; an index outside
        ' the list throws from the List indexer.
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' The same mask is used to extract from the source and to write into the destination, so
        ' both calls agree on which bits are involved; the source record is only read.
        Dim bitMask() As Byte = Me.Haritsukai.GetKoukanBitMask()
        Dim bytes() As Byte = Me.DataRecords(srcIndex).GetKoukanData(bitMask)
        Me.DataRecords(dstIndex).SetKoukanData(bytes, bitMask)
    End Sub
    Public Sub CopyKoukanData(ByVal srcIndex As Integer, ByVal dstIndex As Integer, _
                              ByVal koukanLeftID As Byte, ByVal koukanRightID As Byte)
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' Same copy, using the mask that Haritsukai builds from koukanLeftID and koukanRightID.
        Dim bitMask() As Byte = Me.Haritsukai.GetKoukanBitMask(koukanLeftID, koukanRightID)
        Dim bytes() As Byte = Me.DataRecords(srcIndex).GetKoukanData(bitMask)
        Me.DataRecords(dstIndex).SetKoukanData(bytes, bitMask)
    End Sub

    ''' <summary>
    ''' 指定した針位置の交換を左右にシフトする
    ''' </summary>
    ''' <param name="slideVal">シフト値</param>
    ''' <param name="haribans">交換の指定針位置（奇数）</param>
    ''' <remarks></remarks>
    Public Sub SlideKoukan(ByVal slideVal As Integer, ByRef haribans As List(Of UInt16))
        ' Moves the data at the given Haribans, together with each record's Hibako and
        ' HisouDirection, slideVal positions along the record list with wrap-around. Everything
        ' else in each target record stays as it was. Positions are list positions, DLT and OTR
        ' records included, and a positive slideVal moves data toward later records.
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        Dim recordNum As Integer = Me.DataRecords.Count
        ' Targets are working clones and Me.DataRecords is only read, so every source value is the
        ' original one, even after its own record has received data from another.
        Dim records As New List(Of DataRecord)
        For i As Integer = 0 To recordNum - 1
            records.Add(CType(Me.DataRecords(i).Clone, DataRecord))
        Next

        Dim index As Integer
        For i As Integer = 0 To recordNum - 1
            ' Applies one wrap by the record count. With 10 records and slideVal 3, record 8 lands
            ' on 8 + 3 - 10 = 1; with slideVal -3, record 1 lands on 1 - 3 + 10 = 8. The size of
            ' slideVal must not exceed the record count, or the index leaves the list and throws.
            If i + slideVal > recordNum - 1 Then
                index = i + slideVal - recordNum
            ElseIf i + slideVal < 0 Then
                index = i + slideVal + recordNum
            Else
                index = i + slideVal
            End If

            records(index).SetPartialData(Me.DataRecords(i).Data, haribans)
            records(index).Hibako = Me.DataRecords(i).Hibako
            records(index).ControlByte.HisouDirection = Me.DataRecords(i).ControlByte.HisouDirection
        Next

        ' Clones of the working records are stored back, so Me.DataRecords ends up holding new
        ' objects, and references taken before the call no longer point into the list.
        For i As Integer = 0 To recordNum - 1
            Me.DataRecords(i) = CType(records(i).Clone, DataRecord)
        Next

        Return
    End Sub
    ''' <summary>
    ''' 指定した針位置の交換を左右にシフトする
    ''' </summary>
    ''' <param name="slideVal">シフト値</param>
    ''' <param name="rangeHaribans">シフト範囲の開始位置と終了位置の組</param>
    ''' <remarks></remarks>
    Public Sub SlideKoukan(ByVal slideVal As Integer, ByVal ParamArray rangeHaribans() As UInt16)
        ' rangeHaribans is read as start and end pairs of one-based Haribans, with both ends
        ' inclusive. For example, (5, 8, 20, 21) becomes 5, 6, 7, 8, 20, 21, and the slide then
        ' works as in the list overload.
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        Dim recordNum As Integer = Me.DataRecords.Count
        Dim records As New List(Of DataRecord)
        For i As Integer = 0 To recordNum - 1
            records.Add(CType(Me.DataRecords(i).Clone, DataRecord))
        Next

        Dim widths As New List(Of Integer)
        ' Each pair is validated first: 0 at either end, or an end below its start, throws a
        ' CGSIIException created without arguments. With an odd number of arguments the last one
        ' is ignored, because this loop stops at Count - 2 and the expansion below uses Count \ 2
        ' pairs.
        For i As Integer = 0 To rangeHaribans.Count - 2 Step 2
            If rangeHaribans(i) = 0 OrElse rangeHaribans(i + 1) = 0 Then
                Throw New CGSIIException
            End If
            If rangeHaribans(i + 1) < rangeHaribans(i) Then
                Throw New CGSIIException
            End If

            ' Width of the inclusive range; 5 to 8 gives 8 - 5 + 1 = 4.
            widths.Add(rangeHaribans(i + 1) - rangeHaribans(i) + 1)
        Next

        Dim sliderHaribans As New List(Of UInt16)
        For i As Integer = 0 To rangeHaribans.Count \ 2 - 1
            For j As Integer = 0 To widths.Item(i) - 1
                sliderHaribans.Add(rangeHaribans(i * 2) + j)
            Next
        Next

        Dim index As Integer
        For i As Integer = 0 To recordNum - 1
            If i + slideVal > recordNum - 1 Then
                index = i + slideVal - recordNum
            ElseIf i + slideVal < 0 Then
                index = i + slideVal + recordNum
            Else
                index = i + slideVal
            End If

            records(index).SetPartialData(Me.DataRecords(i).Data, sliderHaribans)
            records(index).Hibako = Me.DataRecords(i).Hibako
            records(index).ControlByte.HisouDirection = Me.DataRecords(i).ControlByte.HisouDirection
        Next

        For i As Integer = 0 To recordNum - 1
            Me.DataRecords(i) = CType(records(i).Clone, DataRecord)
        Next

        Return
    End Sub
    ''' <summary>
    ''' 指定した杼箱の範囲の交換を左右にシフトする
    ''' </summary>
    ''' <param name="slideVal">シフト値</param>
    ''' <param name="hibako">杼箱</param>
    ''' <remarks></remarks>
    Public Sub SlideKoukan(ByVal slideVal As Integer, ByRef hibako As HibakoData)
        ' Needs a HibakoData with at least one LeftHibakoDatas entry. Its LeftHaribans are listed
        ' before its RightHaribans, and the combined list goes to the list overload, which
        ' performs the records check and the slide.
        If hibako Is Nothing OrElse hibako.LeftHibakoDatas.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_HIBAKO_NULL)
        End If

        Dim haribans As New List(Of UInt16)
        For Each i As UInt16 In hibako.LeftHaribans
            haribans.Add(i)
        Next
        For Each i As UInt16 In hibako.RightHaribans
            haribans.Add(i)
        Next

        SlideKoukan(slideVal, haribans)

        Return
    End Sub

    ''' <summary>
    ''' 指定の杼番を持つデータレコード数を返す
    ''' </summary>
    ''' <param name="hiban"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetHibansNum(ByVal hiban As Byte) As Integer
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' GetDataRecordsFromHiban does not filter by control byte, so DLT and OTR records with
        ' this Hiban are counted.
        Return GetDataRecordsFromHiban(hiban).Count
    End Function

    ''' <summary>
    ''' 指定の色番を持つデータレコード数を返す
    ''' </summary>
    ''' <param name="iroban"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIrobansNum(ByVal iroban As UInt16) As Integer
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' DLT and OTR records are counted too, because GetDataRecordsFromIroban does not exclude
        ' them.
        Return GetDataRecordsFromIroban(iroban).Count
    End Function
#End Region

#Region "Normalize"
#Region "Checks"
    ''' <summary>
    ''' シリアル番号が連続しているか確認する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckRecordSerialNumContinuity() As Boolean
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' Serials must run 1, 2, 3 ... in list order, DLT and OTR records included. The first
        ' mismatch returns False, so 1, 2, 4 fails at the third record.
        Dim prevSerialNum As UInteger = 0

        For i As Integer = 0 To Me.DataNum - 1
            If Me.DataRecords(i).RecordSerialNum <> prevSerialNum + 1 Then
                Return False
            End If

            prevSerialNum = Me.DataRecords(i).RecordSerialNum
        Next

        Return True
    End Function
    ''' <summary>
    ''' Unlike the overload above, this keeps going and lists every position whose serial is not one
    ''' above the previous record's own serial, so 1, 2, 5, 6 lists only position 2. errIndexList is
    ''' replaced by a new list on each call.
    ''' </summary>
    Public Function CheckRecordSerialNumContinuity(ByRef errIndexList As List(Of Integer)) As Boolean
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        errIndexList = New List(Of Integer)

        Dim prevSerialNum As UInteger = 0

        For i As Integer = 0 To Me.DataNum - 1
            If Me.DataRecords(i).RecordSerialNum <> prevSerialNum + 1 Then
                errIndexList.Add(i)
            End If

            prevSerialNum = Me.DataRecords(i).RecordSerialNum
        Next

        If errIndexList.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' 越番が連続しているか確認する
    ''' </summary>
    ''' <returns>true -> 連続、false -> 不連続</returns>
    ''' <remarks>DLT除く</remarks>
    Public Function CheckKoshibanContinuity() As Boolean
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        Dim prevKoshiban As UInteger = 0
        ' The comparison starts one below FirstKoshiban, so a set that begins at Koshiban 5 does
        ' not count as a gap. With no Koshiban above 0, it starts from 0.
        If Me.FirstKoshiban > 0 Then
            prevKoshiban = Me.FirstKoshiban - 1
        End If

        For i As Integer = 0 To Me.DataNum - 1
            Dim dr As DataRecord = Me.DataRecords(i)

            If dr.ControlByte.IsOTR = False AndAlso dr.ControlByte.IsDLT = False Then
                ' Only a jump of more than one fails, while repeats and decreases pass: 1, 1, 2, 4
                ' fails at the 4, but 2, 1 passes. Falling values are reported by
                ' CheckKoshibanAskOrder.
                If dr.Koshiban > prevKoshiban + 1 Then
                    Return False
                End If

                prevKoshiban = dr.Koshiban
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' 越番が連続しているか確認する
    ''' </summary>
    ''' <param name="errIndexList">連続していないレコードのインデックス</param>
    ''' <returns>true -> 連続、false -> 不連続</returns>
    ''' <remarks></remarks>
    Public Function CheckKoshibanContinuity(ByRef errIndexList As List(Of Integer)) As Boolean
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        errIndexList = New List(Of Integer)

        Dim prevKoshiban As UInteger = 0
        If Me.FirstKoshiban > 0 Then
            prevKoshiban = Me.FirstKoshiban - 1
        End If

        For i As Integer = 0 To Me.DataNum - 1
            Dim dr As DataRecord = Me.DataRecords(i)

            If dr.ControlByte.IsOTR = False AndAlso dr.ControlByte.IsDLT = False Then
                ' Each counted record that jumps by more than one is listed, and the comparison
                ' then continues from its Koshiban, so 1, 3, 4, 7 lists the positions of 3 and 7.
                If Me.DataRecords(i).Koshiban > prevKoshiban + 1 Then
                    errIndexList.Add(i)
                End If

                prevKoshiban = Me.DataRecords(i).Koshiban
            End If
        Next

        If errIndexList.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' 越番が昇順になっているか確認する
    ''' </summary>
    ''' <returns>true/昇順, false/昇順でない場合あり</returns>
    ''' <remarks></remarks>
    Public Function CheckKoshibanAskOrder() As Boolean
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' Counted records may repeat or rise, and the first drop returns False: 1, 1, 2 is
        ' ascending, 2, 1 is not.
        Dim prevKoshiban As UInteger = 0
        For i As Integer = 0 To Me.DataNum - 1
            Dim dr As DataRecord = Me.DataRecords(i)

            If dr.ControlByte.IsOTR = False AndAlso dr.ControlByte.IsDLT = False Then
                If dr.Koshiban < prevKoshiban Then
                    Return False
                End If

                prevKoshiban = dr.Koshiban
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' 越番が昇順になっているか確認する
    ''' </summary>
    ''' <param name="errIndexList">不正なレコードのインデックス</param>
    ''' <returns>true/昇順, false/昇順でない場合あり</returns>
    ''' <remarks></remarks>
    Public Function CheckKoshibanAskOrder(ByRef errIndexList As List(Of Integer)) As Boolean
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        errIndexList = New List(Of Integer)

        Dim prevKoshiban As UInteger = 0
        For i As Integer = 0 To Me.DataNum - 1
            Dim dr As DataRecord = Me.DataRecords(i)

            If dr.ControlByte.IsOTR = False AndAlso dr.ControlByte.IsDLT = False Then
                ' Each counted record lower than the one before it is listed, and the comparison
                ' continues from the lower value, so 3, 1, 2 lists only the position of the 1.
                If dr.Koshiban < prevKoshiban Then
                    errIndexList.Add(i)
                End If

                prevKoshiban = dr.Koshiban
            End If
        Next

        If errIndexList.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' ひとつの越内に同じ杼番が複数存在しないか確認する
    ''' </summary>
    ''' <returns>true -> 存在しない、false -> 存在する</returns>
    ''' <remarks>DLT除く</remarks>
    Public Function CheckMultipleHiban() As Boolean
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' koshiHibans holds the Hibans seen in the current run of equal Koshiban values among
        ' counted records. A change of Koshiban starts a new run, even when the value returns to
        ' an earlier one.
        Dim hiban As Byte = 0
        Dim prevKoshiban As UInteger = 0
        Dim koshiHibans As New List(Of Byte)

        For i As Integer = 0 To Me.DataNum - 1
            Dim dr As DataRecord = Me.DataRecords(i)

            If dr.ControlByte.IsOTR = False AndAlso dr.ControlByte.IsDLT = False Then
                hiban = dr.Hiban

                If dr.Koshiban <> prevKoshiban Then
                    koshiHibans.Clear()
                    koshiHibans.Add(hiban)
                Else
                    ' A repeated Hiban within one run fails. The (Koshiban, Hiban) pairs (1, 3),
                    ' (1, 4), (1, 3) fail, while (1, 3), (2, 3), (1, 3) pass because each Koshiban
                    ' change starts afresh.
                    If koshiHibans.IndexOf(hiban) <> -1 Then
                        Return False
                    Else
                        koshiHibans.Add(hiban)
                    End If
                End If

                prevKoshiban = dr.Koshiban
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' ひとつの越内に同じ杼番が複数存在しないか確認する
    ''' </summary>
    ''' <param name="errIndexList">不正なレコードのインデックス</param>
    ''' <returns>true -> 存在しない、false -> 存在する</returns>
    ''' <remarks></remarks>
    Public Function CheckMultipleHiban(ByRef errIndexList As List(Of Integer)) As Boolean
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        errIndexList = New List(Of Integer)

        Dim hiban As Byte = 0
        Dim prevKoshiban As UInteger = 0
        Dim koshiHibans As New List(Of Byte)

        For i As Integer = 0 To Me.DataNum - 1
            Dim dr As DataRecord = Me.DataRecords(i)

            If dr.ControlByte.IsOTR = False AndAlso dr.ControlByte.IsDLT = False Then
                hiban = dr.Hiban

                If dr.Koshiban <> prevKoshiban Then
                    koshiHibans.Clear()
                    koshiHibans.Add(hiban)
                Else
                    ' The repeat is listed but not added again, so three equal Hibans in one run
                    ' list the second and the third.
                    If koshiHibans.IndexOf(hiban) <> -1 Then
                        errIndexList.Add(i)
                    Else
                        koshiHibans.Add(hiban)
                    End If
                End If

                prevKoshiban = dr.Koshiban
            End If
        Next

        If errIndexList.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' 連番が整っているか確認する
    ''' </summary>
    ''' <returns>true -> 整っている、false -> 整っていない</returns>
    ''' <remarks>DLT除く</remarks>
    Public Function CheckRenbanContinuity() As Boolean
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        Dim prevKoshiban As UInteger = 0
        Dim prevRenban As Byte = 0

        For i As Integer = 0 To DataNum - 1
            Dim dr As DataRecord = Me.DataRecords(i)

            If dr.ControlByte.IsOTR = False AndAlso dr.ControlByte.IsDLT = False Then
                ' A change of Koshiban between counted records resets the expectation, so each run
                ' must start at Renban 1 and rise by exactly one. Koshiban 1 with Renbans 1, 2, 3
                ' followed by Koshiban 2 with 1, 2 passes, while 1, 3 fails at the 3.
                If dr.Koshiban <> prevKoshiban Then
                    prevRenban = 0
                End If

                If dr.Renban <> prevRenban + 1 Then
                    Return False
                End If

                prevKoshiban = dr.Koshiban
                prevRenban = dr.Renban
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' 連番が整っているか確認する
    ''' </summary>
    ''' <param name="errIndexList">不正なレコードのインデックス</param>
    ''' <returns>true -> 整っている、false -> 整っていない</returns>
    ''' <remarks></remarks>
    Public Function CheckRenbanContinuity(ByRef errIndexList As List(Of Integer)) As Boolean
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        errIndexList = New List(Of Integer)

        Dim prevKoshiban As UInteger = 0
        Dim prevRenban As Byte = 0

        For i As Integer = 0 To DataNum - 1
            Dim dr As DataRecord = Me.DataRecords(i)

            If dr.ControlByte.IsOTR = False AndAlso dr.ControlByte.IsDLT = False Then
                If dr.Koshiban <> prevKoshiban Then
                    prevRenban = 0
                End If

                ' After a listed record the expectation follows that record's own Renban, so 1, 3,
                ' 4 lists only the position of the 3.
                If dr.Renban <> prevRenban + 1 Then
                    errIndexList.Add(i)
                End If

                prevKoshiban = dr.Koshiban
                prevRenban = dr.Renban
            End If
        Next

        If errIndexList.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' レコードインデックスの内容を検証する
    ''' </summary>
    ''' <returns>true -> 正常、false -> 異常</returns>
    ''' <remarks></remarks>
    Public Function CheckRecordIndex() As Boolean
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If


        ' Title.RecIndexOffset and RecordIndexes must agree on whether an index exists: offset 0
        ' with no entries passes at once, and either one without the other fails. A present index
        ' must start right after the last record, at HEADER_SIZE + TITLEBLOCK_SIZE + RecordByteNum
        ' × record count.
        If Me.Title.RecIndexOffset = 0 AndAlso Me.RecordIndexes.Count = 0 Then
            Return True
        ElseIf Me.Title.RecIndexOffset > 0 AndAlso Me.RecordIndexes.Count = 0 Then
            Return False
        ElseIf Me.Title.RecIndexOffset = 0 AndAlso Me.RecordIndexes.Count > 0 Then
            Return False
        ElseIf Me.Title.RecIndexOffset <> HEADER_SIZE + TitleBlock.TITLEBLOCK_SIZE + Me.Title.RecordByteNum * Me.DataRecords.Count Then
            Return False
        End If


        ' Walks back from the last record, past DLT and OTR records, to the last counted one. If
        ' every record is DLT or OTR, the position drops below 0 and the indexer throws.
        Dim endRecIndex As Integer = Me.DataNum - 1
        While Me.DataRecords(endRecIndex).ControlByte.IsOTR OrElse _
                Me.DataRecords(endRecIndex).ControlByte.IsDLT
            endRecIndex -= 1
        End While
        ' One entry is expected for each full hundred of that record's serial number: serial 250
        ' expects 2 entries, serial 99 expects none.
        Dim indexCount As Integer = Me.DataRecords(endRecIndex).RecordSerialNum \ 100UI
        If indexCount <> Me.RecordIndexes.Count Then
            Return False
        End If

        ' Entry i describes the record at serial (i + 1) × 100, or the first later serial that is
        ' neither DLT nor OTR; if serial 200 is DLT, entry 1 must match serial 201. A missing
        ' serial gives an empty list, and Item(0) then throws ArgumentOutOfRangeException.
        For i As Integer = 0 To indexCount - 1
            Dim indexSerialNum As UInteger = (i + 1) * 100
            Dim [record] As DataRecord = Me.GetDataRecordsFromSerialNum(indexSerialNum).Item(0)
            While [record].ControlByte.IsOTR OrElse [record].ControlByte.IsDLT
                indexSerialNum += 1
                [record] = Me.GetDataRecordsFromSerialNum(indexSerialNum).Item(0)
            End While
            If Me.RecordIndexes(i).RecordSerialNum <> [record].RecordSerialNum Then
                Return False
            End If
            If Me.RecordIndexes(i).Koshiban <> [record].Koshiban Then
                Return False
            End If
            If Me.RecordIndexes(i).Renban <> [record].Renban Then
                Return False
            End If
            If Me.RecordIndexes(i).Hiban <> [record].Hiban Then
                Return False
            End If
            If Me.RecordIndexes(i).Iroban <> [record].Iroban Then
                Return False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' レコードインデックスの内容を検証する
    ''' </summary>
    ''' <param name="errIndexList">不正なインデクスのインデックス</param>
    ''' <returns>true -> 正常、false -> 異常</returns>
    ''' <remarks></remarks>
    Public Function CheckRecordIndex(ByRef errIndexList As List(Of Integer)) As Boolean
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        errIndexList = New List(Of Integer)

        ' Negative values in errIndexList stand for findings about the whole index: -1 for an
        ' offset with no entries (which returns at once), -2 for entries with a zero offset, -3
        ' for an offset that differs from the computed position, and -4 for an entry count that
        ' differs from the expected one. The entry checks still run after -2, -3 or -4.
        If Me.Title.RecIndexOffset = 0 AndAlso Me.RecordIndexes.Count = 0 Then
            Return True
        ElseIf Me.Title.RecIndexOffset > 0 AndAlso Me.RecordIndexes.Count = 0 Then
            errIndexList.Add(-1)
            Return False
        Else
            If Me.Title.RecIndexOffset = 0 AndAlso Me.RecordIndexes.Count > 0 Then
                errIndexList.Add(-2)
            ElseIf Me.Title.RecIndexOffset <> HEADER_SIZE + TitleBlock.TITLEBLOCK_SIZE + Me.Title.RecordByteNum * Me.DataRecords.Count Then
                errIndexList.Add(-3)
            End If


            Dim endRecIndex As Integer = Me.DataNum - 1
            While Me.DataRecords(endRecIndex).ControlByte.IsOTR OrElse _
                    Me.DataRecords(endRecIndex).ControlByte.IsDLT
                endRecIndex -= 1
            End While
            Dim indexCount As Integer = Me.DataRecords(endRecIndex).RecordSerialNum \ 100UI
            If indexCount <> Me.RecordIndexes.Count Then
                errIndexList.Add(-4)
            End If

            ' When there are more entries than expected, reaching the first surplus entry returns
            ' False at once, so errIndexList then holds only the findings up to that point.
            For i As Integer = 0 To Me.RecordIndexes.Count - 1
                If i > indexCount - 1 Then
                    Return False
                End If

                Dim indexSerialNum As UInteger = (i + 1) * 100
                Dim [record] As DataRecord = Me.GetDataRecordsFromSerialNum(indexSerialNum).Item(0)
                While [record].ControlByte.IsOTR OrElse [record].ControlByte.IsDLT
                    indexSerialNum += 1
                    [record] = Me.GetDataRecordsFromSerialNum(indexSerialNum).Item(0)
                End While

                ' b gathers the five comparisons, so a bad entry is listed once however many of
                ' its fields differ.
                Dim b As Boolean = True
                If Me.RecordIndexes(i).RecordSerialNum <> [record].RecordSerialNum Then
                    b = False
                End If
                If Me.RecordIndexes(i).Koshiban <> [record].Koshiban Then
                    b = False
                End If
                If Me.RecordIndexes(i).Renban <> [record].Renban Then
                    b = False
                End If
                If Me.RecordIndexes(i).Hiban <> [record].Hiban Then
                    b = False
                End If
                If Me.RecordIndexes(i).Iroban <> [record].Iroban Then
                    b = False
                End If

                If b = False Then
                    errIndexList.Add(i)
                End If
            Next

            If errIndexList.Count > 0 Then
                Return False
            Else
                Return True
            End If
        End If
    End Function
#End Region

#Region "Corrects"
    ''' <summary>
    ''' データレコードシリアル番号を1から再設定する
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReCreateRecordSerialNum()
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' Every record, DLT and OTR included, gets its list position plus one, so three records
        ' become 1, 2, 3 whatever they held. CreateRecordIndex and CorrectsTitleBlock assume this
        ' numbering.
        For i As Integer = 0 To Me.DataRecords.Count - 1
            Me.DataRecords(i).RecordSerialNum = i + 1
        Next
    End Sub

    ''' <summary>
    ''' 連番（何個目のデータレコードか）を再設定する
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RecreateRenban()
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        Dim renban As Byte = 1
        Dim koshiban As UInteger = 0

        ' Only records that are neither OTR nor DLT are compared and counted. OTR and DLT records
        ' keep their own renban and use up no number. Renban is a Byte, so the increment after the
        ' 255th counted record of one koshi raises OverflowException.
        For i As Integer = 0 To Me.DataRecords.Count - 1
            If Me.DataRecords(i).ControlByte.IsOTR = False AndAlso Me.DataRecords(i).ControlByte.IsDLT = False Then
                ' A change of Koshiban between consecutive counted records restarts the count at
                ' 1, even when the value returns to an earlier one: Koshibans 1, 1, 2, 1 get
                ' Renbans 1, 2, 1, 1.
                If Me.DataRecords(i).Koshiban <> koshiban Then
                    renban = 1
                End If
                koshiban = Me.DataRecords(i).Koshiban
                Me.DataRecords(i).Renban = renban
                renban += 1
            End If
        Next

        Return
    End Sub

    ''' <summary>
    ''' データレコードの終端位置を再設定する
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetEoc()
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' Clears EOC on every record and sets it on the last list entry, whether or not that entry
        ' is DLT or OTR, which leaves exactly one EOC at the end.
        For i As Integer = 0 To Me.DataRecords.Count - 1
            If Me.DataRecords(i).ControlByte.IsEOC Then
                Me.DataRecords(i).ControlByte.IsEOC = False
            End If
            If i = Me.DataRecords.Count - 1 Then
                Me.DataRecords(i).ControlByte.IsEOC = True
            End If
        Next

        Return
    End Sub

    ''' <summary>
    ''' 越番を再設定する
    ''' </summary>
    ''' <param name="startKoshiban">再設定の起点</param>
    ''' <remarks></remarks>
    Public Sub RenumberKoshiban(Optional ByVal startKoshiban As UInteger = 1)
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        ' Starts from each record's current Koshiban, so DLT and OTR records keep theirs. Counted
        ' records are renumbered from startKoshiban, adding 1 whenever the original value changes
        ' between consecutive counted records: 3, 3, 7, 7, 9 with start 1 become 1, 1, 2, 2, 3,
        ' and 3, 7, 3 becomes 1, 2, 3.
        Dim currentKoshibans As New List(Of UInteger)
        For Each [record] As DataRecord In Me.DataRecords
            currentKoshibans.Add([record].Koshiban)
        Next

        Dim preKoshiban As UInteger = 0
        Dim koshiban As UInteger = 0
        Dim isKoshibanStart As Boolean = True
        For i As Integer = 0 To Me.DataRecords.Count - 1
            If Me.DataRecords(i).ControlByte.IsOTR = False AndAlso Me.DataRecords(i).ControlByte.IsDLT = False Then
                ' The first counted record takes startKoshiban whatever its original value, and
                ' that original value becomes the base for the next comparison.
                If isKoshibanStart Then
                    koshiban = startKoshiban
                    preKoshiban = Me.DataRecords(i).Koshiban

                    isKoshibanStart = False
                Else
                    If Me.DataRecords(i).Koshiban <> preKoshiban Then
                        preKoshiban = Me.DataRecords(i).Koshiban
                        koshiban += 1
                    End If
                End If
                currentKoshibans(i) = koshiban
            End If
        Next

        For i As Integer = 0 To Me.DataRecords.Count - 1
            Me.DataRecords(i).Koshiban = currentKoshibans.Item(i)
        Next

        Return
    End Sub


    ''' <summary>
    ''' 不正なデータを正常に近づける
    ''' </summary>
    ''' <remarks>レコード終端、レコードシリアル番号、連番、タイトルブロック</remarks>
    Public Sub NormalizeDatas()
        ' Runs ResetEoc, ReCreateRecordSerialNum, RecreateRenban and CorrectsTitleBlock.
        ' Afterwards serials run from 1 to the record count, matching the StartRecSerialNum and
        ' EndRecSerialNum that CorrectsTitleBlock writes, and the only EOC is on the last record.
        ' Koshiban values and record order are left alone, and an empty record list throws from
        ' ResetEoc before anything changes.
        ResetEoc()
        ReCreateRecordSerialNum()
        RecreateRenban()
        CorrectsTitleBlock()

        Return
    End Sub

    ''' <summary>
    ''' レコードインデックスを再作成する
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CreateRecordIndex()
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        Me.RecordIndexes.Clear()

        ' One entry is made for each multiple of 100 up to the record count: 250 records give
        ' entries for serials 100 and 200, and fewer than 100 records give none.
        Dim num As Integer = Me.DataRecords.Count
        For i As Integer = 100 To num Step 100
            ' Records are looked up by serial number, so serials must match list positions, as
            ' they do after ReCreateRecordSerialNum; a missing serial makes Item(0) throw. DLT and
            ' OTR records are not skipped here.
            Dim dr As DataRecord = Me.GetDataRecordsFromSerialNum(i).Item(0)
            Dim ri As New RecordIndex()
            ri.RecordSerialNum = dr.RecordSerialNum
            ri.Koshiban = dr.Koshiban
            ri.Renban = dr.Renban
            ri.Hiban = dr.Hiban
            ri.Iroban = dr.Iroban
            ri.ReserveBytes = 0

            Me.RecordIndexes.Add(ri)
        Next

        Return
    End Sub
#End Region
#End Region

#Region "Utils"
    ''' <summary>
    ''' タイトルブロックにセットされている値が正常か確認する
    ''' </summary>
    ''' <returns>true -> 正常、false -> 異常</returns>
    ''' <remarks></remarks>
    Public Function CheckTitleBlock() As Boolean
        ' Resets the result to True, then evaluates every field and records each outcome in its
        ' IsTrue flag, so one call updates all applicable flags instead of stopping at the first
        ' problem. For FileNum above 1, the FileSerialNum, EOFFlg and FileIndexOffset flags are
        ' skipped and keep their previous values.
        CheckTitleBlock = True


        '拡張データ型番号
        If Me.ExtDataTypeNum <> 0 Then
            Me.IsTrueExtDataTypeNum = False
            CheckTitleBlock = False
        Else
            Me.IsTrueExtDataTypeNum = True
        End If

        '分割ファイル数、分割ファイル番号、EOFフラグ
        If Me.Title.FileNum = 1 Then
            ' Reached only for FileNum 1, which leaves 0 as the one accepted value. Values above 1
            ' pass this test, although Read rejects them before it calls this method.
            Me.IsTrueFileNum = False
            CheckTitleBlock = False
        Else
            Me.IsTrueFileNum = True
        End If

        '分割ファイルのデータへ対応していないため
        '分割ファイルモードファイルに依った確認は全て省略する
        If Me.Title.FileNum = 0 OrElse Me.Title.FileNum = 1 Then
            '分割ファイル番号
            If Me.Title.FileSerialNum <> 0 Then
                Me.IsTrueFileSerialNum = False
                CheckTitleBlock = False
            Else
                Me.IsTrueFileSerialNum = True
            End If

            'EOFフラグ
            If Me.Title.EOFFlg = False Then
                Me.IsTrueEOFFlg = False
                CheckTitleBlock = False
            Else
                Me.IsTrueEOFFlg = True
            End If

            '分割ファイルインデックス位置
            If Me.Title.FileIndexOffset <> 0 Then
                Me.IsTrueFileIndexOffset = False
                CheckTitleBlock = False
            Else
                Me.IsTrueFileIndexOffset = True
            End If
        End If

        'データレコード開始位置
        If Me.Title.StartRecSerialNum <> Me.DataRecords(0).RecordSerialNum Then
            ' StartRecSerialNum must equal the serial of the first list entry, whatever its
            ' control byte.
            Me.IsTrueStartRecSerialNum = False
            CheckTitleBlock = False
        Else
            Me.IsTrueStartRecSerialNum = True
        End If
        'データレコード終端位置
        If Me.Title.EndRecSerialNum <> Me.DataRecords(DataNum - 1).RecordSerialNum Then
            ' EndRecSerialNum must equal the serial of the last list entry, DLT and OTR records
            ' included.
            Me.IsTrueEndRecSerialNum = False
            CheckTitleBlock = False
        Else
            Me.IsTrueEndRecSerialNum = True
        End If

        'レコードインデックス
        If Me.RecordIndexes.Count > 0 Then
            'レコードインデックス位置
            If Me.Title.RecIndexOffset <> HEADER_SIZE + TitleBlock.TITLEBLOCK_SIZE + Me.Title.RecordByteNum * Me.DataRecords.Count Then
                ' Reached when entries exist but the offset does not point just past the last
                ' record; for example, 20 records of 115 bytes need 12 + 98 + 2300 = 2410.
                Me.IsTrueRecIndexOffset = False
                CheckTitleBlock = False
            Else
                Me.IsTrueRecIndexOffset = True
            End If
        Else
            ' Without entries, any offset other than 0 is flagged.
            If Me.Title.RecIndexOffset <> 0 Then
                Me.IsTrueRecIndexOffset = False
                CheckTitleBlock = False
            Else
                Me.IsTrueRecIndexOffset = True
            End If
        End If

        '針数、行数、列数のチェック
        '針数
        If Me.Title.HariNum <> Me.TableData.HariNum Then
            Me.IsTrueHariNum = False
            CheckTitleBlock = False
        Else
            Me.IsTrueHariNum = True
        End If
        '行数
        If Me.Title.GyouNum <> Me.TableData.GyouNum Then
            Me.IsTrueGyouNum = False
            CheckTitleBlock = False
        Else
            Me.IsTrueGyouNum = True
        End If
        '列数
        If Me.Title.RetsuNum <> Me.TableData.RetsuNum Then
            Me.IsTrueRetsuNum = False
            CheckTitleBlock = False
        Else
            Me.IsTrueRetsuNum = True
        End If

        '標準データレコードバイト数
        If Me.Title.StdDataByteNum <> Me.TableData.RecordByteNum Then
            ' StdDataByteNum is compared with TableData.RecordByteNum rather than with
            ' Title.RecordByteNum.
            Me.IsTrueStdDataByteNum = False
            CheckTitleBlock = False
        Else
            Me.IsTrueStdDataByteNum = True
        End If

        '拡張バイト数
        If Me.Title.ExtByteNum <> 0 Then
            Me.IsTrueExtByteNum = False
            CheckTitleBlock = False
        Else
            Me.IsTrueExtByteNum = True
        End If
    End Function

    ''' <summary>
    ''' タイトルブロックの内容を、ファイルに書き込める状態に整える
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CorrectsTitleBlock()
        ' Sets the title fields to the values that CheckTitleBlock expects from the record count,
        ' the WritesRecordIndex setting and TableData. StartRecSerialNum 1 and EndRecSerialNum
        ' equal to the count match the records only after serials have been renumbered, which
        ' NormalizeDatas does first.
        Me.ExtDataTypeNum = 0
        Me.Title.FileNum = 0
        Me.Title.FileSerialNum = 0
        Me.Title.EOFFlg = True
        Me.Title.StartRecSerialNum = 1
        Me.Title.EndRecSerialNum = Me.DataRecords.Count

        ' The offset follows the setting rather than RecordIndexes, so it matches whether Write
        ' will emit an index.
        If CGSIISettings.GetBoolean(CGSIISettings.SaveFlags.WritesRecordIndex) Then
            Me.Title.RecIndexOffset = HEADER_SIZE + TitleBlock.TITLEBLOCK_SIZE + Me.Title.RecordByteNum * Me.DataRecords.Count
        Else
            Me.Title.RecIndexOffset = 0
        End If

        Me.Title.FileIndexOffset = 0
        Me.Title.HariNum = Me.TableData.HariNum
        Me.Title.GyouNum = Me.TableData.GyouNum
        Me.Title.RetsuNum = Me.TableData.RetsuNum
        ' CheckTitleBlock compares this value with TableData.RecordByteNum, so the StdDataByteNum
        ' check passes afterwards only when Title.RecordByteNum equals TableData.RecordByteNum.
        Me.Title.StdDataByteNum = Me.Title.RecordByteNum
        Me.Title.ExtByteNum = 0

        Return
    End Sub

    ''' <summary>
    ''' Builds the 12 header bytes that Write puts first: the first ten ASCII bytes of the
    ''' signature, followed by ExtDataTypeNum.
    ''' </summary>
    Private Function GetHeaderBytes() As Byte()
        If Me.CgsSign = Nothing Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        Dim headerBytes(CGSII.HEADER_SIZE - 1) As Byte

        ' Characters outside ASCII become question-mark bytes. A signature shorter than ten
        ' characters makes the copy loop throw IndexOutOfRangeException, and characters after the
        ' tenth are dropped.
        Dim signature As Byte() = Encoding.ASCII.GetBytes(Me.CgsSign)
        For i As Integer = 0 To 9
            headerBytes(i) = signature(i)
        Next

        ' BitConverter uses the machine's byte order, the same order that ToUInt16 uses in Read
        ' and ReadForce.
        Dim extDataTypeBytes As Byte() = BitConverter.GetBytes(Me.ExtDataTypeNum)
        For i As Integer = 0 To 1
            headerBytes(i + 10) = extDataTypeBytes(i)
        Next

        Return headerBytes
    End Function
#End Region

#Region "Methods_Palette"
    ''' <summary>
    ''' 256 entries indexed by colour number 0 to 255. The shared constructor fills them, and the
    ''' methods below only read them.
    ''' </summary>
    Private Shared defaultColors(255) As Color
    ''' <summary>
    ''' Runs once, before the class is first used, and assigns every index from 0 to 255. Each
    ''' colour is fully opaque, because FromArgb with three components sets alpha to 255.
    ''' </summary>
    Shared Sub New()
        'デフォルトカラーテーブル設定
        defaultColors(0) = Color.FromArgb(0, 0, 0)
        defaultColors(1) = Color.FromArgb(&H80, 0, 0)
        defaultColors(2) = Color.FromArgb(0, &H80, 0)
        defaultColors(3) = Color.FromArgb(&H80, &H80, 0)
        defaultColors(4) = Color.FromArgb(0, 0, &H80)
        defaultColors(5) = Color.FromArgb(&H80, 0, &H80)
        defaultColors(6) = Color.FromArgb(0, &H80, &H80)
        defaultColors(7) = Color.FromArgb(&HC0, &HC0, &HC0)

        defaultColors(8) = Color.FromArgb(&HC0, &HDC, &HC0)
        defaultColors(9) = Color.FromArgb(&HA0, &HCA, &HF0)

        defaultColors(10) = Color.FromArgb(&H40, &H20, 0)
        defaultColors(11) = Color.FromArgb(&H60, &H20, 0)
        defaultColors(12) = Color.FromArgb(&H80, &H20, 0)
        defaultColors(13) = Color.FromArgb(&HA0, &H20, 0)
        defaultColors(14) = Color.FromArgb(&HC0, &H20, 0)
        defaultColors(15) = Color.FromArgb(&HE0, &H20, 0)

        defaultColors(16) = Color.FromArgb(0, &H40, 0)
        defaultColors(17) = Color.FromArgb(&H20, &H40, 0)
        defaultColors(18) = Color.FromArgb(&H40, &H40, 0)
        defaultColors(19) = Color.FromArgb(&H60, &H40, 0)
        defaultColors(20) = Color.FromArgb(&H80, &H40, 0)
        defaultColors(21) = Color.FromArgb(&HA0, &H40, 0)
        defaultColors(22) = Color.FromArgb(&HC0, &H40, 0)
        defaultColors(23) = Color.FromArgb(&HE0, &H40, 0)

        defaultColors(24) = Color.FromArgb(0, &H60, 0)
        defaultColors(25) = Color.FromArgb(&H20, &H60, 0)
        defaultColors(26) = Color.FromArgb(&H40, &H60, 0)
        defaultColors(27) = Color.FromArgb(&H60, &H60, 0)
        defaultColors(28) = Color.FromArgb(&H80, &H60, 0)
        defaultColors(29) = Color.FromArgb(&HA0, &H60, 0)
        defaultColors(30) = Color.FromArgb(&HC0, &H60, 0)
        defaultColors(31) = Color.FromArgb(&HE0, &H60, 0)

        defaultColors(32) = Color.FromArgb(0, &H80, 0)
        defaultColors(33) = Color.FromArgb(&H20, &H80, 0)
        defaultColors(34) = Color.FromArgb(&H40, &H80, 0)
        defaultColors(35) = Color.FromArgb(&H60, &H80, 0)
        defaultColors(36) = Color.FromArgb(&H80, &H80, 0)
        defaultColors(37) = Color.FromArgb(&HA0, &H80, 0)
        defaultColors(38) = Color.FromArgb(&HC0, &H80, 0)
        defaultColors(39) = Color.FromArgb(&HE0, &H80, 0)

        defaultColors(40) = Color.FromArgb(0, &HA0, 0)
        defaultColors(41) = Color.FromArgb(&H20, &HA0, 0)
        defaultColors(42) = Color.FromArgb(&H40, &HA0, 0)
        defaultColors(43) = Color.FromArgb(&H60, &HA0, 0)
        defaultColors(44) = Color.FromArgb(&H80, &HA0, 0)
        defaultColors(45) = Color.FromArgb(&HA0, &HA0, 0)
        defaultColors(46) = Color.FromArgb(&HC0, &HA0, 0)
        defaultColors(47) = Color.FromArgb(&HE0, &HA0, 0)

        defaultColors(48) = Color.FromArgb(0, &HC0, 0)
        defaultColors(49) = Color.FromArgb(&H20, &HC0, 0)
        defaultColors(50) = Color.FromArgb(&H40, &HC0, 0)
        defaultColors(51) = Color.FromArgb(&H60, &HC0, 0)
        defaultColors(52) = Color.FromArgb(&H80, &HC0, 0)
        defaultColors(53) = Color.FromArgb(&HA0, &HC0, 0)
        defaultColors(54) = Color.FromArgb(&HC0, &HC0, 0)
        defaultColors(55) = Color.FromArgb(&HE0, &HC0, 0)

        defaultColors(56) = Color.FromArgb(0, &HE0, 0)
        defaultColors(57) = Color.FromArgb(&H20, &HE0, 0)
        defaultColors(58) = Color.FromArgb(&H40, &HE0, 0)
        defaultColors(59) = Color.FromArgb(&H60, &HE0, 0)
        defaultColors(60) = Color.FromArgb(&H80, &HE0, 0)
        defaultColors(61) = Color.FromArgb(&HA0, &HE0, 0)
        defaultColors(62) = Color.FromArgb(&HC0, &HE0, 0)
        defaultColors(63) = Color.FromArgb(&HE0, &HE0, 0)

        defaultColors(64) = Color.FromArgb(0, 0, &H40)
        defaultColors(65) = Color.FromArgb(&H20, 0, &H40)
        defaultColors(66) = Color.FromArgb(&H40, 0, &H40)
        defaultColors(67) = Color.FromArgb(&H60, 0, &H40)
        defaultColors(68) = Color.FromArgb(&H80, 0, &H40)
        defaultColors(69) = Color.FromArgb(&HA0, 0, &H40)
        defaultColors(70) = Color.FromArgb(&HC0, 0, &H40)
        defaultColors(71) = Color.FromArgb(&HE0, 0, &H40)

        defaultColors(72) = Color.FromArgb(0, &H20, &H40)
        defaultColors(73) = Color.FromArgb(&H20, &H20, &H40)
        defaultColors(74) = Color.FromArgb(&H40, &H20, &H40)
        defaultColors(75) = Color.FromArgb(&H60, &H20, &H40)
        defaultColors(76) = Color.FromArgb(&H80, &H20, &H40)
        defaultColors(77) = Color.FromArgb(&HA0, &H20, &H40)
        defaultColors(78) = Color.FromArgb(&HC0, &H20, &H40)
        defaultColors(79) = Color.FromArgb(&HE0, &H20, &H40)

        defaultColors(80) = Color.FromArgb(0, &H40, &H40)
        defaultColors(81) = Color.FromArgb(&H20, &H40, &H40)
        defaultColors(82) = Color.FromArgb(&H40, &H40, &H40)
        defaultColors(83) = Color.FromArgb(&H60, &H40, &H40)
        defaultColors(84) = Color.FromArgb(&H80, &H40, &H40)
        defaultColors(85) = Color.FromArgb(&HA0, &H40, &H40)
        defaultColors(86) = Color.FromArgb(&HC0, &H40, &H40)
        defaultColors(87) = Color.FromArgb(&HE0, &H40, &H40)

        defaultColors(88) = Color.FromArgb(0, &H60, &H40)
        defaultColors(89) = Color.FromArgb(&H20, &H60, &H40)
        defaultColors(90) = Color.FromArgb(&H40, &H60, &H40)
        defaultColors(91) = Color.FromArgb(&H60, &H60, &H40)
        defaultColors(92) = Color.FromArgb(&H80, &H60, &H40)
        defaultColors(93) = Color.FromArgb(&HA0, &H60, &H40)
        defaultColors(94) = Color.FromArgb(&HC0, &H60, &H40)
        defaultColors(95) = Color.FromArgb(&HE0, &H60, &H40)

        defaultColors(96) = Color.FromArgb(0, &H80, &H40)
        defaultColors(97) = Color.FromArgb(&H20, &H80, &H40)
        defaultColors(98) = Color.FromArgb(&H40, &H80, &H40)
        defaultColors(99) = Color.FromArgb(&H60, &H80, &H40)
        defaultColors(100) = Color.FromArgb(&H80, &H80, &H40)
        defaultColors(101) = Color.FromArgb(&HA0, &H80, &H40)
        defaultColors(102) = Color.FromArgb(&HC0, &H80, &H40)
        defaultColors(103) = Color.FromArgb(&HE0, &H80, &H40)

        defaultColors(104) = Color.FromArgb(0, &HA0, &H40)
        defaultColors(105) = Color.FromArgb(&H20, &HA0, &H40)
        defaultColors(106) = Color.FromArgb(&H40, &HA0, &H40)
        defaultColors(107) = Color.FromArgb(&H60, &HA0, &H40)
        defaultColors(108) = Color.FromArgb(&H80, &HA0, &H40)
        defaultColors(109) = Color.FromArgb(&HA0, &HA0, &H40)
        defaultColors(110) = Color.FromArgb(&HC0, &HA0, &H40)
        defaultColors(111) = Color.FromArgb(&HE0, &HA0, &H40)

        defaultColors(112) = Color.FromArgb(0, &HC0, &H40)
        defaultColors(113) = Color.FromArgb(&H20, &HC0, &H40)
        defaultColors(114) = Color.FromArgb(&H40, &HC0, &H40)
        defaultColors(115) = Color.FromArgb(&H60, &HC0, &H40)
        defaultColors(116) = Color.FromArgb(&H80, &HC0, &H40)
        defaultColors(117) = Color.FromArgb(&HA0, &HC0, &H40)
        defaultColors(118) = Color.FromArgb(&HC0, &HC0, &H40)
        defaultColors(119) = Color.FromArgb(&HE0, &HC0, &H40)

        defaultColors(120) = Color.FromArgb(0, &HE0, &H40)
        defaultColors(121) = Color.FromArgb(&H20, &HE0, &H40)
        defaultColors(122) = Color.FromArgb(&H40, &HE0, &H40)
        defaultColors(123) = Color.FromArgb(&H60, &HE0, &H40)
        defaultColors(124) = Color.FromArgb(&H80, &HE0, &H40)
        defaultColors(125) = Color.FromArgb(&HA0, &HE0, &H40)
        defaultColors(126) = Color.FromArgb(&HC0, &HE0, &H40)
        defaultColors(127) = Color.FromArgb(&HE0, &HE0, &H40)

        defaultColors(128) = Color.FromArgb(0, 0, &H80)
        defaultColors(129) = Color.FromArgb(&H20, 0, &H80)
        defaultColors(130) = Color.FromArgb(&H40, 0, &H80)
        defaultColors(131) = Color.FromArgb(&H60, 0, &H80)
        defaultColors(132) = Color.FromArgb(&H80, 0, &H80)
        defaultColors(133) = Color.FromArgb(&HA0, 0, &H80)
        defaultColors(134) = Color.FromArgb(&HC0, 0, &H80)
        defaultColors(135) = Color.FromArgb(&HE0, 0, &H80)

        defaultColors(136) = Color.FromArgb(0, &H20, &H80)
        defaultColors(137) = Color.FromArgb(&H20, &H20, &H80)
        defaultColors(138) = Color.FromArgb(&H40, &H20, &H80)
        defaultColors(139) = Color.FromArgb(&H60, &H20, &H80)
        defaultColors(140) = Color.FromArgb(&H80, &H20, &H80)
        defaultColors(141) = Color.FromArgb(&HA0, &H20, &H80)
        defaultColors(142) = Color.FromArgb(&HC0, &H20, &H80)
        defaultColors(143) = Color.FromArgb(&HE0, &H20, &H80)

        defaultColors(144) = Color.FromArgb(0, &H40, &H80)
        defaultColors(145) = Color.FromArgb(&H20, &H40, &H80)
        defaultColors(146) = Color.FromArgb(&H40, &H40, &H80)
        defaultColors(147) = Color.FromArgb(&H60, &H40, &H80)
        defaultColors(148) = Color.FromArgb(&H80, &H40, &H80)
        defaultColors(149) = Color.FromArgb(&HA0, &H40, &H80)
        defaultColors(150) = Color.FromArgb(&HC0, &H40, &H80)
        defaultColors(151) = Color.FromArgb(&HE0, &H40, &H80)

        defaultColors(152) = Color.FromArgb(0, &H60, &H80)
        defaultColors(153) = Color.FromArgb(&H20, &H60, &H80)
        defaultColors(154) = Color.FromArgb(&H40, &H60, &H80)
        defaultColors(155) = Color.FromArgb(&H60, &H60, &H80)
        defaultColors(156) = Color.FromArgb(&H80, &H60, &H80)
        defaultColors(157) = Color.FromArgb(&HA0, &H60, &H80)
        defaultColors(158) = Color.FromArgb(&HC0, &H60, &H80)
        defaultColors(159) = Color.FromArgb(&HE0, &H60, &H80)

        defaultColors(160) = Color.FromArgb(0, &H80, &H80)
        defaultColors(161) = Color.FromArgb(&H20, &H80, &H80)
        defaultColors(162) = Color.FromArgb(&H40, &H80, &H80)
        defaultColors(163) = Color.FromArgb(&H60, &H80, &H80)
        defaultColors(164) = Color.FromArgb(&H80, &H80, &H80)
        defaultColors(165) = Color.FromArgb(&HA0, &H80, &H80)
        defaultColors(166) = Color.FromArgb(&HC0, &H80, &H80)
        defaultColors(167) = Color.FromArgb(&HE0, &H80, &H80)

        defaultColors(168) = Color.FromArgb(0, &HA0, &H80)
        defaultColors(169) = Color.FromArgb(&H20, &HA0, &H80)
        defaultColors(170) = Color.FromArgb(&H40, &HA0, &H80)
        defaultColors(171) = Color.FromArgb(&H60, &HA0, &H80)
        defaultColors(172) = Color.FromArgb(&H80, &HA0, &H80)
        defaultColors(173) = Color.FromArgb(&HA0, &HA0, &H80)
        defaultColors(174) = Color.FromArgb(&HC0, &HA0, &H80)
        defaultColors(175) = Color.FromArgb(&HE0, &HA0, &H80)

        defaultColors(176) = Color.FromArgb(0, &HC0, &H80)
        defaultColors(177) = Color.FromArgb(&H20, &HC0, &H80)
        defaultColors(178) = Color.FromArgb(&H40, &HC0, &H80)
        defaultColors(179) = Color.FromArgb(&H60, &HC0, &H80)
        defaultColors(180) = Color.FromArgb(&H80, &HC0, &H80)
        defaultColors(181) = Color.FromArgb(&HA0, &HC0, &H80)
        defaultColors(182) = Color.FromArgb(&HC0, &HC0, &H80)
        defaultColors(183) = Color.FromArgb(&HE0, &HC0, &H80)

        defaultColors(184) = Color.FromArgb(0, &HE0, &H80)
        defaultColors(185) = Color.FromArgb(&H20, &HE0, &H80)
        defaultColors(186) = Color.FromArgb(&H40, &HE0, &H80)
        defaultColors(187) = Color.FromArgb(&H60, &HE0, &H80)
        defaultColors(188) = Color.FromArgb(&H80, &HE0, &H80)
        defaultColors(189) = Color.FromArgb(&HA0, &HE0, &H80)
        defaultColors(190) = Color.FromArgb(&HC0, &HE0, &H80)
        defaultColors(191) = Color.FromArgb(&HE0, &HE0, &H80)

        defaultColors(192) = Color.FromArgb(0, 0, &HC0)
        defaultColors(193) = Color.FromArgb(&H20, 0, &HC0)
        defaultColors(194) = Color.FromArgb(&H40, 0, &HC0)
        defaultColors(195) = Color.FromArgb(&H60, 0, &HC0)
        defaultColors(196) = Color.FromArgb(&H80, 0, &HC0)
        defaultColors(197) = Color.FromArgb(&HA0, 0, &HC0)
        defaultColors(198) = Color.FromArgb(&HC0, 0, &HC0)
        defaultColors(199) = Color.FromArgb(&HE0, 0, &HC0)

        defaultColors(200) = Color.FromArgb(0, &H20, &HC0)
        defaultColors(201) = Color.FromArgb(&H20, &H20, &HC0)
        defaultColors(202) = Color.FromArgb(&H40, &H20, &HC0)
        defaultColors(203) = Color.FromArgb(&H60, &H20, &HC0)
        defaultColors(204) = Color.FromArgb(&H80, &H20, &HC0)
        defaultColors(205) = Color.FromArgb(&HA0, &H20, &HC0)
        defaultColors(206) = Color.FromArgb(&HC0, &H20, &HC0)
        defaultColors(207) = Color.FromArgb(&HE0, &H20, &HC0)

        defaultColors(208) = Color.FromArgb(0, &H40, &HC0)
        defaultColors(209) = Color.FromArgb(&H20, &H40, &HC0)
        defaultColors(210) = Color.FromArgb(&H40, &H40, &HC0)
        defaultColors(211) = Color.FromArgb(&H60, &H40, &HC0)
        defaultColors(212) = Color.FromArgb(&H80, &H40, &HC0)
        defaultColors(213) = Color.FromArgb(&HA0, &H40, &HC0)
        defaultColors(214) = Color.FromArgb(&HC0, &H40, &HC0)
        defaultColors(215) = Color.FromArgb(&HE0, &H40, &HC0)

        defaultColors(216) = Color.FromArgb(0, &H60, &HC0)
        defaultColors(217) = Color.FromArgb(&H20, &H60, &HC0)
        defaultColors(218) = Color.FromArgb(&H40, &H60, &HC0)
        defaultColors(219) = Color.FromArgb(&H60, &H60, &HC0)
        defaultColors(220) = Color.FromArgb(&H80, &H60, &HC0)
        defaultColors(221) = Color.FromArgb(&HA0, &H60, &HC0)
        defaultColors(222) = Color.FromArgb(&HC0, &H60, &HC0)
        defaultColors(223) = Color.FromArgb(&HE0, &H60, &HC0)

        defaultColors(224) = Color.FromArgb(0, &H80, &HC0)
        defaultColors(225) = Color.FromArgb(&H20, &H80, &HC0)
        defaultColors(226) = Color.FromArgb(&H40, &H80, &HC0)
        defaultColors(227) = Color.FromArgb(&H60, &H80, &HC0)
        defaultColors(228) = Color.FromArgb(&H80, &H80, &HC0)
        defaultColors(229) = Color.FromArgb(&HA0, &H80, &HC0)
        defaultColors(230) = Color.FromArgb(&HC0, &H80, &HC0)
        defaultColors(231) = Color.FromArgb(&HE0, &H80, &HC0)

        defaultColors(232) = Color.FromArgb(0, &HA0, &HC0)
        defaultColors(233) = Color.FromArgb(&H20, &HA0, &HC0)
        defaultColors(234) = Color.FromArgb(&H40, &HA0, &HC0)
        defaultColors(235) = Color.FromArgb(&H60, &HA0, &HC0)
        defaultColors(236) = Color.FromArgb(&H80, &HA0, &HC0)
        defaultColors(237) = Color.FromArgb(&HA0, &HA0, &HC0)
        defaultColors(238) = Color.FromArgb(&HC0, &HA0, &HC0)
        defaultColors(239) = Color.FromArgb(&HE0, &HA0, &HC0)

        defaultColors(240) = Color.FromArgb(0, &HC0, &HC0)
        defaultColors(241) = Color.FromArgb(&H20, &HC0, &HC0)
        defaultColors(242) = Color.FromArgb(&H40, &HC0, &HC0)
        defaultColors(243) = Color.FromArgb(&H60, &HC0, &HC0)
        defaultColors(244) = Color.FromArgb(&H80, &HC0, &HC0)
        defaultColors(245) = Color.FromArgb(&HA0, &HC0, &HC0)

        defaultColors(246) = Color.FromArgb(&HFF, &HFB, &HF0)
        defaultColors(247) = Color.FromArgb(&HA0, &HA0, &HA4)
        defaultColors(248) = Color.FromArgb(&H80, &H80, &H80)
        defaultColors(249) = Color.FromArgb(&HFF, 0, 0)
        defaultColors(250) = Color.FromArgb(0, &HFF, 0)
        defaultColors(251) = Color.FromArgb(&HFF, &HFF, 0)
        defaultColors(252) = Color.FromArgb(0, 0, &HFF)
        defaultColors(253) = Color.FromArgb(&HFF, 0, &HFF)
        defaultColors(254) = Color.FromArgb(0, &HFF, &HFF)
        defaultColors(255) = Color.FromArgb(&HFF, &HFF, &HFF)
    End Sub
    ''' <summary>
    ''' デフォルトのカラーテーブルに含まれる色を取得する
    ''' </summary>
    ''' <param name="index">色番号</param>
    ''' <returns>色</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDefaultColor(ByVal index As Integer) As Color
        ' There is no range check, so an index outside 0 to 255 throws IndexOutOfRangeException.
        Return defaultColors(index)
    End Function

    ''' <summary>
    ''' 指定した色がデフォルトテーブルに含まれているか確認し、含まれていたら色番号<br/>
    ''' まったく一致する色がなければ-1を返す
    ''' </summary>
    ''' <param name="color">確認する色</param>
    ''' <returns>色番号</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDefaultColorID(ByRef color As Color) As Integer
        ' Linear search comparing ToArgb values, so alpha counts and a partly transparent colour
        ' never matches. When two entries hold the same value the lower index wins: entries 2 and
        ' 32 are equal, so that colour returns 2.
        For i As Integer = 0 To defaultColors.Count - 1
            If defaultColors(i).ToArgb = color.ToArgb Then
                Return i
            End If
        Next

        Return -1
    End Function


    ''' <summary>
    ''' ビットマップから色パレットデータを自動設定する
    ''' </summary>
    ''' <param name="bmp">256色以下にカラーリングされたビットマップ</param>
    ''' <remarks></remarks>
    Public Sub SetPaletteDataFromBitmap8(ByRef bmp As Bitmap)
        ' Accepts only 8bpp indexed bitmaps; any other pixel format throws CGSIIException before
        ' the palette is touched.
        If bmp.PixelFormat <> Imaging.PixelFormat.Format8bppIndexed Then
            Throw New CGSIIException("ビットマップが8bitではありません。")
        End If

        ' Bitmap.Palette returns a copy, so it is fetched once and its entries are read from the
        ' local array.
        Dim palette() As Color = bmp.Palette.Entries

        ' All 256 slots are copied, so the palette must have at least 256 entries; entries after
        ' index 255 are ignored.
        For i As Integer = 0 To 255
            Me.Graphics.ColorPalette(i) = palette(i)
        Next

        Return
    End Sub

    ''' <summary>
    ''' ビットマップファイルから色パレットデータを自動設定する
    ''' </summary>
    ''' <param name="filePath">256色以下にカラーリングされたビットマップファイルパス</param>
    ''' <remarks></remarks>
    Public Sub SetPaletteDataFromBitmap8(ByVal filePath As String)
        ' Opens the bitmap from the file, copies its palette and disposes the bitmap on return. A
        ' file that is not 8bpp indexed throws from the overload above.
        Using bmp As New Bitmap(filePath)
            Call SetPaletteDataFromBitmap8(bmp)
        End Using

        Return
    End Sub

    ''' <summary>
    ''' 指定した針を通る複数色色調をすべて抽出する
    ''' </summary>
    ''' <param name="isHiban">true -> 杼番を使用する、false -> 色番を使用する</param>
    ''' <param name="minColorNum">最小色数</param>
    ''' <param name="maxColorNum">最大色数</param>
    ''' <param name="dispHaribans">表示針データ</param>
    ''' <param name="sortsList">色数順にソートするかどうか</param>
    ''' <param name="isAscending">昇順、降順</param>
    ''' <returns>色管理番号リストのリスト</returns>
    ''' <remarks></remarks>
    Public Function ExtractMultipleColorList(ByVal isHiban As Boolean, ByVal minColorNum As Integer, ByVal maxColorNum As Integer, _
                                             Optional ByVal dispHaribans As List(Of UInt16) = Nothing, _
                                             Optional ByVal sortsList As Boolean = True, _
                                             Optional ByVal isAscending As Boolean = True _
                                             ) As List(Of List(Of Byte))
        ' For each Hariban, collects per Koshiban the non-zero Hibans (or Irobans, when isHiban is
        ' False) of counted records whose bit for that Hariban is set. Each set with at least
        ' minColorNum members becomes a key through CreateStringFromColorIdList. Duplicate keys
        ' across Haribans and Koshibans are dropped, and the keys are parsed back into lists,
        ' which are sorted unless sortsList is False.
        If Me.DataRecords.Count < 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_CGSII_NULL)
        End If

        Dim haribanTotal As UInt16 = Me.TableData.HariNum
        ' Starts at 1, so the first flush happens at the first counted record whose Koshiban is
        ' not 1. If the data begins at Koshiban 5, that flush runs on empty lists and contributes
        ' nothing to the result.
        Dim currentKoshiban As UInt16 = 1
        Dim colorStringList As New List(Of String)
        ' One colour list per Hariban, indexed from 0 and sized by TableData.HariNum. dispHaribans
        ' holds one-based numbers, hence the i + 1 lookups.
        Dim colorList(haribanTotal - 1) As List(Of Byte)
        For i As Integer = 0 To colorList.Count - 1
            colorList(i) = New List(Of Byte)
        Next
        Dim dispHaribansFlg As Boolean = dispHaribans IsNot Nothing

        ' 越が終わるごとに、その越の針ごとの色を登録する
        Dim addKoshiColors As Action =
            Sub()
                For i As Integer = 0 To haribanTotal - 1
                    ' When dispHaribans is given, only the one-based Haribans it lists are
                    ' considered; Nothing means all Haribans are used.
                    If dispHaribansFlg = False OrElse dispHaribans.IndexOf(i + 1) <> -1 Then '表示あり OR 表示針一覧に存在する針
                        ' minColorNum filters on the full size of the set; maxColorNum only limits
                        ' how many colours go into the key.
                        If colorList(i).Count >= minColorNum Then
                            Dim sortedString As String = CreateStringFromColorIdList(colorList(i), maxColorNum)

                            ' The key string makes equal sets compare equal, whatever order their
                            ' colours were collected in.
                            If colorStringList.IndexOf(sortedString) = -1 Then '未登録色
                                '未登録色をリストに追加
                                colorStringList.Add(sortedString)
                            End If
                        End If
                    End If
                Next
            End Sub

        For Each dr As DataRecord In Me.DataRecords
            If dr.ControlByte.IsOTR = False AndAlso dr.ControlByte.IsDLT = False Then
                'レコード前処理、越が変わった段階で前行の処理
                If dr.Koshiban <> currentKoshiban Then

                    ' A Koshiban change flushes the sets of the finished Koshiban before fresh
                    ' empty lists are made for the new one.
                    addKoshiColors()

                    '色リストの初期化
                    colorList = New List(Of Byte)(haribanTotal - 1) {}
                    For i As Integer = 0 To colorList.Count - 1
                        colorList(i) = New List(Of Byte)
                    Next
                End If

                '各行の処理
                For i As Integer = 0 To haribanTotal - 1
                    If dispHaribansFlg = False OrElse dispHaribans.IndexOf(i + 1) <> -1 Then '表示あり OR 表示針一覧に存在する針
                        If dr.GetBit(i) Then
                            If isHiban Then
                                Dim hiban As Byte = dr.Hiban
                                ' Colour 0 is never collected, and each colour is stored once per
                                ' Hariban per Koshiban.
                                If hiban <> 0 AndAlso colorList(i).IndexOf(hiban) = -1 Then
                                    colorList(i).Add(hiban)
                                End If
                            Else
                                Dim iroban As UInt16 = dr.Iroban
                                ' Irobans are stored in the Byte lists, so an Iroban above 255
                                ' fails the conversion to Byte.
                                If iroban <> 0 AndAlso colorList(i).IndexOf(iroban) = -1 Then
                                    colorList(i).Add(iroban)
                                End If
                            End If
                        End If
                    End If
                Next

                currentKoshiban = dr.Koshiban
            End If
        Next
        ' Flushes the last Koshiban, because no following record triggers its flush.
        addKoshiColors()

        '最終設定
        Dim cgsColorList As New List(Of List(Of Byte))

        For Each str As String In colorStringList
            ' Each key parses back to its non-zero colours in descending order, since keys are
            ' built from a descending sort. For example, ids {3, 9, 5} with maxColorNum 2 give the
            ' key 0905 and the list {9, 5}.
            Dim colorIds As List(Of Byte) = ParseToColorIdList(str, maxColorNum)
            ' A key with no colours parses to an empty list and is skipped.
            If colorIds.Count > 0 Then
                cgsColorList.Add(colorIds)
            End If
        Next

        If sortsList Then
            '色数の多さでソート

            Dim cgsColorListSorted As New List(Of List(Of Byte))

            ' Insertion sort into cgsColorListSorted, with fewer colours first. For equal counts
            ' the lists are compared from their last, smallest colour toward the first, and the
            ' smaller colour goes earlier, so {5, 2} goes before {4, 3} because 2 is below 3.
            For i As Integer = 0 To cgsColorList.Count - 1
                Dim sortSrcColorList As List(Of Byte) = cgsColorList(i)

                If cgsColorListSorted.Count = 0 Then 'ソート完了値が空
                    'ただし追加
                    cgsColorListSorted.Add(sortSrcColorList)
                Else
                    Dim isSortedColorListAdded As Boolean = False
                    For j As Integer = 0 To cgsColorListSorted.Count - 1

                        ' A list with fewer colours is inserted before the first longer one.
                        If sortSrcColorList.Count < cgsColorListSorted(j).Count Then
                            '追加色数 < 登録済色数
                            '追加の必要あり

                            '予定より前に挿入
                            cgsColorListSorted.Insert(j, sortSrcColorList)
                            isSortedColorListAdded = True
                            Exit For
                        ElseIf sortSrcColorList.Count = cgsColorListSorted(j).Count Then
                            '追加色数 = 登録済色数
                            '追加の必要はあるかもしれない

                            For k As Integer = 0 To sortSrcColorList.Count - 1
                                ' Scans from the end of both lists. A larger colour moves on to
                                ' the next sorted entry, a smaller one inserts here, and a list
                                ' that is equal throughout also moves on.
                                If sortSrcColorList(sortSrcColorList.Count - 1 - k) > cgsColorListSorted(j).Item(sortSrcColorList.Count - 1 - k) Then
                                    '追加色 > 登録済色
                                    'スルー
                                    Exit For
                                ElseIf sortSrcColorList(sortSrcColorList.Count - 1 - k) < cgsColorListSorted(j).Item(sortSrcColorList.Count - 1 - k) Then
                                    '追加色 < 登録済色
                                    '追加の必要あり

                                    '予定より前に挿入
                                    cgsColorListSorted.Insert(j, sortSrcColorList)
                                    isSortedColorListAdded = True
                                    Exit For
                                End If
                            Next

                            If isSortedColorListAdded Then
                                Exit For
                            End If
                        End If
                    Next

                    ' No place was found before the end, so the list is appended last.
                    If isSortedColorListAdded = False Then
                        '最後に追加
                        cgsColorListSorted.Add(sortSrcColorList)
                    End If
                End If
            Next

            ' isAscending only reverses the colours inside each list so the smallest comes first.
            ' The order of the lists themselves stays fewest colours first either way.
            If isAscending Then '昇順
                For i As Integer = 0 To cgsColorListSorted.Count - 1
                    If cgsColorListSorted(i).Count > 1 Then
                        cgsColorListSorted(i).Reverse()
                    End If
                Next
            End If

            Return cgsColorListSorted
        Else
            ' Unsorted results keep the order in which keys were first found, and their colours
            ' stay in descending order whatever isAscending says.
            Return cgsColorList
        End If
    End Function

    ''' <summary>
    ''' 色IDリストからソートされた文字列を作成する
    ''' </summary>
    ''' <param name="colorIdList">色IDリスト</param>
    ''' <param name="maxColorNum">色の抽出数</param>
    ''' <returns>ソートされた色文字列</returns>
    ''' <remarks></remarks>
    Private Function CreateStringFromColorIdList(ByVal colorIdList As List(Of Byte), Optional ByVal maxColorNum As Integer = 5) As String
        ' Works on a copy, so the caller's list keeps its order. Sorting and then reversing gives
        ' descending ids; the largest maxColorNum ids are written as two hex digits each, and the
        ' rest of the key is padded with 00. For example, {3, 12, 7} with maxColorNum 5 gives
        ' 0C07030000.
        Dim idList As New List(Of Byte)(colorIdList)
        idList.Sort()
        idList.Reverse()

        Dim validColorIdCount As Integer = idList.Count
        If validColorIdCount > maxColorNum Then
            validColorIdCount = maxColorNum
        End If

        Dim sortedColorString As String = ""

        'ソートされた文字列を作成
        For i As Integer = 0 To maxColorNum - 1
            If i < validColorIdCount Then
                sortedColorString &= idList(i).ToString("X2")
            Else
                sortedColorString &= "00"
            End If
        Next

        Return sortedColorString
    End Function

    ''' <summary>
    ''' Reads exactly maxColorNum two-digit hex pairs from the start of str and drops 00 pairs. An
    ''' odd length throws FormatException, and a string shorter than 2 × maxColorNum throws from
    ''' Substring.
    ''' </summary>
    Private Function ParseToColorIdList(ByVal str As String, Optional ByVal maxColorNum As Integer = 5) As List(Of Byte)
        Dim idList As New List(Of Byte)

        If str.Length Mod 2 <> 0 Then
            Throw New FormatException("文字列の長さ正しくありません。")
        End If

        Dim id As Byte

        For i As Integer = 0 To maxColorNum - 1
            id = Byte.Parse(str.Substring(i * 2, 2), Globalization.NumberStyles.HexNumber)

            If id <> 0 Then
                idList.Add(id)
            End If
        Next

        Return idList
    End Function
#End Region
#End Region


End Class
