''' <summary>
''' Holds the application's persistent settings as module-level state: eight directory paths, a
''' True-by-default mode flag and a manual path for each of them, and a WritesRecordIndex flag. All
''' of them are saved in settings.xml beside the executable. Loading first happens in the module
''' constructor, which reads the file line by line through ParseLine and SetData, and creates the
''' file from the defaults when it is missing. Every property setter rewrites the whole file through
''' Write unless the caller passes autoWrite False. GetBoolean and SetString give enum-keyed access
''' to two of the settings.
''' </summary>
Public Module CGSIISettings
    ''' <summary>
    ''' Holds the file name only; Read and Write both join it to My.Application.Info.DirectoryPath,
    ''' so the settings live in the application's own directory rather than the working directory.
    ''' </summary>
    Dim _settingsFileName As String = "settings.xml"

#Region "CGSIIディレクトリ設定"
    'CGSII, 針使いファイル, 組織ファイル, 杼箱ファイル, 展開ビットマップファイル
    Dim _cgsIIDirPath As String = ""
    Dim _haritsukaiDirPath As String = ""
    Dim _soshikiDirPath As String = ""
    Dim _hibakoDirPath As String = ""
    Dim _bmpDirPath As String = ""
    Dim _mtrDirPath As String = ""
    Dim _monDirPath As String = ""
    Dim _idcDirPath As String = ""
    ''' <summary>
    ''' Each mode flag defaults to True and each path to an empty string. These defaults are what
    ''' Write saves when the constructor finds no settings file, and they stay in place for any key
    ''' a file omits.
    ''' </summary>
    Private _lastCGSIIDirPathMode As Boolean = True
    Private _lastHaritsukaiDirPathMode As Boolean = True
    Private _lastSoshikiDirPathMode As Boolean = True
    Private _lastHibakoDirPathMode As Boolean = True
    Private _lastBmpDirPathMode As Boolean = True
    Private _lastMtrDirPathMode As Boolean = True
    Private _lastMonDirPathMode As Boolean = True
    Private _lastIdcDirPathMode As Boolean = True

    ''' <summary>
    ''' Manual paths are stored and round-tripped exactly like the plain paths; nothing in this
    ''' module chooses between a path and its manual counterpart.
    ''' </summary>
    Dim _manualCGSIIDirPath As String = ""
    Dim _manualHaritsukaiDirPath As String = ""
    Dim _manualSoshikiDirPath As String = ""
    Dim _manualHibakoDirPath As String = ""
    Dim _manualBmpDirPath As String = ""
    Dim _manualMtrDirPath As String = ""
    Dim _manualMonDirPath As String = ""
    Dim _manualIdcDirPath As String = ""

    ''' <summary>
    ''' Each property follows the same pattern: the getter returns the field, and the setter stores
    ''' the value and, unless autoWrite is False, immediately rewrites the entire settings file.
    ''' Several assignments with the default therefore write the file once each; to save once, write
    ''' CGSIIDirPath(False) = x and the like, then call Write. The setter discards the Boolean
    ''' result of Write, so a failed save is not reported to the caller.
    ''' </summary>
    Property CGSIIDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _cgsIIDirPath
        End Get
        Set(value As String)
            _cgsIIDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property HaritsukaiDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _haritsukaiDirPath
        End Get
        Set(value As String)
            _haritsukaiDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property SoshikiDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _soshikiDirPath
        End Get
        Set(value As String)
            _soshikiDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property HibakoDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _hibakoDirPath
        End Get
        Set(value As String)
            _hibakoDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property BmpDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _bmpDirPath
        End Get
        Set(value As String)
            _bmpDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property MtrDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _mtrDirPath
        End Get
        Set(value As String)
            _mtrDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property MonDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _monDirPath
        End Get
        Set(value As String)
            _monDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property IdcDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _idcDirPath
        End Get
        Set(value As String)
            _idcDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property LastCGSIIDirPathMode(Optional autoWrite As Boolean = True) As Boolean
        Get
            Return _lastCGSIIDirPathMode
        End Get
        Set(value As Boolean)
            _lastCGSIIDirPathMode = value
            If autoWrite Then Write()
        End Set
    End Property

    Property LastHaritsukaiDirPathMode(Optional autoWrite As Boolean = True) As Boolean
        Get
            Return _lastHaritsukaiDirPathMode
        End Get
        Set(value As Boolean)
            _lastHaritsukaiDirPathMode = value
            If autoWrite Then Write()
        End Set
    End Property

    Property LastSoshikiDirPathMode(Optional autoWrite As Boolean = True) As Boolean
        Get
            Return _lastSoshikiDirPathMode
        End Get
        Set(value As Boolean)
            _lastSoshikiDirPathMode = value
            If autoWrite Then Write()
        End Set
    End Property

    Property LastHibakoDirPathMode(Optional autoWrite As Boolean = True) As Boolean
        Get
            Return _lastHibakoDirPathMode
        End Get
        Set(value As Boolean)
            _lastHibakoDirPathMode = value
            If autoWrite Then Write()
        End Set
    End Property

    Property LastBmpDirPathMode(Optional autoWrite As Boolean = True) As Boolean
        Get
            Return _lastBmpDirPathMode
        End Get
        Set(value As Boolean)
            _lastBmpDirPathMode = value
            If autoWrite Then Write()
        End Set
    End Property

    Property LastMtrDirPathMode(Optional autoWrite As Boolean = True) As Boolean
        Get
            Return _lastMtrDirPathMode
        End Get
        Set(value As Boolean)
            _lastMtrDirPathMode = value
            If autoWrite Then Write()
        End Set
    End Property

    Property LastMonDirPathMode(Optional autoWrite As Boolean = True) As Boolean
        Get
            Return _lastMonDirPathMode
        End Get
        Set(value As Boolean)
            _lastMonDirPathMode = value
            If autoWrite Then Write()
        End Set
    End Property

    Property LastIdcDirPathMode(Optional autoWrite As Boolean = True) As Boolean
        Get
            Return _lastIdcDirPathMode
        End Get
        Set(value As Boolean)
            _lastIdcDirPathMode = value
            If autoWrite Then Write()
        End Set
    End Property

    Property ManualCGSIIDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _manualCGSIIDirPath
        End Get
        Set(value As String)
            _manualCGSIIDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property ManualHaritsukaiDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _manualHaritsukaiDirPath
        End Get
        Set(value As String)
            _manualHaritsukaiDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property ManualSoshikiDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _manualSoshikiDirPath
        End Get
        Set(value As String)
            _manualSoshikiDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property ManualHibakoDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _manualHibakoDirPath
        End Get
        Set(value As String)
            _manualHibakoDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property ManualBmpDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _manualBmpDirPath
        End Get
        Set(value As String)
            _manualBmpDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property ManualMtrDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _manualMtrDirPath
        End Get
        Set(value As String)
            _manualMtrDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property ManualMonDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _manualMonDirPath
        End Get
        Set(value As String)
            _manualMonDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    Property ManualIdcDirPath(Optional autoWrite As Boolean = True) As String
        Get
            Return _manualIdcDirPath
        End Get
        Set(value As String)
            _manualIdcDirPath = value
            If autoWrite Then Write()
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False, unlike the mode flags above; it is persisted as the last element of the
    ''' file.
    ''' </summary>
    Dim _writesRecordIndex As Boolean = False
    Property WritesRecordIndex(Optional autoWrite As Boolean = True) As Boolean
        Get
            Return _writesRecordIndex
        End Get
        Set(value As Boolean)
            _writesRecordIndex = value
            If autoWrite Then Write()
        End Set
    End Property

    ''' <summary>フラグ設定の種類</summary>
    Enum SaveFlags
        ''' <summary>
        ''' Only two flags are reachable through GetBoolean; the other mode flags are read through
        ''' their own properties.
        ''' </summary>
        LastCGSIIDirPathMode
        WritesRecordIndex
    End Enum

    ''' <summary>文字列設定の種類</summary>
    Enum DataCategory
        ''' <summary>
        ''' The single category that SetString acts on.
        ''' </summary>
        CGSIIDirPath
    End Enum

    ''' <summary>指定した名前のフラグ設定を取得します。</summary>
    Function GetBoolean(ByVal flag As SaveFlags) As Boolean
        ' Any value other than LastCGSIIDirPathMode, including an out-of-range integer cast to
        ' SaveFlags, falls to Case Else and returns WritesRecordIndex.
        Select Case flag
            Case SaveFlags.LastCGSIIDirPathMode
                Return LastCGSIIDirPathMode
            Case Else
                Return WritesRecordIndex
        End Select
    End Function

    ''' <summary>指定した名前の文字列設定を設定し、設定ファイルに保存します。</summary>
    Sub SetString(ByVal category As DataCategory, ByVal value As String)
        ' Assigns through the property with autoWrite left at True, so the file is rewritten; a
        ' category without a Case does nothing and writes nothing.
        Select Case category
            Case DataCategory.CGSIIDirPath
                CGSIIDirPath = value
        End Select
    End Sub
#End Region

#Region "シリアライズ・デシリアライズ関連メソッド"
    '初期化
    '設定ファイルを読み込んで各パラメータをセット
    '------------------------------------------------------------
    ''' <summary>設定ファイル読込初期化処理</summary>
    Sub New()
        ' Runs on first use of the module. Only FileNotFoundException, which the StreamReader
        ' constructor raises for a missing file, is caught, and Write then creates the file from
        ' the field defaults. Any other error, such as the format exception Read throws when no
        ' key is recognised, escapes the constructor and surfaces as a TypeInitializationException
        ' on the access that triggered loading.
        Try
            Read()
        Catch ex As System.IO.FileNotFoundException
            '設定ファイルが存在しない場合デフォルト値で生成
            Write()
        End Try

    End Sub
    '------------------------------------------------------------
    ''' <summary>設定読込</summary>
    ''' <remarks>失敗時 例外発行</remarks>
    Function Read() As Boolean
        ' Reads from the same path that the parameterless Write saves to.
        Return Read(My.Application.Info.DirectoryPath & "\" & _settingsFileName)
    End Function

    Function Read(ByVal settingsFilePath As String) As Boolean
        'ファイルから読み込む
        'ファイルが存在しない場合, FileNotFoundExceptionを発生させる
        Try
            ' Code page 932 matches the encoding Write uses, so non-ASCII path text round-trips;
            ' Peek returns -1 at end of stream, which ends the loop.
            Using sr As IO.StreamReader = New IO.StreamReader(settingsFilePath, System.Text.Encoding.GetEncoding(932))
                Dim numOfProperties As Integer = 0
                ' One setting per line. Lines that ParseLine rejects, such as the XML declaration
                ' and the settings open and close tags, come back with an empty key and are
                ' skipped.
                While sr.Peek() >= 0
                    Dim keyvalue As KeyValuePair(Of String, String) = ParseLine(sr.ReadLine())
                    ' Unknown keys make SetData return False and are not counted. A key repeated
                    ' in the file is applied each time, so the last occurrence wins and each one
                    ' adds to the count.
                    If keyvalue.Key <> "" AndAlso SetData(keyvalue.Key, keyvalue.Value) Then
                        numOfProperties += 1
                    End If
                End While
                ' Zero recognised keys, as in an empty file or one in another format, is treated
                ' as a format error rather than as all-default settings. One recognised key is
                ' enough to pass, and omitted keys keep their current values.
                If numOfProperties = 0 Then
                    Throw New CGSIIException(CGSIIException.CGSE_SETTINGS_FORMAT)
                End If
            End Using
            Return True
        Catch ex As Exception
            ' Rethrowing lets FileNotFoundException reach the constructor's handler; Read
            ' therefore returns True or throws, and never returns False.
            Throw ex
        End Try
    End Function
    '------------------------------------------------------------
    ''' <summary>設定書込</summary>
    Function Write() As Boolean
        ' Overwrites settings.xml in the application directory; this is the call every property
        ' setter makes.
        Return Write(My.Application.Info.DirectoryPath & "\" & _settingsFileName)
    End Function
    ''' <summary>設定書込</summary>
    ''' <param name="settingsFilePath">設定ファイルパス</param>
    Function Write(ByVal settingsFilePath As String) As Boolean
        Try
            ' Append is False, so the file is truncated and fully regenerated from the current
            ' values on every save.
            Using sw As IO.StreamWriter = New IO.StreamWriter(settingsFilePath, False, System.Text.Encoding.GetEncoding(932))
                ' The declared shift-jis matches code page 932 on the stream. The declaration, the
                ' root tags and each element sit on their own lines because Read parses strictly
                ' line by line.
                sw.WriteLine("<?xml version=""1.0"" encoding=""shift-jis""?>")
                sw.WriteLine("<settings>")
                ' Values are placed between the tags as they are. ParseLine recovers a value as
                ' everything between the first '>' and the last '<' on its line, so the layout
                ' must stay one element per line, with tag names equal to SetData's keys.
                sw.WriteLine("	<CGSIIDirPath>" & CGSIIDirPath & "</CGSIIDirPath>")
                sw.WriteLine("	<HaritsukaiDirPath>" & HaritsukaiDirPath & "</HaritsukaiDirPath>")
                sw.WriteLine("	<SoshikiDirPath>" & SoshikiDirPath & "</SoshikiDirPath>")
                sw.WriteLine("	<HibakoDirPath>" & HibakoDirPath & "</HibakoDirPath>")
                sw.WriteLine("	<BmpDirPath>" & BmpDirPath & "</BmpDirPath>")
                sw.WriteLine("	<MtrDirPath>" & MtrDirPath & "</MtrDirPath>")
                sw.WriteLine("	<MonDirPath>" & MonDirPath & "</MonDirPath>")
                sw.WriteLine("	<IdcDirPath>" & IdcDirPath & "</IdcDirPath>")
                ' Boolean.ToString gives True or False. SetData restores a flag only by exact
                ' comparison with "True", so any other text, lowercase true included, loads as
                ' False.
                sw.WriteLine("	<LastCGSIIDirPathMode>" & LastCGSIIDirPathMode.ToString() & "</LastCGSIIDirPathMode>")
                sw.WriteLine("	<LastHaritsukaiDirPathMode>" & LastHaritsukaiDirPathMode.ToString() & "</LastHaritsukaiDirPathMode>")
                sw.WriteLine("	<LastSoshikiDirPathMode>" & LastSoshikiDirPathMode.ToString() & "</LastSoshikiDirPathMode>")
                sw.WriteLine("	<LastHibakoDirPathMode>" & LastHibakoDirPathMode.ToString() & "</LastHibakoDirPathMode>")
                sw.WriteLine("	<LastBmpDirPathMode>" & LastBmpDirPathMode.ToString() & "</LastBmpDirPathMode>")
                sw.WriteLine("	<LastMtrDirPathMode>" & LastMtrDirPathMode.ToString() & "</LastMtrDirPathMode>")
                sw.WriteLine("	<LastMonDirPathMode>" & LastMonDirPathMode.ToString() & "</LastMonDirPathMode>")
                sw.WriteLine("	<LastIdcDirPathMode>" & LastIdcDirPathMode.ToString() & "</LastIdcDirPathMode>")
                sw.WriteLine("	<ManualCGSIIDirPath>" & ManualCGSIIDirPath & "</ManualCGSIIDirPath>")
                sw.WriteLine("	<ManualHaritsukaiDirPath>" & ManualHaritsukaiDirPath & "</ManualHaritsukaiDirPath>")
                sw.WriteLine("	<ManualSoshikiDirPath>" & ManualSoshikiDirPath & "</ManualSoshikiDirPath>")
                sw.WriteLine("	<ManualHibakoDirPath>" & ManualHibakoDirPath & "</ManualHibakoDirPath>")
                sw.WriteLine("	<ManualBmpDirPath>" & ManualBmpDirPath & "</ManualBmpDirPath>")
                sw.WriteLine("	<ManualMtrDirPath>" & ManualMtrDirPath & "</ManualMtrDirPath>")
                sw.WriteLine("	<ManualMonDirPath>" & ManualMonDirPath & "</ManualMonDirPath>")
                sw.WriteLine("	<ManualIdcDirPath>" & ManualIdcDirPath & "</ManualIdcDirPath>")
                sw.WriteLine("	<WritesRecordIndex>" & WritesRecordIndex.ToString() & "</WritesRecordIndex>")
                sw.WriteLine("</settings>")
            End Using
            Return True
        Catch ex As Exception
            ' Any exception, such as an unwritable directory, is swallowed and reported only
            ' through the False result.
            Return False
        End Try
    End Function
#End Region

#Region "シリアライズ・デシリアライズのヘルパーメソッド"
    '------------------------------------------------------------
    ''' <summary>設定ファイル行パース</summary>
    ''' <remarks>失敗時Key:""を返す</remarks>
    Private Function ParseLine(ByVal str As String) As KeyValuePair(Of String, String)
        ' Worked example: for a tab followed by <MtrDirPath>C:\data</MtrDirPath>, firstOpenIndex
        ' is 1, firstCloseIndex 12, lastOpenIndex 20 and lastCloseIndex 32, giving key MtrDirPath
        ' and value C:\data.
        Dim firstOpenIndex As Integer = str.IndexOf("<")
        Dim lastOpenIndex As Integer = str.LastIndexOf("<")
        Dim firstCloseIndex As Integer = str.IndexOf(">")
        Dim lastCloseIndex As Integer = str.LastIndexOf(">")
        ' A line with no '<' or no '>' cannot hold a setting.
        If firstOpenIndex < 0 OrElse firstCloseIndex < 0 Then
            Return New KeyValuePair(Of String, String)("", "")
        ElseIf firstOpenIndex = lastOpenIndex OrElse firstCloseIndex = lastCloseIndex Then
            Return New KeyValuePair(Of String, String)("", "")
        End If
        ' The key is the text strictly between the first '<' and the first '>'; the closing tag's
        ' name is never compared with it.
        Dim key As String = str.Substring(firstOpenIndex + 1, firstCloseIndex - firstOpenIndex - 1)
        ' The value is the text between the first '>' and the last '<'; for
        ' <IdcDirPath></IdcDirPath> the length is 0 and the value is empty. If the last '<' came
        ' before the first '>', the length would be negative and Substring would throw, and that
        ' exception propagates out of Read.
        Dim value As String = str.Substring(firstCloseIndex + 1, lastOpenIndex - firstCloseIndex - 1)
        Return New KeyValuePair(Of String, String)(key, value)
    End Function
    '------------------------------------------------------------
    ''' <summary>設定値格納</summary>
    Private Function SetData(ByVal key As String, ByVal value As String) As Boolean
        ' Assigns the backing fields directly instead of the properties, so loading does not call
        ' Write for each key while the file is still open for reading.
        Select Case key
            Case "CGSIIDirPath"
                _cgsIIDirPath = value
            Case "HaritsukaiDirPath"
                _haritsukaiDirPath = value
            Case "SoshikiDirPath"
                _soshikiDirPath = value
            Case "HibakoDirPath"
                _hibakoDirPath = value
            Case "BmpDirPath"
                _bmpDirPath = value
            Case "MtrDirPath"
                _mtrDirPath = value
            Case "MonDirPath"
                _monDirPath = value
            Case "IdcDirPath"
                _idcDirPath = value
            Case "LastCGSIIDirPathMode"
                ' Only the exact text True sets a flag; False, an empty value or anything else
                ' clears it.
                _lastCGSIIDirPathMode = (value = "True")
            Case "LastHaritsukaiDirPathMode"
                _lastHaritsukaiDirPathMode = (value = "True")
            Case "LastSoshikiDirPathMode"
                _lastSoshikiDirPathMode = (value = "True")
            Case "LastHibakoDirPathMode"
                _lastHibakoDirPathMode = (value = "True")
            Case "LastBmpDirPathMode"
                _lastBmpDirPathMode = (value = "True")
            Case "LastMtrDirPathMode"
                _lastMtrDirPathMode = (value = "True")
            Case "LastMonDirPathMode"
                _lastMonDirPathMode = (value = "True")
            Case "LastIdcDirPathMode"
                _lastIdcDirPathMode = (value = "True")
            Case "ManualCGSIIDirPath"
                _manualCGSIIDirPath = value
            Case "ManualHaritsukaiDirPath"
                _manualHaritsukaiDirPath = value
            Case "ManualSoshikiDirPath"
                _manualSoshikiDirPath = value
            Case "ManualHibakoDirPath"
                _manualHibakoDirPath = value
            Case "ManualBmpDirPath"
                _manualBmpDirPath = value
            Case "ManualMtrDirPath"
                _manualMtrDirPath = value
            Case "ManualMonDirPath"
                _manualMonDirPath = value
            Case "ManualIdcDirPath"
                _manualIdcDirPath = value
            Case "WritesRecordIndex"
                _writesRecordIndex = (value = "True")
            ' An unrecognised key leaves every setting unchanged and returns False, so Read does
            ' not count it.
            Case Else
                Return False
        End Select
        ' Reached for every matched key, including those whose value was empty.
        Return True
    End Function
#End Region
End Module
