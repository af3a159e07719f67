Option Explicit On

''' <summary>
''' F12 作成開始：2024/03 の売上・仕入から送信ファイルとバックアップを作る。期待する行は仕訳データ.sql の行から
''' プログラムの規則で手で求めたもの。
''' </summary>
Public Class 仕訳作成Tests

    '売上（明細・合計・取置）の後に仕入。売上の金額 0 の行（店舗 3 の 03/10 明細）は書かない。
    Private Shared ReadOnly mstr期待() As String = {
        "2024/03/05,4101, 1,    ,    ,    ,2104,  ,   2,    ,    ,     1500,10,$[20]$[50]#[1]      ,   6,    ",
        "2024/03/05,1101,  ,   1,    ,    ,3998,  ,    ,    ,    ,      300,  ,$[10]#[1]           ,   2,    ",
        "2024/03/05,1107,  ,    ,    ,    ,1101,  ,   1,    ,    ,      300,  ,$[50]#[1]           ,   4,    ",
        "2024/03/05,1101,  ,   3,    ,    ,3998,  ,    ,    ,    ,      400,  ,$[10]#[1]           ,   2,    ",
        "2024/03/05,3998,  ,    ,    ,    ,1101,  ,   3,    ,    ,      400,  ,$[50]#[1]           ,  68,    ",
        "2024/03/05,1160,  ,   3,    ,    ,3998,  ,    ,    ,    ,      400,  ,$[10]#[1]           ,  68,    ",
        "2024/03/06,4121, 1,    ,    ,    ,3998,  ,    ,    ,    ,      250,10,$[20]#[1]           ,  45,    ",
        "2024/03/06,1142,  ,  33,    ,    ,3998,  ,    ,    ,    ,       80,  ,$[10]#[1]           ,  31,    ",
        "2024/03/06,3998,  ,    ,    ,    ,1142,  ,  33,    ,    ,       80,  ,$[50]#[1]           ,  68,    ",
        "2024/03/06,1160,  ,   3,    ,    ,3998,  ,    ,    ,    ,       80,  ,$[10]#[1]           ,  68,    ",
        "2024/03/07,1141,  ,  77,    ,    ,3998,  ,    ,    ,    ,      120,  ,$[10]#[1]           ,   5,    ",
        "2024/03/07,3998,  ,    ,    ,    ,1141,  ,  77,    ,    ,      120,  ,$[50]#[1]           ,   3,    ",
        "2024/03/09,1101,  ,   1,    ,    ,2108,  ,   1,    ,    ,      200,  ,$[10]$[50]          ,    ,    ",
        "2024/03/09,1107,  ,    ,    ,    ,1101,  ,   1,    ,    ,      200,  ,$[50]#[1]           ,   4,    ",
        "2024/03/09,1101,  ,   3,    ,    ,2108,  ,   1,    ,    ,      150,  ,$[10]$[50]          ,    ,    ",
        "2024/03/09,3998,  ,    ,    ,    ,1101,  ,   3,    ,    ,      150,  ,$[50]#[1]           ,  68,    ",
        "2024/03/09,1160,  ,   3,    ,    ,3998,  ,    ,    ,    ,      150,  ,$[10]#[1]           ,  68,    ",
        "2024/03/11,1142,  ,   7,    ,    ,3998,  ,    ,    ,    ,       90,  ,$[10]#[1]           ,  11,    ",
        "2024/03/11,3998,  ,    ,    ,    ,1141,  ,1100,    ,    ,       90,  ,$[50]#[1]           ,   3,    ",
        "2024/03/05,2103,  , 456,    ,    ,1103,  ,    ,    ,    ,     1000,  ,$[10]#[1]           ,  28,    ",
        "2024/03/10,2103,  ,2345,    ,    ,4221, 1,    ,    ,    ,       70,10,$[60]$[10]#[1]      ,  39,    ",
        "2024/03/12,3998,  ,    ,    ,    ,1103,  ,    ,    ,    ,      300,  ,#[1]                , 234,    ",
        "2024/03/12,2103,  , 789,    ,    ,3998,  ,    ,    ,    ,      300,  ,$[10]#[1]           ,  28,    ",
        "2024/03/15,2103,  , 456,    ,    ,2101,  , 456,    ,    ,       60,  ,$[10]               ,    ,    ",
        "2024/03/31,4202, 1,    ,    ,    ,2103,  , 456,    ,    ,      334,10,$[20]$[50]#[1]      ,  29,    ",
        "2024/03/31,4202, 1,    ,    ,    ,2103,  , 789,    ,    ,       55,10,$[20]$[50]#[1]      ,  29,    "}

    ''' <summary>
    ''' Both F12 tests share this setup: the database rows from 仕訳データ.sql and a screen definition
    ''' pointing to the SEND and BACK folders under env.mstrDir.
    ''' </summary>
    Private Shared Function Fnc仕訳環境() As 実行環境
        Dim env As New 実行環境
        env.subSQL(File.ReadAllText(Path.Combine(実行環境.mstrRoot, "tests", "H7670DK.Tests", "仕訳データ.sql")))
        env.sub画面定義_Set("SEND", "BACK")
        Return env
    End Function

    ''' <summary>
    ''' strFile が dtStart の後に書かれ、intCount 行のまま落ち着くのを待って行を返す。
    ''' </summary>
    Private Shared Function Fnc行待ち(ByVal strFile As String, ByVal dtStart As Date, ByVal intCount As Integer) As String()
        Dim strLines() As String = {}
        ' The wait gives up after 60 seconds and returns whatever it read last.
        Dim dtEnd As Date = Now.AddSeconds(60)
        Do While Now < dtEnd
            Threading.Thread.Sleep(1000)
            ' ReadAllLines throws IOException while the program still holds the file, so that poll
            ' is skipped and the next one tries again. A missing file reports a last-write time in
            ' 1601, which fails the check below.
            Try
                ' Only files written at or after dtStart count, so the send file left by the first
                ' F12 is not taken as the second run's output.
                If File.GetLastWriteTime(strFile) >= dtStart Then
                    Dim strNow() As String = File.ReadAllLines(strFile)
                    ' The lines are accepted only when the count is right and two polls one second
                    ' apart read the same content, so a file still being written is not returned.
                    If strNow.Length = intCount AndAlso strLines.SequenceEqual(strNow) Then Return strNow
                    strLines = strNow
                End If
            Catch ex As IOException
            End Try
        Loop
        Return strLines
    End Function

    <Fact>
    Public Sub F12で月の仕訳を書き_二度目も同じで古いバックアップを消す()
        Using env = Fnc仕訳環境()
            Dim strSend = Path.Combine(env.mstrDir, "SEND", "KEIRI-U.CSV")
            Dim strBack = Path.Combine(env.mstrDir, "BACK", "20240301_KEIRI-U.CSV")
            '初回：送信・バックアップのフォルダはまだ無い
            Directory.Delete(Path.GetDirectoryName(strSend))
            Directory.Delete(Path.GetDirectoryName(strBack))
            env.sub起動()
            env.sub入力("2024/03")
            ' Moving the start back one second still catches a write that lands in the same
            ' second.
            Dim dtStart = Now.AddSeconds(-1)
            env.subキー("F12")
            Assert.Equal(mstr期待, Fnc行待ち(strSend, dtStart, mstr期待.Length))
            ' For input 2024/03 the backup is expected under the name 20240301_KEIRI-U.CSV, with
            ' the same lines as the send file.
            Assert.Equal(mstr期待, File.ReadAllLines(strBack))

            ' strOld ends with a dot, so "CSV" and "Work" complete the two file names.
            Dim strOld = Path.Combine(env.mstrDir, "BACK", "20000101_KEIRI-U.")
            Dim strNew = Path.Combine(env.mstrDir, "BACK", Format(Now.AddDays(-1), "yyyyMMdd") & "_KEIRI-U.CSV")
            File.WriteAllText(strOld & "CSV", "")
            File.WriteAllText(strOld & "Work", "")
            ' A backup dated yesterday must survive the second F12, while both files dated
            ' 20000101, .CSV and .Work alike, must be removed.
            File.WriteAllText(strNew, "")
            dtStart = Now.AddSeconds(-1)
            env.subキー("F12")
            ' A rerun for the same month must write exactly the same lines, not add them to the
            ' old file.
            Assert.Equal(mstr期待, Fnc行待ち(strSend, dtStart, mstr期待.Length))
            Assert.Equal(mstr期待, File.ReadAllLines(strBack))
            Assert.False(File.Exists(strOld & "CSV"))
            Assert.False(File.Exists(strOld & "Work"))
            Assert.True(File.Exists(strNew))
        End Using
    End Sub

    <Fact>
    Public Sub 中止やDBエラーでは送信ファイルを変えない()
        Using env = Fnc仕訳環境()
            Dim strSend = Path.Combine(env.mstrDir, "SEND", "KEIRI-U.CSV")
            ' "OLD" is a marker: each failure case below checks that the send file still holds it.
            File.WriteAllText(strSend, "OLD")
            env.sub起動()
            env.sub入力("2024/03")
            Using cnn As New Npgsql.NpgsqlConnection(実行環境.Fnc接続文字列(env.mstrDB))
                cnn.Open()
                Using trn = cnn.BeginTransaction()
                    ' An ACCESS EXCLUSIVE lock held by a second connection blocks the program's
                    ' read of URTZM, so the 売上明細取得 window stays open long enough to be cancelled.
                    Call New Npgsql.NpgsqlCommand("LOCK TABLE URTZM IN ACCESS EXCLUSIVE MODE", cnn, trn).ExecuteNonQuery()
                    env.subキー("F12")
                    env.Fncウィンドウ待ち("売上明細取得")
                    Threading.Thread.Sleep(1000)
                    ' Escape goes to the 売上明細取得 window to cancel the blocked read. The transaction
                    ' is disposed without a commit, which rolls it back and releases the lock
                    ' before the next case.
                    env.subキー("Escape", "売上明細取得")
                    Assert.Contains("仕訳データ作成に失敗しました", env.Fncメッセージ())
                End Using
            End Using
            Assert.Equal("OLD", File.ReadAllText(strSend))

            '.Work への写しに失敗した時（その名のフォルダに同名のファイルが残っている）は、今の送信ファイルを消さない
            Dim strWork = Path.Combine(env.mstrDir, "SEND", "KEIRI-U.Work")
            ' A non-empty folder cannot be replaced by a file, so writing KEIRI-U.Work has to
            ' fail.
            Directory.CreateDirectory(strWork)
            File.WriteAllText(Path.Combine(strWork, "KEIRI-U.CSV"), "")
            env.subキー("F12")
            Assert.Contains("仕訳データ作成に失敗しました", env.Fncメッセージ())
            Assert.Equal("OLD", File.ReadAllText(strSend))
            ' Recursive delete clears the folder and its file so the next case starts without it.
            Directory.Delete(strWork, True)

            ' With SIRZT gone, the purchase total query fails after sales are read. Both the
            ' specific and the general failure messages must appear.
            env.subSQL("DROP TABLE SIRZT")
            env.subキー("F12")
            Assert.Contains("仕入合計取得：データを取得できませんでした。", env.Fncメッセージ())
            Assert.Contains("仕訳データ作成に失敗しました", env.Fncメッセージ())
            Assert.Equal("OLD", File.ReadAllText(strSend))
            ' 42P01 is PostgreSQL's SQLSTATE for an undefined table. The log is read as Shift_JIS.
            Assert.Contains("仕入合計取得 42P01", File.ReadAllText(Path.Combine(env.mstrDir, "LOG", "H7670DK.log"), Text.Encoding.GetEncoding("Shift_JIS")))
        End Using
    End Sub

End Class
