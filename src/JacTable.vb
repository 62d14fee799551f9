' Keeps a list of JacTableData rows, either read from a comma-separated file of five columns per
' line or filled from a built-in table. Public Read stores the path in FilePath before the private
' Read opens it, so FilePath must be set before that private method runs. Rows are looked up by
' position or by type and record byte count. Two shared methods write files directly: one appends
' a single row, the other rewrites a whole file from the built-in table.
Imports System.IO
Imports System.Text

Public Class JacTable
#Region "プロパティ"
    Public Property TableDatas() As List(Of JacTableData)
        Get
            Return _tableDatas
        End Get
        Private Set(ByVal value As List(Of JacTableData))
            _tableDatas = value
        End Set
    End Property

    Public Property FilePath() As String
        Get
            Return _filePath
        End Get
        Private Set(ByVal value As String)
            _filePath = value
        End Set
    End Property

    Public Property DataNum() As Integer
        Get
            Return _tableDatas.Count
        End Get
        Private Set(ByVal value As Integer)

        End Set
    End Property

    Public Shared Property DefaultFilePath() As String
        Get
            ' Points to the application's own folder plus DEFAULT_FILE_NAME, so it follows
            ' wherever the program is run from.
            Return My.Application.Info.DirectoryPath & "\" & DEFAULT_FILE_NAME
        End Get
        Private Set(ByVal value As String)

        End Set
    End Property

    Public Const DEFAULT_FILE_NAME As String = "jacTable.csv"

#End Region

#Region "メンバ変数"
    ''' <summary>
    ''' テーブルデータ
    ''' </summary>
    Private _tableDatas As New List(Of JacTableData)
    ''' <summary>
    ''' jacTableファイルパス
    ''' </summary>
    Private _filePath As String
#End Region

    ''' <summary>
    ''' デフォルトコンストラクタ
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="filePath">jacTable.csvのパス</param>
    Public Sub New(ByVal filePath As String)
        ' Any failure, whether a missing file, a bad line or a bad value, falls back to the
        ' built-in rows. FilePath still holds the path that failed, because it is set before the
        ' file is opened.
        Try
            '指定されたパスからの読み込みに失敗した場合は初期値で設定
            Read(filePath)
        Catch
            Init()
        End Try
    End Sub

    ''' <summary>
    ''' テーブルデータを初期値(jacTable.csvファイル相当)に設定する
    ''' </summary>
    Private Sub Init()
        ' Clearing first makes this replace rows rather than add to them, which matters after a
        ' Read that failed partway.
        _tableDatas.Clear()

        ' Arguments follow the same five-column order that Read takes from each CSV line. Some
        ' rows repeat a type and second value with a different third value, such as the three
        ' Nishijin 1200 rows.
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 100, 26, 4, True))
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 200, 30, 8, True))
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 400, 58, 8, True))
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 400, 46, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 600, 58, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 700, 66, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 900, 86, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 1000, 92, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 1200, 112, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 1200, 114, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 1200, 116, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 1800, 172, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Nishijin, 2700, 258, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Kiryuu, 400, 45, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Kiryuu, 600, 59, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Kiryuu, 700, 65, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Kiryuu, 800, 75, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Kiryuu, 900, 85, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Kiryuu, 1000, 89, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Kiryuu, 1000, 91, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Kiryuu, 1200, 112, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Bansanji, 900, 82, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Bansanji, 1000, 86, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Bansanji, 1200, 108, 12, True))
        _tableDatas.Add(New JacTableData(JacType.Bansanji, 1300, 86, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Bansanji, 1500, 101, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Bansanji, 1800, 119, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 400, 28, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 800, 56, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 1300, 84, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 1300, 96, 14, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 1300, 42, 32, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 1500, 96, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 1700, 112, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 2600, 168, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 2600, 192, 14, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 2600, 84, 32, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 3000, 192, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 4000, 252, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 4000, 288, 14, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 4000, 126, 32, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 4000, 288, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 5300, 336, 16, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 5300, 384, 14, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 5300, 168, 32, True))
        _tableDatas.Add(New JacTableData(JacType.Endless, 6100, 384, 16, True))
    End Sub

    ''' <summary>
    ''' ファイルから読み込むPrivateメソッド
    ''' </summary>
    Private Sub Read()
        '読み込み
        Try
            Using reader As New StreamReader(FilePath, Encoding.Default)
                Try
                    ' Rows already loaded are dropped before parsing. If a later line fails, the
                    ' list keeps only the lines read up to that point.
                    _tableDatas.Clear()

                    Dim line As String
                    Do
                        line = reader.ReadLine
                        ' In VB a blank line compares equal to Nothing here, so it is skipped. The
                        ' loop still ends only at the real end of the file, where ReadLine returns
                        ' Nothing.
                        If line <> Nothing Then
                            Dim words As String() = line.Split(","c)

                            ' Exactly five fields are required, so a trailing comma, which gives
                            ' six, is rejected.
                            If words.Count <> 5 Then
                                Throw New CGSIIException(CGSIIException.CGSE_JACTABLE_FORMAT)
                            End If

                            ' A non-numeric field raises InvalidCastException, which becomes a
                            ' format error. A number too large for its type, such as 300 for the
                            ' first byte column, raises an overflow exception that passes through
                            ' as is. CBool turns "1" into True and "0" into False, matching what
                            ' AddTableData writes.
                            _tableDatas.Add(New JacTableData(CByte(words(0)), CInt(words(1)), CUInt(words(2)), CUInt(words(3)), CBool(words(4))))
                        End If
                    Loop While line IsNot Nothing
                Catch ic As InvalidCastException
                    Throw New CGSIIException(CGSIIException.CGSE_JACTABLE_FORMAT)
                Catch ex As Exception
                    Throw ex
                End Try
            End Using
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' ファイルから読み込むPublicメソッド
    ''' </summary>
    Public Sub Read(ByVal filePath As String)
        Me.FilePath = filePath
        Read()
    End Sub

    ''' <summary>
    ''' 添え字指定によるテーブルデータの取得
    ''' </summary>
    ''' <param name="index">データ添え字</param>
    ''' <returns>データ</returns>
    Public Function GetTableData(ByVal index As Integer) As JacTableData
        ' The empty check comes before the range check, so an empty table reports the null error
        ' for every index.
        If _tableDatas.Count = 0 Then
            Throw New CGSIIException(CGSIIException.CGSE_JACTABLE_NULL)
        End If

        If index < 0 OrElse index >= _tableDatas.Count Then
            Throw New CGSIIException(CGSIIException.CGSE_JACTABLE_OUTOFRANGE)
        End If

        GetTableData = _tableDatas.Item(index)
    End Function

    ''' <summary>
    ''' jacType, KuchiNumから該当するテーブルデータを取得します。
    ''' </summary>
    ''' <param name="jacType">ジャカードタイプ</param>
    ''' <param name="recordByteNum">記録データのbyte数</param>
    ''' <returns>該当するジャカードタイプ</returns>
    Public Function GetTableData(ByVal jacType As JacType, ByVal recordByteNum As UInt16, Optional ByVal gyouNum As UInt16 = 0, Optional ByVal retsuNum As UInt16 = 0) As JacTableData
        If _tableDatas.Count = 0 Then
            Throw New CGSIIException(CGSIIException.CGSE_JACTABLE_NULL)
        End If

        Dim result As JacTableData

        ' Matches on type and RecordByteNum only. The row and column arguments are used later, and
        ' only when more than one row matches.
        Dim tmpResults As List(Of JacTableData) = _tableDatas.FindAll(Function(data) data.JacType = jacType AndAlso data.RecordByteNum = recordByteNum)

        If tmpResults.Count = 0 Then
            '該当するジャカードタイプが見つからない場合
            Throw New CGSIIException(CGSIIException.CGSE_JACTABLE_UNFOUND)
        Else
            ' With a single match, gyouNum and retsuNum are ignored, even if they disagree with
            ' the row.
            If tmpResults.Count = 1 Then
                '1つしか見つからない場合はこれで確定
                result = tmpResults.Item(0)
            Else
                ' Only when both are zero does the first match in list order win. If just one of
                ' them is zero, the search below still requires that zero to match.
                If gyouNum = 0 AndAlso retsuNum = 0 Then
                    result = tmpResults.Item(0)
                Else
                    'gyouNumとretsuNumの組み合わせを指定してもう一回検索
                    Dim tmpResult As JacTableData = tmpResults.Find(Function(data) data.GyouNum = gyouNum AndAlso data.RetsuNum = retsuNum)

                    If tmpResult Is Nothing Then
                        ' Retries with the two values swapped. For example, if the candidates have
                        ' (GyouNum, RetsuNum) of (46, 12) and (58, 12), then a call with gyouNum
                        ' 12 and retsuNum 46 misses on the first search and finds (46, 12) here.
                        tmpResult = tmpResults.Find(Function(data) data.GyouNum = retsuNum AndAlso data.RetsuNum = gyouNum)

                        If tmpResult Is Nothing Then
                            '該当するジャカードタイプが見つからない場合
                            Throw New CGSIIException(CGSIIException.CGSE_JACTABLE_UNFOUND)
                        End If
                    End If
                    '結局1つになったらこれで確定
                    result = tmpResult
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Jacテーブルに書き込みます。
    ''' </summary>
    Public Shared Sub AddTableData(ByVal filePath As String, ByVal tableData As JacTableData)
        ' The True argument opens the file for appending, so the row goes after any existing lines
        ' and a missing file is created. No JacTable instance is changed, so loaded tables keep
        ' their rows until they are read again.
        Using writer As New StreamWriter(filePath, True, Encoding.Default)
            Try
                ' Writing the flag as 1 or 0 and the type as its byte value lets Read's CByte and
                ' CBool convert them back.
                Dim isDefaultInt As Integer = If(tableData.IsDefault, 1, 0)
                Dim tableDataStr As String = CByte(tableData.JacType).ToString & "," & tableData.KuchiNum.ToString & "," &
                    tableData.GyouNum.ToString & "," & tableData.RetsuNum.ToString & "," & isDefaultInt.ToString & vbCrLf
                writer.Write(tableDataStr)
            Catch ex As Exception
                Throw ex
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' 初期値でjacTable.csvファイルを上書き作成する
    ''' </summary>
    ''' <param name="filePath">ファイルのパス</param>
    Public Shared Sub CreateDefaultCsvFile(ByVal filePath As String)
        ' The parameterless constructor runs Init, so this instance holds exactly the built-in
        ' rows.
        Dim defaultTable As New JacTable

        ' False overwrites any existing file. Encoding.Default matches what Read uses, so the
        ' written file reads back the same way.
        Using writer As New StreamWriter(filePath, False, Encoding.Default)
            Try
                For Each jacTableData As JacTableData In defaultTable._tableDatas
                    ' The last column is always written as 1, whatever IsDefault holds, and every
                    ' built-in row already passes True.
                    Dim tableDataStr As String = CByte(jacTableData.JacType).ToString & "," & jacTableData.KuchiNum.ToString & "," &
                    jacTableData.GyouNum.ToString & "," & jacTableData.RetsuNum.ToString & ",1" & vbCrLf
                    writer.Write(tableDataStr)
                Next
            Catch ex As Exception
                Throw ex
            End Try
        End Using
    End Sub
End Class
