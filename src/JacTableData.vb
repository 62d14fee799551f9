''' <summary>JACテーブルデータクラス</summary>
Public Class JacTableData : Implements ICloneable
	'----------------------------------------------------------------------------------
	' プロパティ
	'----------------------------------------------------------------------------------
	''' <summary>JACタイプを取得または設定します。</summary>
	Public Property JacType As JacType
	''' <summary>管内№を取得または設定します。</summary>
	Public Property KuchiNum As Integer
	''' <summary>ベースとなるJACレイアウトファイルの行番号を取得または設定します。</summary>
	Public Property GyouNum As UShort
	''' <summary>ベースとなるJACレイアウトファイルの列番号を取得または設定します。</summary>
	Public Property RetsuNum As UShort
	''' <summary>対応するベースとなるJACレイアウトファイルの針の数を取得または設定します。</summary>
	Public Property HariNum As UShort
	''' <summary>対応するベースとなるJACレイアウトファイルのレコードサイズ[byte]を取得または設定します。</summary>
	Public Property RecordByteNum As UShort
	''' <summary>デフォルト種別(2(成田P)-01, 102(成田P)-02, ...)かを取得または設定します。</summary>
	Public Property IsDefault As Boolean

	'------------------------------------------------------
	' メソッド
	'------------------------------------------------------
	''' <summary>コンストラクタ</summary>
	Public Sub New()
	End Sub

	''' <summary>クローンオブジェクトを返し、このインスタンスのディープコピーを作成します。</summary>
	Public Function Clone() As Object Implements ICloneable.Clone

		' Every field is a value type, so copying each one gives an independent instance; a field
		' added to the class must also be added here or clones will lose it.
		Return New JacTableData() With {
			.JacType = Me.JacType,
			.KuchiNum = Me.KuchiNum,
			.GyouNum = Me.GyouNum,
			.RetsuNum = Me.RetsuNum,
			.HariNum = Me.HariNum,
			.RecordByteNum = Me.RecordByteNum,
			.IsDefault = Me.IsDefault
		}

	End Function

	''' <summary>初期化退避時に使用するコンストラクタ</summary>
	''' <param name="jacType">JACタイプ</param>
	''' <param name="kuchiNum">初期化退避JACテーブルの管内№</param>
	''' <param name="gyouNum">初期化退避JACテーブルの、ベースとなるJACレイアウトファイルの行番号</param>
	''' <param name="retsuNum">初期化退避JACテーブルの、ベースとなるのJACレイアウトファイルの列番号</param>
	''' <param name="isDefault">初期化退避JACテーブルのデフォルト種別(2(成田P)-01, 102(成田P)-02, ...)かどうか</param>
	Public Sub New(ByVal jacType As JacType, ByVal kuchiNum As Integer, ByVal gyouNum As UShort, ByVal retsuNum As UShort, ByVal isDefault As Boolean)
		' HariNum and RecordByteNum are derived from the rows and columns: one pin per cell, and
		' one bit per pin rounded up to whole bytes, plus 15. For example, 4 rows by 10 columns
		' gives 40 pins, ((40 - 1) \ 8) + 1 = 5 bytes, and 5 + 15 = 20.
		Me.JacType = jacType
		Me.KuchiNum = kuchiNum
		Me.GyouNum = gyouNum
		' GyouNum and RetsuNum are plain properties, so changing them later does not recompute
		' HariNum or RecordByteNum; only this constructor derives them.
		Me.RetsuNum = retsuNum
		' 針数を設定する
		Me.HariNum = gyouNum * retsuNum
		' レコードサイズを設定する
		Me.RecordByteNum = (((gyouNum * retsuNum - 1) \ 8) + 1) + 15
		Me.IsDefault = isDefault

	End Sub

End Class
