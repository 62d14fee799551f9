' Holds a grid of dots (1 black, 0 white) that is read from and written to a ".FB" file, and keeps
' it twice: the unshifted base in defSoshikiData and a view in curSoshikiData that is the base
' shifted circularly by DX and DY. Assigning DX or DY reruns Slide to rebuild the view. SetValue
' writes both the view cell and the base cell found by undoing the shift, so the two stay in step.
' GetValue, GetData and GetBitmap read the view, while Write and Equals use the base. Create or
' Read must run first to allocate both arrays.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>組織データにアクセスするインターフェースを提供するクラスです。</summary>
Public Class SoshikiData : Implements ICloneable
	Private _yokoNum As UShort
	Private _tateNum As UShort

	Property YokoNum As UShort
		Get
			Return _yokoNum
		End Get
		Private Set(value As UShort)
			_yokoNum = value
		End Set
	End Property
	Property TateNum As UShort
		Get
			Return _tateNum
		End Get
		Private Set(value As UShort)
			_tateNum = value
		End Set
	End Property
	Property FilePath As String
		Get
			Return _filePath
		End Get
		Private Set(value As String)
			_filePath = value
		End Set
	End Property

	''' <summary>
	''' Leaves both arrays unallocated, so GetData and GetBitmap throw CGSE_SOSHIKI_NULL until
	''' Create or Read runs.
	''' </summary>
	Sub New()
	End Sub

	Sub New(ByVal filePath As String)
		Me.Read(filePath)
	End Sub

	Sub New(ByVal yokoNum As UShort, ByVal tateNum As UShort)
		Me.Create(yokoNum, tateNum)
	End Sub


	'------------------------------------------------------------------------
	' 滑らせの量[px]
	'------------------------------------------------------------------------
	Private _dx As Integer = 0
	''' <summary>
	''' Horizontal shift of the view, accepted only strictly between -YokoNum and YokoNum so that
	''' Slide and SetValue can wrap with a single add or subtract. Every assignment rebuilds the
	''' view from the base, even when the value is unchanged.
	''' </summary>
	Public Property DX As Integer
		Get
			Return _dx
		End Get
		Set(value As Integer)
			If value >= Me.YokoNum OrElse value <= -Me.YokoNum Then Throw New CGSIIException(CGSIIException.CGSE_SOSHIKI_SLIDEVALUE)

			'値をセット
			_dx = value
			'組織データをスライド
			Slide(_dx, Me.DY)
		End Set
	End Property
	Private _dy As Integer = 0
	''' <summary>
	''' Vertical counterpart of DX, bounded by TateNum; Slide is passed the current DX so both
	''' shifts apply together.
	''' </summary>
	Public Property DY As Integer
		Get
			Return _dy
		End Get
		Set(value As Integer)
			If value >= Me.TateNum OrElse value <= -Me.TateNum Then Throw New CGSIIException(CGSIIException.CGSE_SOSHIKI_SLIDEVALUE)

			'値をセット
			_dy = value
			'組織データをスライド
			Slide(Me.DX, _dy)
		End Set
	End Property


	''' <summary>
	''' 組織ファイルからデータを読み込みます。
	''' </summary>
	Private Sub Read()

		Try
			' File layout: width and then height as 16-bit little-endian values, followed by one
			' byte per dot in row order (every x for y = 0, then y = 1, and so on).
			Using fs As FileStream = File.Open(Me.FilePath, FileMode.Open, FileAccess.Read)
				Try

					Dim tempBytes(3) As Byte
					fs.Read(tempBytes, 0, 4)

					Me.YokoNum = CUShort(tempBytes(0) + (tempBytes(1) * 256))
					Me.TateNum = CUShort(tempBytes(2) + (tempBytes(3) * 256))

					ReDim tempBytes(Me.YokoNum * Me.TateNum - 1)
					fs.Read(tempBytes, 0, CUShort(Me.YokoNum * Me.TateNum))

					ReDim defSoshikiData(Me.YokoNum - 1, Me.TateNum - 1)
					ReDim curSoshikiData(Me.YokoNum - 1, Me.TateNum - 1)
					For y As Integer = 0 To Me.TateNum - 1
						For x As Integer = 0 To Me.YokoNum - 1
							defSoshikiData(x, y) = tempBytes(x + (y * Me.YokoNum))
							curSoshikiData(x, y) = tempBytes(x + (y * Me.YokoNum))
						Next
					Next

					' Resetting through the properties runs Slide, so a shift left over from an
					' earlier file is dropped and the view matches the new base.
					Me.DX = 0
					Me.DY = 0

				Catch ex As Exception
					Throw ex
				End Try
			End Using
		Catch ex As Exception
			Throw ex
		End Try

	End Sub

	' デフォルト組織データの設定ファイルパス
	Public Sub Read(ByVal filePath As String)
		' Only the last three characters are compared, case-insensitively, so a path shorter than
		' three characters makes Substring throw.
		If filePath.Substring(filePath.Length - 3, 3).ToUpper <> ".FB" Then Throw New CGSIIException(CGSIIException.CGSE_SOSHIKI_INVALID_EXTENSION)
		Me.FilePath = filePath
		Me.Read()

		' パスを保存する設定になっている場合は、組織ファイル保存ディレクトリパスとして設定ファイルに保存する
		If CGSIISettings.LastSoshikiDirPathMode(True) = True Then
			' This runs only after a successful load. A path with no backslash names no folder, and
			' the one already saved is kept.
			Dim dirPathLastIndex = filePath.LastIndexOf("\")
			If dirPathLastIndex < 0 Then Return
			Dim dirPath = filePath.Substring(0, dirPathLastIndex)
			CGSIISettings.SoshikiDirPath(True) = dirPath
		End If
	End Sub

	''' <summary>
	''' 組織データを組織ファイルの形式に適応した２進データにして指定されたファイルに書き込みます。
	''' </summary>
	''' <param name="filePath">書き込み先ファイルのパス</param>
	Public Sub Write(ByVal filePath As String)
		Using fs As FileStream = File.Open(filePath, FileMode.Create, FileAccess.Write)
			Try

				' Saves the header and the base data, not the shifted view, so DX and DY are not
				' stored; the byte order of dots matches what Read parses.
				Dim tempData(4 + (Me.YokoNum * Me.TateNum) - 1) As Byte
				Dim tempBytes As Byte()
				tempBytes = BitConverter.GetBytes(Me.YokoNum)
				tempData(0) = tempBytes(0)
				tempData(1) = tempBytes(1)
				tempBytes = BitConverter.GetBytes(Me.TateNum)
				tempData(2) = tempBytes(0)
				tempData(3) = tempBytes(1)
				For y As Integer = 0 To Me.TateNum - 1
					For x As Integer = 0 To Me.YokoNum - 1
						tempData(4 + x + (y * Me.YokoNum)) = defSoshikiData(x, y)
					Next
				Next

				fs.Write(tempData, 0, tempData.Count)
				Me.FilePath = filePath

			Catch ex As Exception
				Throw ex
			End Try
		End Using
	End Sub

	''' <summary>
	''' 指定された大きさで組織を作成します。（全てのドットは白）
	''' </summary>
	''' <param name="yokoNum">横方向点数</param>
	''' <param name="tateNum">縦方向点数</param>
	Public Sub Create(ByVal yokoNum As UShort, ByVal tateNum As UShort)

		Me.YokoNum = yokoNum
		Me.TateNum = tateNum

		' The backing fields are reset directly, because going through DX or DY would run Slide
		' against arrays not yet sized for the new grid.
		Me._dx = 0
		Me._dy = 0

		Me._filePath = ""

		' ReDim gives zero-filled arrays, so every dot starts white (0) in both the base and the
		' view.
		ReDim defSoshikiData(yokoNum - 1, tateNum - 1)
		ReDim curSoshikiData(yokoNum - 1, tateNum - 1)
	End Sub

	''' <summary>クローンオブジェクトを返し、このインスタンスのディープコピーを作成します。</summary>
	Public Function Clone() As Object Implements ICloneable.Clone

		Return New SoshikiData() With {
			._filePath = Me._filePath,
			._yokoNum = Me._yokoNum,
			._tateNum = Me._tateNum,
			._dx = Me._dx,
			._dy = Me._dy,
			.defSoshikiData = CType(Me.defSoshikiData.Clone, Byte(,)),
			.curSoshikiData = CType(Me.curSoshikiData.Clone, Byte(,))
			}

	End Function

	''' <summary>
	''' オブジェクトが等しいかを返します。
	''' </summary>
	''' <param name="obj">対象とする別のオブジェクト。</param>
	''' <returns>2つのオブジェクトが等しい場合はtrue、そうでない場合はfalse。</returns>
	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		Dim targetObj As SoshikiData = TryCast(obj, SoshikiData)
		If targetObj Is Nothing Then Return False

		' Only the path, the size and the base data are compared; two instances with the same dots
		' but different DX or DY still compare equal.
		If Not Me.FilePath.Equals(targetObj.FilePath) Then Return False
		If Not Me.YokoNum = targetObj.YokoNum Then Return False
		If Not Me.TateNum = targetObj.TateNum Then Return False

		For x As Integer = 0 To Me.YokoNum - 1
			For y As Integer = 0 To Me.TateNum - 1
				If Not (Me.defSoshikiData(x, y) = targetObj.defSoshikiData(x, y)) Then Return False
			Next
		Next

		Return True
	End Function

	''' <summary>
	''' DXとDYの値を反映した組織データを２次元配列で返します。
	''' </summary>
	''' <returns>DXとDYの値を反映した組織データ</returns>
	Public Function GetData() As Byte(,)
		' Returns the live view array, not a copy, and a later change to DX or DY overwrites its
		' contents.
		If curSoshikiData Is Nothing Then Throw New CGSIIException(CGSIIException.CGSE_SOSHIKI_NULL)
		Return curSoshikiData
	End Function

	''' <summary>
	''' 組織の指定された座標の値を返します。
	''' </summary>
	''' <param name="x">指定する座標のx軸成分</param>
	''' <param name="y">指定する座標のy軸成分</param>
	''' <returns>指定された座標の値を返します。</returns>
	Public Function GetValue(ByVal x As Integer, ByVal y As Integer) As Byte
		Try
			Return curSoshikiData(x, y)
		Catch ex As IndexOutOfRangeException
			Throw New CGSIIException(CGSIIException.CGSE_SOSHIKI_OUTOFRANGE)
		End Try
	End Function

	''' <summary>
	''' DX、DYの値を加味した値をセットします。
	''' </summary>
	''' <param name="x">セットする座標のx軸成分</param>
	''' <param name="y">セットする座標のy軸成分</param>
	''' <param name="value">セットする値</param>
	Public Sub SetValue(ByVal x As Integer, ByVal y As Integer, ByVal value As Byte)
		Dim trueX As Integer = 0
		Dim trueY As Integer = 0

		' Undoes the shift to find the base cell that Slide maps onto (x, y). With YokoNum 10 and
		' DX 3, view x 1 gives 1 - 3 = -2, wrapped to 8, and Slide sends base 8 to 8 + 3 - 10 = 1.
		If x - Me.DX >= Me.YokoNum Then
			trueX = x - Me.DX - Me.YokoNum
		ElseIf x - Me.DX < 0 Then
			trueX = x - Me.DX + Me.YokoNum
		Else
			trueX = x - Me.DX
		End If
		If y - Me.DY >= Me.TateNum Then
			trueY = y - Me.DY - Me.TateNum
		ElseIf y - Me.DY < 0 Then
			trueY = y - Me.DY + Me.TateNum
		Else
			trueY = y - Me.DY
		End If

		Try
			' The view is written first, so an out-of-range (x, y) throws before the base data is
			' changed.
			curSoshikiData(x, y) = value
			defSoshikiData(trueX, trueY) = value
		Catch ex As IndexOutOfRangeException
			Throw New CGSIIException(CGSIIException.CGSE_SOSHIKI_OUTOFRANGE)
		End Try

	End Sub

	''' <summary>
	''' 指定された座標に黒をセットします。
	''' </summary>
	''' <param name="x">セットする座標のx軸成分</param>
	''' <param name="y">セットする座標のy軸成分</param>
	Public Sub SetBlack(ByVal x As Integer, ByVal y As Integer)
		SetValue(x, y, 1)
	End Sub

	''' <summary>
	''' 指定された座標に白をセットします。
	''' </summary>
	''' <param name="x">セットする座標のx軸成分</param>
	''' <param name="y">セットする座標のy軸成分</param>
	Public Sub SetWhite(ByVal x As Integer, ByVal y As Integer)
		SetValue(x, y, 0)
	End Sub

	''' <summary>
	''' 指定された座標の色を反転させます。
	''' </summary>
	''' <param name="x">反転させる座標のx軸成分</param>
	''' <param name="y">反転させる座標のy軸成分</param>
	Public Sub SetReturnValue(ByVal x As Integer, ByVal y As Integer)
		'黒の場合
		If GetValue(x, y) = 1 Then
			' Only 0 and 1 are toggled; any other stored value is left as it is.
			SetValue(x, y, 0)
			'白の場合
		ElseIf GetValue(x, y) = 0 Then
			SetValue(x, y, 1)
		End If
	End Sub

	''' <summary>
	''' 画面に描画するためのビットマップを生成します。
	''' </summary>
	''' <param name="pxWidth">各ドットをbitmap上でどの程度の大きさで描画するか</param>
	''' <returns>組織の描画内容が反映されたビットマップ</returns>
	Public Function GetBitmap(ByVal pxWidth As Integer) As Bitmap
		' Each dot gets a pxWidth square plus one pixel of spacing, with one more pixel closing
		' the far edge: 10 dots at pxWidth 8 give 10 * 9 + 1 = 91 pixels.
		If curSoshikiData Is Nothing Then Throw New CGSIIException(CGSIIException.CGSE_SOSHIKI_NULL)

		'Bitmap作成準備
		Dim bmp As New Bitmap(Me.YokoNum * (pxWidth + 1) + 1,
							  Me.TateNum * (pxWidth + 1) + 1,
							  System.Drawing.Imaging.PixelFormat.Format24bppRgb)

		'Bitmapデータを2次元配列にコピー
		Dim bmpData As BitmapData = bmp.LockBits(
			New Rectangle(0, 0, bmp.Width, bmp.Height),
			ImageLockMode.ReadWrite,
			bmp.PixelFormat)
		Dim stride As Integer = bmpData.Stride

		' Pixels are edited in a managed copy of the locked buffer; stride gives the row length in
		' bytes because rows may be padded beyond width * 3.
		Dim bytes(bmpData.Stride * bmp.Height - 1) As Byte

		Marshal.Copy(bmpData.Scan0, bytes, 0, bytes.Length)

		'横、縦を１ドットずつ処理
		For x = 0 To Me.YokoNum - 1
			For y = 0 To Me.TateNum - 1

				Dim drawColor As Color
				'色をセット
				If (curSoshikiData(x, y)) = 1 Then
					drawColor = Color.Black
				Else
					drawColor = Color.White
				End If

				'ビットマップのうち描画対象となるドットを塗りつぶし
				For pxX = 0 To pxWidth - 1
					For pxY = 0 To pxWidth - 1
						' Both axes are mirrored: dot x is drawn in block YokoNum - 1 - x, one
						' pixel in from the block edge, and each pixel is three bytes in blue,
						' green, red order. With pxWidth 8 and YokoNum 10, dot 0 starts at pixel
						' column 9 * 9 + 1 = 82. Spacing pixels are never written.
						bytes(3 * (pxX + ((Me.YokoNum - 1 - x) * (pxWidth + 1)) + 1) + (pxY + ((Me.TateNum - 1 - y) * (pxWidth + 1)) + 1) * stride) = drawColor.B
						bytes(3 * (pxX + ((Me.YokoNum - 1 - x) * (pxWidth + 1)) + 1) + (pxY + ((Me.TateNum - 1 - y) * (pxWidth + 1)) + 1) * stride + 1) = drawColor.G
						bytes(3 * (pxX + ((Me.YokoNum - 1 - x) * (pxWidth + 1)) + 1) + (pxY + ((Me.TateNum - 1 - y) * (pxWidth + 1)) + 1) * stride + 2) = drawColor.R
					Next
				Next
			Next
		Next

		Marshal.Copy(bytes, 0, bmpData.Scan0, bytes.Length)

		bmp.UnlockBits(bmpData)

		Return bmp

	End Function

	''' <summary>
	''' getBitmap()で生成したビットマップ上の座標を組織上の座標に変換して返します。
	''' </summary>
	''' <param name="x">変換する座標のbitmap上のx軸成分</param>
	''' <param name="y">変換する座標のbitmap上のy軸成分</param>
	''' <param name="pxWidth">getBitmap()の引数と同じ数を指定する必要があります。</param>
	''' <returns>組織上の座標を表すポイントオブジェクト</returns>
	Public Function BitmapCoordinateToSoshikiCoordinate(ByVal x As Integer, ByVal y As Integer, Optional pxWidth As Integer = 8) As System.Drawing.Point

		' Inverts GetBitmap's layout: pixel 85 with pxWidth 8 lies in block 85 \ 9 = 9, and with
		' YokoNum 10 un-mirroring gives dot 10 - 1 - 9 = 0. A spacing pixel counts toward the
		' block after it, and a point past the drawn area returns (0, 0).
		Dim bmpX As Integer = x \ (pxWidth + 1)
		Dim bmpY As Integer = y \ (pxWidth + 1)

		If bmpX > Me.YokoNum - 1 OrElse bmpY > Me.TateNum - 1 Then
			Return New Point(0, 0)
		End If

		Return New Point(Me.YokoNum - 1 - bmpX, Me.TateNum - 1 - bmpY)

	End Function

	Private Sub Slide(ByVal moveX As Integer, ByVal moveY As Integer)
		If defSoshikiData Is Nothing Then Throw New CGSIIException(CGSIIException.CGSE_SOSHIKI_NULL)

		Dim setX As Integer = 0
		Dim setY As Integer = 0

		For x As Integer = 0 To Me.YokoNum - 1
			If x + moveX >= Me.YokoNum Then
				' Base cell x goes to view cell x + moveX, wrapped once around the width. With
				' YokoNum 10 and moveX 3, base 8 lands at 1.
				setX = x + moveX - Me.YokoNum
			ElseIf x + moveX < 0 Then
				setX = x + moveX + Me.YokoNum
			Else
				setX = x + moveX
			End If

			For y As Integer = 0 To Me.TateNum - 1
				If y + moveY >= Me.TateNum Then
					setY = y + moveY - Me.TateNum
				ElseIf y + moveY < 0 Then
					setY = y + moveY + Me.TateNum
				Else
					setY = y + moveY
				End If
				curSoshikiData(setX, setY) = defSoshikiData(x, y)
			Next
		Next

	End Sub

	''' <summary>
	''' Unshifted grid indexed (x, y), YokoNum by TateNum; this is what Write saves and Equals
	''' compares.
	''' </summary>
	Private defSoshikiData(,) As Byte		'デフォルト組織データ（左上を起点とする）
	''' <summary>
	''' The base shifted by DX and DY, rebuilt by Slide and partly updated by SetValue.
	''' </summary>
	Private curSoshikiData(,) As Byte    'データ表示時の組織データ
	Private _filePath As String

End Class
