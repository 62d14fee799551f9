''' <summary>
''' Holds a minor-problem code from a CGSII file and splits it into per-bit problem flags. The
''' constructor stores the code and adds one ProblemType entry to ProblemList for each set bit it
''' tests, while Message and HasProblem are both derived from the stored code on each read. Setters
''' are private, so after construction the code cannot change.
''' </summary>
Public Class DataProblem
    Public Const BASE_MESSAGE = "CGSIIファイルに軽微な不具合が見つかりました。" & vbCrLf & "本ソフトウェアでの処理は継続可能です。" & vbCrLf

    ''' <summary>
    ''' エラーコードプロパティ
    ''' </summary>
    Property Code As Integer
        Get
            Return _code
        End Get
        Private Set(value As Integer)
            _code = value
        End Set
    End Property
    Private _code As Integer

    ''' <summary>
    ''' メッセージプロパティ
    ''' </summary>
    Property Message As String
        Get
            ' A zero code gives an empty message, otherwise the code is appended as six hex
            ' digits, e.g. 0x1234 gives " (001234)".
            If Code = 0 Then Return ""
            Return BASE_MESSAGE & " (" & _code.ToString("X6") & ")"
        End Get
        Private Set(value As String)

        End Set
    End Property

    ''' <summary>
    ''' 不具合項目リスト
    ''' </summary>
    Property ProblemList As List(Of ProblemType)
        Get
            Return _problemList
        End Get
        Private Set(value As List(Of ProblemType))
            _problemList = value
        End Set
    End Property
    Private _problemList As New List(Of ProblemType)

    ''' <summary>
    ''' 問題があるかどうか
    ''' </summary>
    Property HasProblem() As Boolean
        Get
            ' Only a positive code counts as a problem, so a negative code reports none.
            If _code > 0 Then Return True
            Return False
        End Get
        Private Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Sub New(ByVal code As Integer)
        Me._code = code
        Dim bit As UInteger = &H1UI
        ' Tests bits 0x1 through 0x20000000, thirty in all, so higher bits never become list
        ' entries. Example: code 5 adds ProblemType values 1 and 4.
        Do While bit < &H40000000UI
            If (code And bit) = bit Then
                Me.ProblemList.Add(CType(bit, ProblemType))
            End If
            bit = bit << 1
        Loop
    End Sub
End Class
