''' <summary>
''' 制御バイト
''' </summary>
Public Class ControlByteData
    Implements ICloneable


    ''' <summary>
    ''' 最終ブロックフラグ
    ''' </summary>
    Property IsEOC As Boolean

    ''' <summary>
    ''' 最終ファイルフラグ
    ''' </summary>
    Property IsEOF As Boolean

    ''' <summary>
    ''' OTR 識別子フラグ
    ''' </summary>
    Property IsOTR As Boolean

    ''' <summary>
    ''' ＤＬＴ SOS 識別フラグ
    ''' </summary>
    Property IsDLT As Boolean

    ''' <summary>
    ''' レコード種別
    ''' </summary>
    Property RecordType As RecordType

    ''' <summary>
    ''' 送信方向
    ''' </summary>
    Property HisouDirection As HisouDirection

    ''' <summary>
    ''' 最終データブロック識別
    ''' </summary>
    Property IsEOD As Boolean


    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Sub New()

    End Sub


    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="b">ファイルから読み込んだ1バイト</param>
    Sub New(ByVal b As Byte)

        ' Bits are read from the top: 0x80 end-of-block, 0x40 end-of-file, 0x20 OTR, 0x10 DLT,
        ' 0x01 last data block, with the two bits 0x0C shared and bit 0x02 not read.
        Me.IsEOC = ((b And &H80) > 0)
        Me.IsEOF = ((b And &H40) > 0)
        Me.IsOTR = ((b And &H20) > 0)
        Me.IsDLT = ((b And &H10) > 0)
        ' The OTR bit decides how bits 0x0C are read: as a record type when set, otherwise as a
        ' direction, and the other field becomes UnDefined. Example: 0xA4 gives IsEOC, IsOTR and
        ' RecordType value 1, since (0xA4 And 0x0C) >> 2 is 1.
        If Me.IsOTR Then
            Me.RecordType = CType((b And &HC) >> 2, RecordType)
            Me.HisouDirection = HisouDirection.UnDefined
        Else
            Me.HisouDirection = CType((b And &HC) >> 2, HisouDirection)
            Me.RecordType = RecordType.UnDefined
        End If
        Me.IsEOD = ((b And &H1) > 0)
    End Sub


    ''' <summary>
    ''' Byte変換
    ''' </summary>
    Function GetByte() As Byte
        ' Rebuilds the byte layout the constructor parses, but bit 0x02 is always left clear, so a
        ' byte read with that bit set does not come back identical.
        Dim b As Byte = 0

        If Me.IsEOC Then b = b Or &H80
        If Me.IsEOF Then b = b Or &H40
        If Me.IsOTR Then b = b Or &H20
        If Me.IsDLT Then b = b Or &H10
        ' Only the field selected by IsOTR is encoded into bits 0x0C, mirroring the constructor,
        ' so the other field is not stored in the byte.
        If Me.IsOTR Then
            b = b Or Me.RecordType << 2
        Else
            b = b Or Me.HisouDirection << 2
        End If
        If Me.IsEOD Then b = b Or &H1

        Return b
    End Function


    ''' <summary>
    ''' Clone
    ''' </summary>
    Function Clone() As Object Implements System.ICloneable.Clone
        ' Copies each of the seven properties one by one into a fresh instance rather than sharing
        ' this one.
        Dim cb As New ControlByteData
        cb.IsEOC = Me.IsEOC
        cb.IsEOF = Me.IsEOF
        cb.IsOTR = Me.IsOTR
        cb.IsDLT = Me.IsDLT
        cb.RecordType = Me.RecordType
        cb.HisouDirection = Me.HisouDirection
        cb.IsEOD = Me.IsEOD
        Return cb
    End Function


    ''' <summary>
    ''' Equals
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Any object that is not a ControlByteData, including Nothing, compares unequal, otherwise
        ' all seven properties must match.
        Dim cb As ControlByteData = TryCast(obj, ControlByteData)
        If cb Is Nothing Then Return False
        If (Me.IsEOC <> cb.IsEOC) Then Return False
        If (Me.IsEOF <> cb.IsEOF) Then Return False
        If (Me.IsOTR <> cb.IsOTR) Then Return False
        If (Me.IsDLT <> cb.IsDLT) Then Return False

        If (Me.RecordType <> cb.RecordType) Then Return False
        If (Me.HisouDirection <> cb.HisouDirection) Then Return False

        If (Me.IsEOD <> cb.IsEOD) Then Return False
        Return True
    End Function

End Class
