''' <summary>
''' CGSIIUtilの使用例: 指定した.CGSファイルがなければ小さな柄を作って書き込み、読み込んで概要を表示します。
''' </summary>
Module Program
    ''' <summary>
    ''' Needs exactly one argument, the .CGS path. With no argument it prints usage and stops
    ''' without touching any file.
    ''' </summary>
    Sub Main(ByVal args As String())
        If args.Length < 1 Then
            Console.WriteLine("使い方: CGSIIExample <ファイル>.CGS")
            Return
        End If
        Dim filePath As String = args(0)

        ' A missing file is first created and written, so the read below has a file to load.
        If Not File.Exists(filePath) Then
            ' 桐生 600口(59行 x 12列 = 708針)で 2越 x 3番の柄を作り、各レコードの連番と同じ針番の針を立てる
            Dim design As New CGSII()
            design.Create(JacType.Kiryuu, 708, 59, 12, "sample", 2, 3)
            For Each rec As DataRecord In design.DataRecords
                ' Renban counts 1 to 3 within each koshi here, so Data(0) is ORed with &H1, &H2 or
                ' &H4. These are needle numbers 1 to 3, because needle index = needle number - 1.
                rec.Data(0) = rec.Data(0) Or CByte(1 << (rec.Renban - 1))
            Next
            design.Write(filePath)
            Console.WriteLine("作成しました: " & filePath)
        End If

        Dim cgs As New CGSII(filePath)
        Console.Write(cgs.Title.GetSummary())
        Console.WriteLine("越数 : " & cgs.KoshiNum.ToString())
        Console.WriteLine("紋数 : " & cgs.MonNum.ToString())
        Console.WriteLine("杼番 : " & String.Join(", ", cgs.HibanList))
        Console.WriteLine("不具合 : " & cgs.DataProblem.Message)
    End Sub
End Module
