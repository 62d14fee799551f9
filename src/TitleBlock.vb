''' <summary>
''' Holds a 98-byte header block and converts it to and from bytes. Read, which the data constructor
''' also runs, first checks the array's length. It then unpacks fixed offsets: two 32-byte Shift_JIS
''' (code page 932) text fields at 0 and 32, followed by counters, a flag, offsets and sizes up to
''' byte 97. GetBytes writes the same offsets back, so a block that is read and then rewritten keeps
''' its layout. Clone copies every property, Equals compares all of them, and GetSummary formats
''' four of them as Japanese text lines.
''' </summary>
Public Class TitleBlock
    Implements ICloneable
    ''' <summary>
    ''' Byte length of the block; the last field, ExtByteNum, starts at offset 96 and takes 2 bytes,
    ''' so the block ends at 96 + 2 = 98.
    ''' </summary>
    Public Const TITLEBLOCK_SIZE As Integer = 98
    Public Property GaraName As String = ""
    Public Property UserData As String = ""
    Public Property FileNum As UShort
    Public Property FileSerialNum As UShort
    Public Property EOFFlg As Boolean
    Public Property StartRecSerialNum As UInteger
    Public Property EndRecSerialNum As UInteger
    Public Property RecIndexOffset As UInteger
    Public Property FileIndexOffset As UInteger
    Public Property HariNum As UShort
    Public Property JacType As JacType
    Public Property GyouNum As UShort
    Public Property RetsuNum As UShort
    Public Property RecordByteNum As UShort
    Public Property StdDataByteNum As UShort
    Public Property ExtByteNum As UShort

    '''<summary>
    '''空のタイトルブロックを生成します。
    '''</summary>
    Public Sub New()
    End Sub

    '''<summary>
    '''バイナリデータから読み込み、タイトルブロックを生成します。
    '''</summary>
    Public Sub New(ByVal data As Byte())
        Read(data)
    End Sub

    Public Sub Read(ByVal bytes As Byte())
        ' A wrong-sized array is rejected before any field is assigned, so a failed Read leaves
        ' every property as it was.
        If bytes.Count() <> TITLEBLOCK_SIZE Then
            Throw New CGSIIException(CGSIIException.CGSE_TITLE_DIFFERSIZE)
        End If

        ' Guarantees that every offset used below, up to 97, is a valid index.
        If LBound(bytes) <> 0 OrElse UBound(bytes) <> TITLEBLOCK_SIZE - 1 Then
            Throw New CGSIIException(CGSIIException.CGSE_ARRAYRANGE)
        End If

        ' All 32 bytes are decoded, so trailing zero padding stays in the string as NUL
        ' characters; GetSummary trims them, but Equals still compares them.
        GaraName = System.Text.Encoding.GetEncoding(932).GetString(bytes, 0, 32)
        UserData = System.Text.Encoding.GetEncoding(932).GetString(bytes, 32, 32)
        ' BitConverter reads in the machine's byte order; GetBytes writes with the same class, so
        ' the two agree on one machine.
        FileNum = BitConverter.ToUInt16(bytes, 64)
        FileSerialNum = BitConverter.ToUInt16(bytes, 66)
        ' Any nonzero byte reads as True; GetBytes writes True back as 1, so a stored 5 becomes 1
        ' after a read and write.
        EOFFlg = bytes(68) > 0
        ' The 4-byte fields sit at odd offsets 69, 73, 77 and 81 because the single flag byte at
        ' 68 shifts them; BitConverter needs no alignment.
        StartRecSerialNum = BitConverter.ToUInt32(bytes, 69)
        EndRecSerialNum = BitConverter.ToUInt32(bytes, 73)
        RecIndexOffset = BitConverter.ToUInt32(bytes, 77)
        FileIndexOffset = BitConverter.ToUInt32(bytes, 81)
        HariNum = BitConverter.ToUInt16(bytes, 85)
        ' The byte is cast without a range check, so a value above 3 is kept as an unnamed JacType
        ' number.
        JacType = CType(bytes(87), JacType)
        GyouNum = BitConverter.ToUInt16(bytes, 88)
        RetsuNum = BitConverter.ToUInt16(bytes, 90)
        RecordByteNum = BitConverter.ToUInt16(bytes, 92)
        StdDataByteNum = BitConverter.ToUInt16(bytes, 94)
        ExtByteNum = BitConverter.ToUInt16(bytes, 96)
    End Sub

    Public Function GetBytes() As Byte()
        ' The buffer starts zero-filled, so any byte that no field writes stays 0.
        Dim res(TITLEBLOCK_SIZE - 1) As Byte
        Dim textBytes(31) As Byte
        Dim temp() As Byte
        Dim i As Integer
        ' The encoded name must fit in 32 bytes or CopyTo throws; a shorter name is padded with
        ' the zeros already in the fresh buffer.
        System.Text.Encoding.GetEncoding(932).GetBytes(GaraName).CopyTo(textBytes, 0)
        For i = 0 To 32 - 1
            res(i) = textBytes(i)
        Next
        ' Clears the name's bytes, so a user-data string shorter than the name does not carry the
        ' name's tail into offsets 32 to 63.
        Array.Clear(textBytes, 0, 32)
        System.Text.Encoding.GetEncoding(932).GetBytes(UserData).CopyTo(textBytes, 0)
        For i = 0 To 32 - 1
            res(i + 32) = textBytes(i)
        Next
        temp = BitConverter.GetBytes(FileNum)
        For i = 0 To 2 - 1
            res(i + 64) = temp(i)
        Next
        temp = BitConverter.GetBytes(FileSerialNum)
        For i = 0 To 2 - 1
            res(i + 66) = temp(i)
        Next
        ' BitConverter gives one byte for a Boolean: 1 for True and 0 for False.
        temp = BitConverter.GetBytes(EOFFlg)
        res(68) = temp(0)
        temp = BitConverter.GetBytes(StartRecSerialNum)
        For i = 0 To 4 - 1
            res(i + 69) = temp(i)
        Next
        temp = BitConverter.GetBytes(EndRecSerialNum)
        For i = 0 To 4 - 1
            res(i + 73) = temp(i)
        Next
        temp = BitConverter.GetBytes(RecIndexOffset)
        For i = 0 To 4 - 1
            res(i + 77) = temp(i)
        Next
        temp = BitConverter.GetBytes(FileIndexOffset)
        For i = 0 To 4 - 1
            res(i + 81) = temp(i)
        Next
        temp = BitConverter.GetBytes(HariNum)
        For i = 0 To 2 - 1
            res(i + 85) = temp(i)
        Next
        ' Only one byte is stored, which matches the Byte-backed JacType.
        res(87) = CType(JacType, Byte)
        temp = BitConverter.GetBytes(GyouNum)
        For i = 0 To 2 - 1
            res(i + 88) = temp(i)
        Next
        temp = BitConverter.GetBytes(RetsuNum)
        For i = 0 To 2 - 1
            res(i + 90) = temp(i)
        Next
        temp = BitConverter.GetBytes(RecordByteNum)
        For i = 0 To 2 - 1
            res(i + 92) = temp(i)
        Next
        temp = BitConverter.GetBytes(StdDataByteNum)
        For i = 0 To 2 - 1
            res(i + 94) = temp(i)
        Next
        temp = BitConverter.GetBytes(ExtByteNum)
        For i = 0 To 2 - 1
            res(i + 96) = temp(i)
        Next
        Return res
    End Function

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Strings are immutable and every other property is a value type, so this member-by-member
        ' copy shares no mutable state with the original.
        Return New TitleBlock() With {.GaraName = Me.GaraName,
                             .UserData = Me.UserData,
                             .FileNum = Me.FileNum,
                             .FileSerialNum = Me.FileSerialNum,
                             .EOFFlg = Me.EOFFlg,
                             .StartRecSerialNum = Me.StartRecSerialNum,
                             .EndRecSerialNum = Me.EndRecSerialNum,
                             .RecIndexOffset = Me.RecIndexOffset,
                             .FileIndexOffset = Me.FileIndexOffset,
                             .HariNum = Me.HariNum,
                             .JacType = Me.JacType,
                             .GyouNum = Me.GyouNum,
                             .RetsuNum = Me.RetsuNum,
                             .RecordByteNum = Me.RecordByteNum,
                             .StdDataByteNum = Me.StdDataByteNum,
                             .ExtByteNum = Me.ExtByteNum}
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As TitleBlock = TryCast(obj, TitleBlock)
        ' A Nothing argument, or one that is not a TitleBlock, is reported as unequal rather than
        ' raising an error.
        If other Is Nothing Then Return False
        ' The comparison is ordinal and includes any NUL padding, so "A" and "A" followed by NULs
        ' are not equal.
        If Not Me.GaraName.Equals(other.GaraName) Then Return False
        If Not Me.UserData.Equals(other.UserData) Then Return False
        If Me.FileNum <> other.FileNum Then Return False
        If Me.FileSerialNum <> other.FileSerialNum Then Return False
        If Me.EOFFlg <> other.EOFFlg Then Return False
        If Me.StartRecSerialNum <> other.StartRecSerialNum Then Return False
        If Me.EndRecSerialNum <> other.EndRecSerialNum Then Return False
        If Me.RecIndexOffset <> other.RecIndexOffset Then Return False
        If Me.FileIndexOffset <> other.FileIndexOffset Then Return False
        If Me.HariNum <> other.HariNum Then Return False
        If Me.JacType <> other.JacType Then Return False
        If Me.GyouNum <> other.GyouNum Then Return False
        If Me.RetsuNum <> other.RetsuNum Then Return False
        If Me.RecordByteNum <> other.RecordByteNum Then Return False
        If Me.StdDataByteNum <> other.StdDataByteNum Then Return False
        If Me.ExtByteNum <> other.ExtByteNum Then Return False
        Return True
    End Function

    Public Function GetSummary() As String
        Dim res As String = ""
        Try
            ' Only the name, JacType, HariNum and RecordByteNum are shown, each line ending in
            ' CRLF; JacType goes through ToJpString, so an unnamed value prints as its number.
            res = "柄名 : " & Me.GaraName.TrimEnd(Chr(0)) & vbCrLf &
                "ジャカード種別 : " & Me.JacType.ToJpString() & vbCrLf &
                "総針本数 : " & Me.HariNum.ToString() & vbCrLf &
                "1レコードバイト数 : " & Me.RecordByteNum.ToString() & vbCrLf
        Catch ex As Exception
            Throw ex
        End Try
        Return res
    End Function

End Class
