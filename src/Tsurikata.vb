''' <summary>
''' Hook-order data for one function ID. HariNum holds the number of entries in TsurijunData.
''' </summary>
Public Class Tsurikata
    Implements ICloneable
    Property KinouID As Byte
    Property HariNum As UShort
    Property TsurijunData As New List(Of UShort)

    Public Sub New()

    End Sub
    ''' <summary>
    ''' HariNum is taken from the list count. CUShort throws OverflowException above 65535 entries.
    ''' </summary>
    Public Sub New(ByVal kinouID As Byte, ByVal tsurijunData As List(Of UShort))
        Me.KinouID = kinouID
        Me.HariNum = CUShort(tsurijunData.Count)
        Me.TsurijunData = tsurijunData
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' The clone holds its own copy of the list. HariNum is recounted, so a value set apart from
        ' the list is lost.
        Return New Tsurikata(Me.KinouID, New List(Of UShort)(Me.TsurijunData))
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As Tsurikata = TryCast(obj, Tsurikata)
        If other Is Nothing Then Return False
        If Me.KinouID <> other.KinouID Then Return False
        ' HariNum is settable apart from the list, so it is compared on its own.
        If Me.HariNum <> other.HariNum Then Return False
        If Not Me.TsurijunData.SequenceEqual(other.TsurijunData) Then Return False
        Return True
    End Function
End Class
