Option Explicit On

''' <summary>
''' テストの実行環境：自分のフォルダ（ビルド結果と INI）と自分のデータベースで、プログラムを利用者と同じく
''' 別プロセス（mono、Xvfb の DISPLAY、MONO_IOMAP=all）で起動し、xdotool でキーを押す。
''' ウィンドウ名で画面の文字を、Ctrl+C（xclip）でメッセージボックスの文を読む。
''' </summary>
Public Class 実行環境
    Implements IDisposable

    ''' <summary>
    ''' One encoding shared by subXml書込 and FncXml読込, so files written here are read back with the
    ''' same mapping.
    ''' </summary>
    Private Shared Shift_JIS As Text.Encoding = Text.Encoding.GetEncoding("Shift_JIS")

    Public ReadOnly mstrDir As String
    Public ReadOnly mstrDB As String
    ''' <summary>
    ''' Stays Nothing until sub起動 runs and is replaced on each start; Dispose and Fnc終了待ち act on the
    ''' last process started.
    ''' </summary>
    Public mprcApp As Process

    ''' <summary>
    ''' Recomputed on every access by walking up from the test binaries' folder to the first
    ''' ancestor holding src/H7670DK.vbproj.
    ''' </summary>
    Public Shared ReadOnly Property mstrRoot As String
        Get
            Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
            Do Until File.Exists(Path.Combine(strDir, "src", "H7670DK.vbproj"))
                ' BaseDirectory ends with "/", and GetDirectoryName of "a/b/" is only "a/b", so
                ' the slash is trimmed first to really move up a level.
                strDir = Path.GetDirectoryName(strDir.TrimEnd("/"c))
            Loop
            Return strDir
        End Get
    End Property

    Public Shared Function Fnc接続文字列(ByVal strDB As String) As String
        ' PGHOST and PGPORT override the local defaults; with pooling off, every connection opened
        ' here really ends its server session when closed.
        Return "Host=" & If(Environment.GetEnvironmentVariable("PGHOST"), "127.0.0.1") & _
               ";Port=" & If(Environment.GetEnvironmentVariable("PGPORT"), "5432") & _
               ";Username=postgres;Database=" & strDB & ";Pooling=false"
    End Function

    ''' <summary>
    ''' 自分のフォルダにビルド結果を写し、データベースを作って db/H7670DK.sql と会社 1 のシステム行を入れ、
    ''' 初期設定ファイルをそのデータベースに向ける。
    ''' </summary>
    Public Sub New(Optional ByVal intSIME As Integer = 0)

        ' Eight hex characters of a new GUID give each instance its own folder under the temp
        ' path, so tests never share INI files.
        mstrDir = Path.Combine(Path.GetTempPath(), "h7670dk-" & Guid.NewGuid.ToString("N").Substring(0, 8))
        ' The Debug net48 build output must already exist; it is copied whole, INI folder
        ' included.
        My.Computer.FileSystem.CopyDirectory(Path.Combine(mstrRoot, "src", "bin", "Debug", "net48"), mstrDir)
        ' Without the screen definition file the program writes its defaults on the next start,
        ' which sub画面定義_Set relies on.
        File.Delete(Path.Combine(mstrDir, "INI", "H7670DK_仕訳データ作成.xml"))

        ' Kept lowercase because the name is used unquoted and PostgreSQL folds unquoted
        ' identifiers to lowercase, so create, connect and drop all see the same name.
        mstrDB = "h7670dk_" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' Runs against the postgres database since the new one does not exist yet; later calls
        ' default to mstrDB.
        subSQL("CREATE DATABASE " & mstrDB, "postgres")
        subSQL(File.ReadAllText(Path.Combine(mstrRoot, "db", "H7670DK.sql")))
        ' Company 1 matches Xml会社 below; the SIME column gets intSIME, 0 unless the caller passes
        ' a closing day.
        subSQL("INSERT INTO SYSTM (KAISYA, NM, HAJIME, SIME, HOSEI) VALUES (1, 'TEST', 4, " & intSIME & ", 0)")

        Dim xml As New H7670DK.Xml初期設定Data With {.Xml会社 = 1, .Xml店舗 = 1, .Xml端末 = 1, .Xml担当者 = "00001", .Xmlオラクル = Fnc接続文字列(mstrDB)}
        subXml書込("初期設定.xml", xml)

    End Sub

    ''' <summary>
    ''' No transaction is used; each call opens a fresh connection to strDB, or to mstrDB when strDB
    ''' is Nothing.
    ''' </summary>
    Public Sub subSQL(ByVal strSQL As String, Optional ByVal strDB As String = Nothing)
        Using cnn As New Npgsql.NpgsqlConnection(Fnc接続文字列(If(strDB, mstrDB)))
            cnn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(strSQL, cnn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function FncINI(ByVal strFile As String) As String
        Return Path.Combine(mstrDir, "INI", strFile)
    End Function

    ''' <summary>
    ''' The file is overwritten, not appended to, and serialized by the runtime type of objData.
    ''' </summary>
    Public Sub subXml書込(ByVal strFile As String, ByVal objData As Object)
        Using sw As New StreamWriter(FncINI(strFile), False, Shift_JIS)
            Call New Xml.Serialization.XmlSerializer(objData.GetType).Serialize(sw, objData)
        End Using
    End Sub

    Public Function FncXml読込(Of T)(ByVal strFile As String) As T
        Using sr As New StreamReader(FncINI(strFile), Shift_JIS)
            Return CType(New Xml.Serialization.XmlSerializer(GetType(T)).Deserialize(sr), T)
        End Using
    End Function

    ''' <summary>
    ''' 画面定義ファイル（無い時は一度起動して既定を書かせる）の送信・保存の行を、このフォルダの下の strSend と
    ''' strBack（無ければ作る）に向ける。
    ''' </summary>
    Public Sub sub画面定義_Set(ByVal strSend As String, ByVal strBack As String, Optional ByVal strDays As String = "365")
        ' When the file is missing, the program is started once and left until its main window " "
        ' appears, so the defaults exist on disk, then killed.
        If Not File.Exists(FncINI("H7670DK_仕訳データ作成.xml")) Then
            sub起動()
            Fncウィンドウ待ち(" ")
            mprcApp.Kill()
            mprcApp.WaitForExit()
        End If
        Directory.CreateDirectory(Path.Combine(mstrDir, strSend))
        Directory.CreateDirectory(Path.Combine(mstrDir, strBack))
        Dim xml = FncXml読込(Of H7670DK.mFrmH7670DK.XmlData)("H7670DK_仕訳データ作成.xml")
        ' Four fields plus 34 commas here, while the backup line puts strDays in the fifth field
        ' and adds 33, so both lines have 38 fields.
        xml.Xml出力ファイル = "Dummy," & Path.Combine(mstrDir, strSend) & ",KEIRI-U,CSV" & New String(","c, 34)
        xml.Xml保存ファイル = "Dummy," & Path.Combine(mstrDir, strBack) & ",KEIRI-U,CSV," & strDays & New String(","c, 33)
        subXml書込("H7670DK_仕訳データ作成.xml", xml)
    End Sub

    Public Sub sub起動()
        ' Runs from the copied folder; MONO_IOMAP=all lets Mono resolve paths regardless of case
        ' and backslashes.
        Dim psi As New ProcessStartInfo("mono", "H7670DK.exe") With {.WorkingDirectory = mstrDir, .UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        mprcApp = Process.Start(psi)
    End Sub

    Private Shared Function Fncxdotool(ByVal strArgs As String) As String
        Dim psi As New ProcessStartInfo("xdotool", strArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using prc As Process = Process.Start(psi)
            ' Output is read to the end before WaitForExit so a full pipe cannot stall the child.
            Dim strOut As String = prc.StandardOutput.ReadToEnd()
            prc.WaitForExit()
            ' Trailing newlines are dropped so a single ID or name compares exactly.
            Return strOut.TrimEnd(ControlChars.Lf)
        End Using
    End Function

    ''' <summary>
    ''' ウィンドウの ID と名前。blnTop はトップレベルだけ、他は表示中の全コントロール（ラベル・ボタンの文字が名前）。
    ''' </summary>
    Private Shared Function Fncウィンドウ一覧(ByVal blnTop As Boolean) As List(Of KeyValuePair(Of Long, String))
        ' An empty name pattern matches every window; the blank entry from Split is removed, and
        ' each ID costs one more xdotool call for its name.
        Return Fncxdotool("search " & If(blnTop, "--maxdepth 1", "--onlyvisible") & " --name """"").Split(ControlChars.Lf).
            Where(Function(s) s <> "").Select(Function(s) New KeyValuePair(Of Long, String)(CLng(s), Fncxdotool("getwindowname " & s))).ToList()
    End Function

    ''' <summary>
    ''' 名前が strName のトップレベルウィンドウを待ち、いちばん新しいものの ID を返す。
    ''' </summary>
    Public Function Fncウィンドウ待ち(ByVal strName As String, Optional ByVal intSec As Integer = 30) As String
        ' Polls every 200 ms; the list is checked at least once even when intSec is 0.
        Dim dtEnd As Date = Now.AddSeconds(intSec)
        Do
            Dim lst = Fncウィンドウ一覧(True).Where(Function(w) w.Value = strName).ToList()
            ' Several windows can share a name; the largest ID wins and is returned as text for
            ' the xdotool command line.
            If lst.Count > 0 Then Return lst.Max(Function(w) w.Key).ToString()
            Threading.Thread.Sleep(200)
        Loop While Now < dtEnd
        Throw New TimeoutException("window " & strName)
    End Function

    Public Function Fnc画面文字() As List(Of String)
        Return Fncウィンドウ一覧(False).Select(Function(w) w.Value).ToList()
    End Function

    ''' <summary>
    ''' 入力画面にフォーカスを置いてキーを押す（例 "F12"、"shift+F1"）。
    ''' </summary>
    Public Sub subキー(ByVal strKeys As String, Optional ByVal strWindow As String = " ")
        ' --sync waits until focus has really moved, so keys do not go to the previous window;
        ' space-separated keys are pressed in order, e.g. "Tab Tab Tab" is three Tabs 80 ms apart.
        Fncxdotool("windowfocus --sync " & Fncウィンドウ待ち(strWindow))
        Fncxdotool("key --delay 80 " & strKeys)
        ' Gives the program time to handle the keys before the next step looks at the screen.
        Threading.Thread.Sleep(500)
    End Sub

    Public Sub sub入力(ByVal strText As String, Optional ByVal strWindow As String = " ")
        Fncxdotool("windowfocus --sync " & Fncウィンドウ待ち(strWindow))
        Fncxdotool("type --delay 60 """ & strText & """")
        Threading.Thread.Sleep(300)
    End Sub

    ''' <summary>
    ''' メッセージボックス（題 H7670DK）の文を Ctrl+C で読み、Return で閉じる。
    ''' </summary>
    Public Function Fncメッセージ(Optional ByVal intSec As Integer = 30) As String
        Fncxdotool("windowfocus --sync " & Fncウィンドウ待ち("H7670DK", intSec))
        Fncxdotool("key ctrl+c")
        ' Gives the clipboard time to be filled before xclip reads it.
        Threading.Thread.Sleep(500)
        Dim psi As New ProcessStartInfo("xclip", "-o -selection clipboard") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' Decoding as UTF-8 keeps the Japanese message text intact for Assert.Contains.
        psi.StandardOutputEncoding = Text.Encoding.UTF8
        Dim strText As String
        Using prc As Process = Process.Start(psi)
            strText = prc.StandardOutput.ReadToEnd()
            prc.WaitForExit()
        End Using
        ' Return goes to the still-focused message box and closes it.
        Fncxdotool("key Return")
        Threading.Thread.Sleep(500)
        Return strText
    End Function

    Public Function Fnc終了待ち(Optional ByVal intSec As Integer = 20) As Boolean
        ' Seconds become milliseconds, e.g. 20 gives 20000; False means the program is still
        ' running.
        Return mprcApp.WaitForExit(intSec * 1000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The program is stopped first so it no longer holds the database or files in the folder.
        If mprcApp IsNot Nothing AndAlso Not mprcApp.HasExited Then
            mprcApp.Kill()
            mprcApp.WaitForExit()
        End If
        ' WITH (FORCE) ends remaining sessions on the database so the drop is not blocked by them.
        subSQL("DROP DATABASE IF EXISTS " & mstrDB & " WITH (FORCE)", "postgres")
        Directory.Delete(mstrDir, True)
    End Sub

End Class
