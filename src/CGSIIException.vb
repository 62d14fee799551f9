''' <summary>
''' Holds the library's Japanese error messages as public string constants, grouped by area (CGSII
''' files, data records, jacTable, soshiki, haritsukai, hibako, graphics, fuzokubari), and raises
''' them through a single exception type. Code that detects a fault passes one of these constants to
''' a message constructor, so the exception's Message tells which case occurred. Because they are
''' Const, their text is copied into each calling assembly when it is compiled, so edited text
''' reaches other assemblies only after they are rebuilt.
''' </summary>
Public Class CGSIIException
	Inherits ApplicationException


	''' <summary>
	''' 各配列の大きさが異なっていると設定されるエラー．
	''' </summary>
	Public Const CGSE_ARRAYRANGE As String = "配列の範囲が異なります。"

	''' <summary>
	''' 設定されるCGSII表記が既定のものと異なる場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_CGSII_CGSSIGN As String = "CGSII表記が既定のものと異なります。"

	''' <summary>
	''' CGSIIオブジェクトにデータが設定されていない場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_CGSII_NULL As String = "CGSIIデータが設定されていません。"

	''' <summary>
	''' Set when a CGSII file cannot be read.
	''' </summary>
	Public Const CGSE_CGSII_UNREAD As String = "CGSIIファイルを読み込めませんでした。"

	''' <summary>
	''' Set when a CGSII file cannot be written.
	''' </summary>
	Public Const CGSE_CGSII_UNWRITE As String = "CGSIIファイルを書き込めませんでした。"

	''' <summary>
	''' Set when a CGSII file's format is incorrect.
	''' </summary>
	Public Const CGSE_CGSII_FORMAT As String = "CGSIIファイルのフォーマットが正しくありません。"

	''' <summary>
	''' Set when koshiban data is not continuous.
	''' </summary>
	Public Const CGSE_CGSII_KOSHIBANDISCONTINUITY As String = "連続ではない越番データがあります。"

	''' <summary>
	''' Set when koshiban values fail to rise in ascending order somewhere.
	''' </summary>
	Public Const CGSE_CGSII_KOSHIBANDECREASE As String = "越番が昇順になっていない箇所があります。"

	''' <summary>
	''' Set when the end position of the data cannot be determined.
	''' </summary>
	Public Const CGSE_CGSII_UNCLEAREOC As String = "データの終了位置が不明です。"

	''' <summary>
	''' Set when a given hariban lies outside the data range.
	''' </summary>
	Public Const CGSE_CGSII_HARIBAN_OUTOFRANGE As String = "指定した針番はデータの範囲外です。"

	''' <summary>
	''' すでに調べたジャカードタイプに該当する名前参照テーブルが見つからない
	''' 場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_CGSII_UNDEFINED_JACTYPE As String = "未定義のジャカードタイプです。"

	''' <summary>
	''' Set when a file's extension differs from the CGSII one.
	''' </summary>
	Public Const CGSE_CGSII_INVALID_EXTENSION As String = "拡張子がCGSIIファイルのものと異なります。"

	''' <summary>
	''' titleブロックを構成するオブジェクトに渡されるByte配列のデータサイズが異なる場合に
	''' 設定されるエラー．
	''' </summary>
	Public Const CGSE_TITLE_DIFFERSIZE As String = "TitleBlockオブジェクトに与えるByte配列のデータサイズが異なります。"

#Region "CGSIIオブジェクトのデータパート（DataRecord, RecordIndex, HisouPosition, Composition）に関するエラー"

#Region "DataRec"
	''' <summary>
	''' DataRecオブジェクトに渡されるByte配列のデータサイズが渡したByte配列と異なる場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_DATAREC_TOOSMALL As String = "指定したデータサイズが小さすぎます。"

	''' <summary>
	''' 設定元のDataRecオブジェクトと設定先のDataRecオブジェクトのデータサイズが異なる場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_DATAREC_DIFFERSIZE As String = "設定元と設定先のデータサイズが異なります。"

	''' <summary>
	''' 分割CGSIIファイル等で読み込みデータが範囲外になった場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_DATAREC_OUTOFRANGE As String = "指定したインデックスがデータの範囲外です。"

	''' <summary>
	''' Set when a bit mask's size differs from the data size.
	''' </summary>
	Public Const CGSE_DATAREC_MASKSIZE As String = "指定したビットマスクのサイズがデータのサイズと異なります。"

	''' <summary>
	''' Set when the mon data size differs from the haritsukai data size.
	''' </summary>
	Public Const CGSE_DATAREC_MONSIZE As String = "指定した紋データのサイズが針使いデータのサイズと異なります。"

	''' <summary>
	''' Set when the given row and column counts do not match the data record's needle count.
	''' </summary>
	Public Const CGSE_DATAREC_BMPSIZE As String = "指定した行数，列数とデータレコードの針数が異なります。"

	''' <summary>
	''' Set when a Bitmap coordinate lies outside the data range.
	''' </summary>
	Public Const CGSE_DATAREC_BMPOUTOFRANGE As String = "指定したBitmap座標はデータの範囲外です。"
#End Region
#Region "RecInd"
	''' <summary>
	''' RecordIndexオブジェクトに渡されるByte配列のデータサイズが渡したByte配列と異なる場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_RECORDINDEX_DIFFERSIZE As String = "RecordIndexオブジェクトに与えるByte配列のデータサイズが異なります。"
#End Region
#Region "jacTable"
	''' <summary>
	''' Set when a jacTable file cannot be read.
	''' </summary>
	Public Const CGSE_JACTABLE_UNREAD As String = "jacTableファイルを読み込めませんでした。"

	''' <summary>
	''' Set when a jacTable file's format is incorrect.
	''' </summary>
	Public Const CGSE_JACTABLE_FORMAT As String = "jacTableファイルのフォーマットが正しくありません。"

	''' <summary>
	''' 名前参照テーブルが読み込まれていない場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_JACTABLE_NULL As String = "テーブルが読み込まれていません。"

	''' <summary>
	''' 分割CGSIIファイル等で読み込みデータが範囲外になった場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_JACTABLE_OUTOFRANGE As String = "指定したインデックスがテーブルデータの範囲外です。"

	''' <summary>
	''' 該当する名前参照テーブルが見つからない場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_JACTABLE_UNFOUND As String = "該当するジャカードタイプが見つかりません。" & _
		 vbCrLf & "このタイプのCGSIIファイルをお使いになりたい場合はお問い合わせください。"

	''' <summary>
	''' Set when table data is not set, as distinct from CGSE_JACTABLE_NULL for a table that was
	''' never loaded.
	''' </summary>
	Public Const CGSE_JACTABLEDATA_NULL As String = "テーブルデータが設定されていません。"

#End Region
#End Region

#Region "組織に関するエラー"

#Region "Soshiki"
	''' <summary>
	''' 起点のスライド量の値が組織の大きさを上回っている場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_SOSHIKI_SLIDEVALUE As String = "起点のスライド量の値が組織の大きさを上回っています。"

	''' <summary>
	''' Set when a soshiki file cannot be read.
	''' </summary>
	Public Const CGSE_SOSHIKI_UNREAD As String = "組織ファイルを読み込めませんでした。"

	''' <summary>
	''' Set when a soshiki file's format is incorrect.
	''' </summary>
	Public Const CGSE_SOSHIKI_FORMAT As String = "組織ファイルのフォーマットが正しくありません。"

	''' <summary>
	''' Set when no soshiki data is set.
	''' </summary>
	Public Const CGSE_SOSHIKI_NULL As String = "組織データが設定されていません。"

	''' <summary>
	''' 組織の座標を指定したページが存在しない．
	''' </summary>
	Public Const CGSE_SOSHIKI_OUTOFRANGE As String = "座標が組織データの範囲外です。"

	''' <summary>
	''' Set when a file's extension differs from the soshiki one.
	''' </summary>
	Public Const CGSE_SOSHIKI_INVALID_EXTENSION As String = "拡張子が組織ファイルのものと異なります。"

#End Region

#End Region

#Region "針使いに関するエラー"

#Region "Haritsukai"
	''' <summary>
	''' Set when no haritsukai data is set.
	''' </summary>
	Public Const CGSE_HARITSUKAI_NULL As String = "針使いデータが設定されていません。"
	''' <summary>
	''' Set when no function number (kinou ID) has been set.
	''' </summary>
	Public Const CGSE_HARITSUKAI_UNDEFINEDID As String = "機能番号が設定されていません。"

	''' <summary>
	''' Set when the given function number does not exist in the haritsukai data.
	''' </summary>
	Public Const CGSE_HARITSUKAI_INVALIDKINOUID As String = "指定した機能番号は針使いデータに存在しません。"

	''' <summary>
	''' 紋箱データフォーマットがCGSIIファイルに合っていない場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_HARITSUKAI_FORMAT As String = "針使いデータのフォーマットがCGSIIファイルに合っていません。"

	''' <summary>
	''' Set when a file's extension differs from the haritsukai one.
	''' </summary>
	Public Const CGSE_HARITSUKAI_INVALID_EXTENSION As String = "拡張子が針使いファイルのものと異なります。"


#End Region

#End Region


#Region "杼（ひ）箱データに関するエラー"

	''' <summary>
	''' 杼（ひ）箱フォーマットがCGSIIファイルに合っていない場合に設定されるエラー．
	''' </summary>
	Public Const CGSE_HIBAKO_FORMAT As String = "杼箱ファイルのフォーマットが正しくありません。"

	''' <summary>
	''' Set when no hibako data is set.
	''' </summary>
	Public Const CGSE_HIBAKO_NULL As String = "杼箱データが設定されていません。"

	''' <summary>
	''' Set when a file's extension differs from the hibako one.
	''' </summary>
	Public Const CGSE_HIBAKO_INVALID_EXTENSION As String = "拡張子が杼箱ファイルのものと異なります。"


#End Region

#Region "uiGraphicsに関するエラー"
	''' <summary>
	''' uiGraphics内に表示したい織機停止があるにもかかわらず，織機停止を選択を停止の値である0にしてUpdateしている場合設定されるエラー．
	''' </summary>
	Public Const CGSE_GRAPHICS_STOP_ZERO As String = "織機停止番号が設定されていません。"

#End Region

#Region "fuzokubariに関するエラー"

	''' <summary>
	''' Set when a file's extension differs from the fuzokubari one.
	''' </summary>
	Public Const CGSE_FUZOKUBARI_INVALID_EXTENSION As String = "拡張子が付属針ファイルのものと異なります。"


#End Region

#Region "CGSIIのプロジェクトに関すること"
	''' <summary>
	''' CGSIIライブラリのバージョンが異なるとき
	''' </summary>
	Public Const CGSE_SETTINGS_FORMAT As String = "CGSII設定ファイルのフォーマットが異なります。"
#End Region

	''' <summary>
	''' Set when a file in split-file mode is given, since that mode is not supported.
	''' </summary>
	Public Const CGSE_SPLIT_FILE_MODE As String = "分割ファイルモードのファイルには対応していません。"

	''' <summary>
	''' Leaves the message to the base class default.
	''' </summary>
	Public Sub New()
	End Sub

	''' <summary>
	''' The message is normally one of the constants above.
	''' </summary>
	Public Sub New(ByVal message As String)
		MyBase.New(message)
	End Sub

	''' <summary>
	''' Keeps the underlying exception as InnerException so its cause survives rethrowing.
	''' </summary>
	Public Sub New(ByVal message As String, ByVal inner As Exception)
		MyBase.New(message, inner)
	End Sub

End Class
