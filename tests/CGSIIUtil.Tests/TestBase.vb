<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' テスト共通: 一時フォルダを用意し、終わったら設定を元に戻して一時フォルダを消します。
''' </summary>
Public MustInherit Class TestBase
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder, so files from one test never meet another's.
    ''' </summary>
    Protected ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "cgsiitest_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _savedSettings As String = Path.GetTempFileName()

    Protected Sub New()
        Directory.CreateDirectory(Dir)
        ' Settings are shared across the library, so a snapshot is written before each test. Tests
        ' in the assembly run one at a time for the same reason.
        CGSIISettings.Write(_savedSettings)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CGSIISettings.Read(_savedSettings)
        ' The snapshot is also written to the default location, undoing anything a test saved
        ' there.
        CGSIISettings.Write()
        File.Delete(_savedSettings)
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>一時フォルダ内のパスを、ライブラリと同じく "\" で繋いで返します。</summary>
    Protected Function InDir(ByVal fileName As String) As String
        ' Joined with "\" rather than Path.Combine so paths match the form the library records in
        ' the settings.
        Return Dir & "\" & fileName
    End Function

    ''' <summary>桐生600口(59行 x 12列 = 708針)で、越数 x 番数の柄を作ります。</summary>
    Protected Shared Function NewDesign(ByVal koshiNum As Integer, ByVal monNum As Integer) As CGSII
        Dim design As New CGSII()
        ' Kiryuu 600 with 708 needles as 59 rows of 12.
        design.Create(JacType.Kiryuu, 708, 59, 12, "test", koshiNum, monNum)
        Return design
    End Function

    Protected Shared Sub AssertCgsError(ByVal message As String, ByVal action As Action)
        ' Errors are identified by their exact message constant.
        Assert.Equal(message, Assert.Throws(Of CGSIIException)(action).Message)
    End Sub
End Class
