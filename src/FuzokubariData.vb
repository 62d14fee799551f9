' Loads a .FKD file into a needle count and a list of numbers. Read checks the extension, reads a
' two-byte count, then reads that many two-byte values, adding one to each before storing them in
' the list. When the settings mode is on, the file's folder is also saved to settings.
Imports System.IO

''' <summary>
''' Haritsukai(prevous name is “GAREI”)に使う付属針の情報
''' </summary>
Public Class FuzokubariData
  '<値>
  Public Const FUZOKUBARI_HEADER_SIZE As Integer = 2

  '<システム>
  '初期化
  Public Sub New()
    _hariNum = 0
    _haribanList = New List(Of UShort)
  End Sub

  Public Sub New(ByVal filePath As String)
    _hariNum = 0
    _haribanList = New List(Of UShort)
    Read(filePath)
  End Sub

  '読み込み処理
  Public Sub Read(ByVal filePath As String)
    Try
      '拡張子のチェック
      If filePath.Substring(filePath.Length - 4, 4).ToUpper <> ".FKD" Then
        Throw New CGSIIException(CGSIIException.CGSE_FUZOKUBARI_INVALID_EXTENSION)
      End If

      Using fs As FileStream = File.Open(filePath, _
                                         FileMode.Open, _
                                         FileAccess.Read)
        'ファイルヘッダ部分の読み込み
        Dim headerBytes(FUZOKUBARI_HEADER_SIZE - 1) As Byte
        'かなり特殊なヘッダ読み込み(2016/08/13)
        fs.Read(headerBytes, 0, FUZOKUBARI_HEADER_SIZE)
        ' BitConverter uses the machine's byte order, so on little-endian hardware the bytes 03 00
        ' give a count of 3.
        _hariNum = BitConverter.ToUInt16(headerBytes, 0)

        '付属針毎の張り番号取得
        Dim haribanBytes(_hariNum * 2 - 1) As Byte
        fs.Read(haribanBytes, 0, _hariNum * 2)
        ' Clearing first makes a second Read replace the list rather than add to it.
        HaribanList.Clear()
        For i As Integer = 0 To _hariNum - 1
          ' Stored numbers are one higher than in the file, so 0 becomes 1; a file value of 65535
          ' overflows the UShort and throws.
          Dim number As UShort = BitConverter.ToUInt16(haribanBytes, (i * 2)) + 1
          HaribanList.Add(number)
        Next
      End Using

      '針使い格納ディレクトリへの登録
      If CGSIISettings.LastHaritsukaiDirPathMode = True Then
        ' The folder is everything before the last backslash. A path with no backslash names no
        ' folder, and the one already saved is kept.
        Dim lastBackslashIndex As Integer = filePath.LastIndexOf("\")
        If lastBackslashIndex >= 0 Then CGSIISettings.HaritsukaiDirPath = filePath.Substring(0, lastBackslashIndex)
      End If

    Catch ex As Exception
      Throw ex
    End Try
  End Sub

  '<メンバー変数>
  '付属針の本数
  Private _hariNum As UShort
  Public Property HariNum() As UShort
    Get
      Return _hariNum
    End Get
    Private Set
    End Set
  End Property
  '付属針のインデックス
  Private _haribanList As List(Of UShort)
  Public Property HaribanList() As List(Of UShort)
    Get
      Return _haribanList
    End Get
    Private Set
    End Set
  End Property
End Class
