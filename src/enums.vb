''' <summary>
''' Declares the option sets used across the program. Most are plain lists, while ProblemType uses
''' distinct powers of two so that several problems can be combined with Or and tested with And.
''' JacTypeExtension turns a JacType into its Japanese label for display and falls back to the
''' number for values outside the four named members.
''' </summary>
Public Enum ProblemType
    ExtDataTypeNum = 1
    FileNum = 2
    FileSerialNum = 4
    EOFFlg = 8
    StartSerialNum = 16
    EndSerialNum = 32
    RecordIndexOffset = 64
    FileIndexOffset = 128
    HariNum = 256
    GyouNum = 512
    RetsuNum = 1024
    StdDataByteNum = 2048
    ExtByteNum = 4096
    ''' <summary>
    ''' Values jump from 4096 to 65536, leaving bits 8192, 16384 and 32768 unused between the two
    ''' groups.
    ''' </summary>
    RecSerialNumContinuity = 65536
    KoshibanContinuity = 131072
    RenbanContinuity = 262144
    HibanDuplication = 524288
    EOC = 1048576
    RecordIndexContent = 2097152
End Enum
Public Enum LineMode
    NoLine
    XLine
    YLine
    XYLine
End Enum
Public Enum HisouDirection As Byte
    None
    LeftToRight
    RightToLeft
    UnDefined
End Enum
Public Enum KoukanType
    UnDefined
    OneSide
    BothSide
End Enum
''' <summary>
''' Backed by Byte so the type fits the single byte at offset 87 that TitleBlock reads and writes.
''' </summary>
Public Enum JacType As Byte
    Nishijin
    Kiryuu
    Bansanji
    Endless
End Enum
''' <summary>
''' JacTypeの拡張メソッド
''' </summary>
Public Module JacTypeExtension
    ''' <summary>
    ''' ジャカード種別の日本語名を取得します。未定義の値は数値の文字列を返します。
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJpString(ByVal value As JacType) As String
        Select Case value
            Case JacType.Nishijin
                Return "西陣"
            Case JacType.Kiryuu
                Return "桐生"
            Case JacType.Bansanji
                Return "バンサンジ"
            Case JacType.Endless
                Return "エンドレス"
            Case Else
                ' A value with no named member, such as 7 cast from a header byte, prints as "7".
                Return CByte(value).ToString()
        End Select
    End Function
End Module
Public Enum LineBoldType
    StaticBold
    DependsOnZoomRate
End Enum
Public Enum MultipleColorMode
    MostLatterColor
    MidColor
    Manual
    ManualAll
End Enum
Public Enum HakuNum
    UnUsed
    IchidanHaku
    NidanHaku
End Enum
Public Enum RecordType As Byte
    Bynary
    OneByteStr
    TwoByteStr
    UnDefined
End Enum
Public Enum KoshibanCondition
    All
    Odd
    Even
End Enum
