''' <summary>レコードインデックスクラス</summary>
Public Class RecordIndex : Implements ICloneable

	''' <summary>レコードインデックスサイズ[byte]</summary>
	Public Const RECORDINDEX_SIZE As Integer = 16

	''' <summary>レコード通し番号(デフォルト/レコードでは参照しないが、暫定的に与えた値)を取得または設定します。</summary>
	Public Property RecordSerialNum As UInteger
	''' <summary>越番(0~9999)を取得または設定します。</summary>
	Public Property Koshiban As UInteger
	''' <summary>連番(0~255)を取得または設定します。審査でのArray番号と対応しています。</summary>
	Public Property Renban As Byte
	''' <summary>杼番(0~99)を取得または設定します。</summary>
	Public Property Hiban As Byte
	''' <summary>色番(0~65535)を取得または設定します。</summary>
	Public Property Iroban As UShort
	''' <summary>予約バイトを取得または設定します。</summary>
	Public Property ReserveBytes As UInteger

	'------------------------------------------------------------------------
	' コンストラクタ
	'------------------------------------------------------------------------
	''' <summary>コンストラクタ</summary>
	Public Sub New()
	End Sub

	''' <summary>コンストラクタ</summary>
	''' <param name="bytes"></param>
	Public Sub New(ByVal bytes As Byte())
		' Parsing is delegated to Read, so a wrong-sized array makes construction fail with the
		' same CGSIIException.
		Me.Read(bytes)
	End Sub

	''' <summary>バイト配列からRecordIndexオブジェクトを生成します。</summary>
	''' <param name="bytes">読み込む情報を格納したbyte配列。</param>
	Public Sub Read(ByVal bytes As Byte())

		'--------------------------------------------------------
		' 引数チェック
		'--------------------------------------------------------
		If bytes.Count <> RECORDINDEX_SIZE Then Throw New CGSIIException(CGSIIException.CGSE_RECORDINDEX_DIFFERSIZE)
		' Besides having 16 elements, the array must be indexed from 0 to 15, because every field
		' below is read at a fixed offset from index 0.
		If LBound(bytes) <> 0 OrElse UBound(bytes) <> RECORDINDEX_SIZE - 1 Then Throw New CGSIIException(CGSIIException.CGSE_ARRAYRANGE)

		' バイト配列から値を取得する
		Me.RecordSerialNum = BitConverter.ToUInt32(bytes, 0)
		' Layout: bytes 0-3 serial number, 4-7 Koshiban, 8 Renban, 9 Hiban, 10-11 Iroban, 12-15
		' reserved. Multi-byte fields go through BitConverter, so they follow the machine's byte
		' order.
		Me.Koshiban = BitConverter.ToUInt32(bytes, 4)
		Me.Renban = bytes(8)
		Me.Hiban = bytes(9)
		Me.Iroban = BitConverter.ToUInt16(bytes, 10)
		Me.ReserveBytes = BitConverter.ToUInt32(bytes, 12)

	End Sub

	''' <summary>レコードインデックス情報をバイト配列化します。</summary>
	''' <returns>レコードインデックス情報のByte配列</returns>
	Public Function GetBytes() As Byte()

		' Builds the same 16-byte layout that Read parses, so Read(GetBytes()) restores equal
		' values.
		Dim bytes(RECORDINDEX_SIZE - 1) As Byte
		Dim tempBytes As Byte()
		' RecordSerialNum
		tempBytes = BitConverter.GetBytes(Me.RecordSerialNum)
		' BitConverter returns a separate 4-byte array for a UInteger, and its bytes are copied
		' into their fixed slot in the record.
		For byteP As Integer = 0 To 3
			bytes(byteP) = tempBytes(byteP)
		Next
		' Koshiban
		tempBytes = BitConverter.GetBytes(Me.Koshiban)
		For byteP As Integer = 0 To 3
			bytes(byteP + 4) = tempBytes(byteP)
		Next
		' Renban, Hiban
		bytes(8) = Me.Renban
		bytes(9) = Me.Hiban
		' Iroban
		tempBytes = BitConverter.GetBytes(Me.Iroban)
		' Iroban is a UShort, so only two bytes are copied, into offsets 10 and 11.
		For byteP As Integer = 0 To 1
			bytes(byteP + 10) = tempBytes(byteP)
		Next
		' ReserveBytes
		tempBytes = BitConverter.GetBytes(Me.ReserveBytes)
		For byteP As Integer = 0 To 3
			bytes(byteP + 12) = tempBytes(byteP)
		Next

		Return bytes

	End Function

	''' <summary>クローンオブジェクトを返し、このインスタンスのディープコピーを作成します。</summary>
	Public Function Clone() As Object Implements ICloneable.Clone

		' All fields are value types, so this member-wise copy shares nothing with the original.
		Return New RecordIndex() With {
			.RecordSerialNum = Me.RecordSerialNum,
			.Koshiban = Me.Koshiban,
			.Renban = Me.Renban,
			.Hiban = Me.Hiban,
			.Iroban = Me.Iroban,
			.ReserveBytes = Me.ReserveBytes
			}

	End Function

	''' <summary>オブジェクトが等しいかを返します。</summary>
	''' <param name="obj">対象とする別のオブジェクト。</param>
	''' <returns>2つのオブジェクトが等しい場合はtrue、そうでない場合はfalse。</returns>
	Public Overrides Function Equals(ByVal obj As Object) As Boolean

		' Anything that is not a RecordIndex, including Nothing, compares unequal. Otherwise all
		' six fields must match, including the serial number and the reserved bytes.
		Dim targetObj As RecordIndex = TryCast(obj, RecordIndex)
		If targetObj Is Nothing Then Return False

		If Not (Me.RecordSerialNum = targetObj.RecordSerialNum) Then Return False
		If Not (Me.Koshiban = targetObj.Koshiban) Then Return False
		If Not (Me.Renban = targetObj.Renban) Then Return False
		If Not (Me.Hiban = targetObj.Hiban) Then Return False
		If Not (Me.Iroban = targetObj.Iroban) Then Return False
		If Not (Me.ReserveBytes = targetObj.ReserveBytes) Then Return False

		Return True

	End Function

End Class
