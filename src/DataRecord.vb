''' <summary>データレコードクラス</summary>
''' <remarks>
''' 1レコードはタイトルブロックのRecordByteNumバイトで、次の配置です。
''' 0: 制御バイト、1-4: RecordSerialNum、5-8: Koshiban、9: Renban、10: Hiban、11-12: Iroban、
''' 13: Hibako、14: 予約(0)、15以降: Data(1針1ビット、針インデックスiはData(i \ 8)のビット(1 &lt;&lt; (i Mod 8)))
''' </remarks>
Public Class DataRecord : Implements ICloneable

	''' <summary>Dataより前のバイト数</summary>
	Private Const HEADER_SIZE As Integer = 15

	''' <summary>制御バイトを取得または設定します。</summary>
	Public Property ControlByte As ControlByteData
	''' <summary>レコード通し番号を取得または設定します。</summary>
	Public Property RecordSerialNum As UInteger
	''' <summary>越番を取得または設定します。</summary>
	Public Property Koshiban As UInteger
	''' <summary>連番を取得または設定します。</summary>
	Public Property Renban As Byte
	''' <summary>杼番を取得または設定します。</summary>
	Public Property Hiban As Byte
	''' <summary>色番を取得または設定します。</summary>
	Public Property Iroban As UShort
	''' <summary>杼箱番を取得または設定します。</summary>
	Public Property Hibako As Byte
	''' <summary>針データ(1針1ビット)を取得または設定します。</summary>
	Public Property Data As Byte()
	''' <summary>穴針番を取得または設定します。</summary>
	Public Property HoleHaribans As List(Of UInt16)

	''' <summary>ファイルから読み込んだバイト配列からDataRecordオブジェクトを生成します。</summary>
	''' <param name="bytes">1レコード分のバイト配列</param>
	Public Sub New(ByVal bytes As Byte())
		' The minimum is HEADER_SIZE + 1 = 16 bytes, so Data always holds at least one byte. A
		' 15-byte array throws before any field is read.
		If bytes.Count < HEADER_SIZE + 1 Then Throw New CGSIIException(CGSIIException.CGSE_DATAREC_TOOSMALL)

		Me.ControlByte = New ControlByteData(bytes(0))
		' Multi-byte fields go through BitConverter, so they follow the platform byte order. On
		' little-endian hosts, bytes 11-12 of 44, 1 give Iroban 44 + 256 = 300.
		Me.RecordSerialNum = BitConverter.ToUInt32(bytes, 1)
		Me.Koshiban = BitConverter.ToUInt32(bytes, 5)
		Me.Renban = bytes(9)
		Me.Hiban = bytes(10)
		Me.Iroban = BitConverter.ToUInt16(bytes, 11)
		Me.Hibako = bytes(13)
		' 呼び出し側は読み込み用の配列を使い回すため、Dataはコピーして持つ
		Me.Data = New Byte(bytes.Count - HEADER_SIZE - 1) {}
		' Data length is bytes.Count - 15. For example, a 104-byte record gives 89 data bytes,
		' room for 712 needle bits.
		Array.Copy(bytes, HEADER_SIZE, Me.Data, 0, Me.Data.Count)
	End Sub

	''' <summary>針データがすべて0のDataRecordオブジェクトを生成します。</summary>
	''' <param name="recordByteNum">1レコードのバイト数</param>
	Public Sub New(ByVal controlByte As ControlByteData, ByVal recordSerialNum As UInteger, ByVal koshiban As UInteger,
				   ByVal renban As Byte, ByVal hiban As Byte, ByVal iroban As UInt16, ByVal hibako As Byte, ByVal recordByteNum As UInt16)
		' This constructor applies the same 16-byte minimum as the byte-array constructor. Data is
		' zero-filled and sized recordByteNum - 15.
		If recordByteNum < HEADER_SIZE + 1 Then Throw New CGSIIException(CGSIIException.CGSE_DATAREC_TOOSMALL)

		Me.ControlByte = controlByte
		Me.RecordSerialNum = recordSerialNum
		Me.Koshiban = koshiban
		Me.Renban = renban
		Me.Hiban = hiban
		Me.Iroban = iroban
		Me.Hibako = hibako
		Me.Data = New Byte(recordByteNum - HEADER_SIZE - 1) {}
	End Sub

	''' <summary>レコードをファイルに書き込むバイト配列にします。</summary>
	''' <returns>1レコード分のバイト配列</returns>
	Public Function GetBytes() As Byte()
		' Output length is 15 + Data length, so the written record size follows whatever Data
		' currently holds. Byte 14 is left at 0.
		Dim bytes(HEADER_SIZE + Me.Data.Count - 1) As Byte
		' GetByte need not reproduce the byte that was read (a control byte of &H8A comes back as
		' &H88), so a read/write round trip can change byte 0.
		bytes(0) = Me.ControlByte.GetByte()
		BitConverter.GetBytes(Me.RecordSerialNum).CopyTo(bytes, 1)
		BitConverter.GetBytes(Me.Koshiban).CopyTo(bytes, 5)
		bytes(9) = Me.Renban
		bytes(10) = Me.Hiban
		BitConverter.GetBytes(Me.Iroban).CopyTo(bytes, 11)
		bytes(13) = Me.Hibako
		Me.Data.CopyTo(bytes, HEADER_SIZE)
		Return bytes
	End Function

	''' <summary>指定した針インデックス(0から)のビットを取得します。</summary>
	''' <param name="index">針インデックス(針番 - 1)</param>
	Public Function GetBit(ByVal index As Integer) As Boolean
		' Valid indexes run from 0 to Data.Count * 8 - 1. With 2 data bytes, index 16 throws.
		If index < 0 OrElse index >= Me.Data.Count * 8 Then Throw New CGSIIException(CGSIIException.CGSE_DATAREC_OUTOFRANGE)
		' Example: index 9 selects Data(1) with mask 1 << 1 = &H02.
		Return (Me.Data(index \ 8) And (1 << (index Mod 8))) <> 0
	End Function

	''' <summary>ビットマスクのビットだけを残した針データを取得します。</summary>
	''' <param name="bitMask">交換針のビットマスク</param>
	Public Function GetKoukanData(ByVal bitMask As Byte()) As Byte()
		' The mask must be exactly as long as Data. The result is a new array and Data is not
		' changed.
		If bitMask.Count <> Me.Data.Count Then Throw New CGSIIException(CGSIIException.CGSE_DATAREC_MASKSIZE)
		Dim bytes(Me.Data.Count - 1) As Byte
		For i As Integer = 0 To Me.Data.Count - 1
			bytes(i) = Me.Data(i) And bitMask(i)
		Next
		Return bytes
	End Function

	''' <summary>ビットマスクのビットだけを指定した針データから設定します。</summary>
	''' <param name="bytes">設定元の針データ</param>
	''' <param name="bitMask">交換針のビットマスク</param>
	Public Sub SetKoukanData(ByVal bytes As Byte(), ByVal bitMask As Byte())
		If bitMask.Count <> Me.Data.Count Then Throw New CGSIIException(CGSIIException.CGSE_DATAREC_MASKSIZE)
		For i As Integer = 0 To Me.Data.Count - 1
			' Bits outside the mask keep their old value; bits inside it come from bytes. Example:
			' Data &H82, bytes &H0F, mask &H03 gives (&H82 And &HFC) Or (&H0F And &H03) = &H83.
			' Only the mask length is checked.
			Me.Data(i) = (Me.Data(i) And Not bitMask(i)) Or (bytes(i) And bitMask(i))
		Next
	End Sub

	''' <summary>指定した針番(1から)のビットだけを指定した針データから設定します。</summary>
	''' <param name="data">設定元の針データ</param>
	''' <param name="haribans">設定する針番</param>
	Public Sub SetPartialData(ByVal data As Byte(), ByVal haribans As List(Of UInt16))
		' Needle numbers are 1-based, and bits for needles not listed stay unchanged. Example:
		' Data {&H81, 0}, source {&HFE, &HFF}, needles 1, 2, 10 clear bit 0 and set bit 1 of byte
		' 0 and bit 1 of byte 1, giving {&H82, &H02}.
		If data.Count <> Me.Data.Count Then Throw New CGSIIException(CGSIIException.CGSE_DATAREC_DIFFERSIZE)
		For Each hariban As UInt16 In haribans
			Dim i As Integer = hariban - 1
			Dim mask As Byte = CByte(1 << (i Mod 8))
			Me.Data(i \ 8) = (Me.Data(i \ 8) And Not mask) Or (data(i \ 8) And mask)
		Next
	End Sub

	''' <summary>クローンオブジェクトを返し、このインスタンスのディープコピーを作成します。</summary>
	Public Function Clone() As Object Implements ICloneable.Clone
		' Passing 15 + Data length satisfies the constructor's size check, then Data is replaced
		' by a copy. HoleHaribans is assigned the same list instance, so the clone and the
		' original share it.
		Return New DataRecord(CType(Me.ControlByte.Clone, ControlByteData), Me.RecordSerialNum, Me.Koshiban, Me.Renban,
							  Me.Hiban, Me.Iroban, Me.Hibako, CUShort(HEADER_SIZE + Me.Data.Count)) With {
			.Data = CType(Me.Data.Clone, Byte()),
			.HoleHaribans = Me.HoleHaribans
		}
	End Function

	''' <summary>オブジェクトが等しいかを返します。HoleHaribansは比較しません。</summary>
	''' <param name="obj">対象とする別のオブジェクト。</param>
	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		Dim targetObj As DataRecord = TryCast(obj, DataRecord)
		If targetObj Is Nothing Then Return False

		' Header fields are compared one by one and the first mismatch returns False. Data is
		' compared element by element; HoleHaribans takes no part.
		If Not Me.ControlByte.Equals(targetObj.ControlByte) Then Return False
		If Me.RecordSerialNum <> targetObj.RecordSerialNum Then Return False
		If Me.Koshiban <> targetObj.Koshiban Then Return False
		If Me.Renban <> targetObj.Renban Then Return False
		If Me.Hiban <> targetObj.Hiban Then Return False
		If Me.Iroban <> targetObj.Iroban Then Return False
		If Me.Hibako <> targetObj.Hibako Then Return False
		Return Me.Data.SequenceEqual(targetObj.Data)
	End Function

End Class
