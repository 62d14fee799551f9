''' <summary>
''' CGSIIオブジェクトの描画情報クラス
''' </summary>
Public Class CGSIIGraphics

    ''' <summary>
    ''' 所属するCGSIIオブジェクト
    ''' </summary>
    Private _owner As CGSII

    ''' <summary>
    ''' 色パレット(0~255)を取得します。初期値はデフォルトカラーテーブルです。
    ''' </summary>
    Public ReadOnly Property ColorPalette As Color() = New Color(255) {}

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="owner">所属するCGSIIオブジェクト</param>
    Public Sub New(ByVal owner As CGSII)
        _owner = owner
        For i As Integer = 0 To 255
            ColorPalette(i) = CGSII.GetDefaultColor(i)
        Next
    End Sub

End Class
