Option Explicit On

''' <summary>
''' Shift+F5 設定：送信ファイルとバックアップのフォルダ等を画面定義ファイルに保存し、次の F12 が使う。
''' </summary>
Public Class 設定Tests

    ''' <summary>
    ''' shift+F5 opens the 設定 window; the send folder, backup folder and days fields are three Tabs
    ''' apart, and Return confirms.
    ''' </summary>
    Private Sub sub設定入力(ByVal env As 実行環境, ByVal strSend As String, ByVal strBack As String, ByVal strDays As String)
        env.subキー("shift+F5")
        env.sub入力(strSend, "設定")
        env.subキー("Tab Tab Tab", "設定")
        env.sub入力(strBack, "設定")
        env.subキー("Tab Tab Tab", "設定")
        env.sub入力(strDays, "設定")
        env.subキー("Return", "設定")
    End Sub

    <Fact>
    Public Sub 送信とバックアップの場所を変えるとF12はそこに書き_整数でない日数は保存しない()
        Using env As New 実行環境
            Dim strSend = Path.Combine(env.mstrDir, "S2")
            Dim strBack = Path.Combine(env.mstrDir, "B2")
            Directory.CreateDirectory(strSend)
            Directory.CreateDirectory(strBack)
            env.sub起動()
            env.Fncウィンドウ待ち(" ")
            ' Snapshot taken once the main window is up, to prove a rejected entry changes
            ' nothing.
            Dim bytOld = File.ReadAllBytes(env.FncINI("H7670DK_仕訳データ作成.xml"))

            sub設定入力(env, strSend, strBack, "abc")
            Assert.Contains("保存日数は整数で入力してください。", env.Fncメッセージ())
            ' After the error message is closed, Escape leaves 設定 without saving, so the file must
            ' match byte for byte.
            env.subキー("Escape", "設定")
            Assert.Equal(bytOld, File.ReadAllBytes(env.FncINI("H7670DK_仕訳データ作成.xml")))

            sub設定入力(env, strSend, strBack, "30")
            Dim xml = env.FncXml読込(Of H7670DK.mFrmH7670DK.XmlData)("H7670DK_仕訳データ作成.xml")
            ' The send line leaves the fifth field empty; the backup line carries 30 there.
            Assert.StartsWith("Dummy," & strSend & ",KEIRI-U,CSV,,", xml.Xml出力ファイル)
            Assert.StartsWith("Dummy," & strBack & ",KEIRI-U,CSV,30,,", xml.Xml保存ファイル)

            ' Typed into the main window " "; F12 then writes the data for March 2024.
            env.sub入力("2024/03")
            env.subキー("F12")
            Dim dtEnd = Now.AddSeconds(30)
            ' Waits up to 30 s for the backup copy; on timeout the loop just ends and the asserts
            ' below fail.
            Do Until File.Exists(Path.Combine(strBack, "20240301_KEIRI-U.CSV")) Or Now > dtEnd
                Threading.Thread.Sleep(500)
            Loop
            Assert.True(File.Exists(Path.Combine(strSend, "KEIRI-U.CSV")))
            Assert.True(File.Exists(Path.Combine(strBack, "20240301_KEIRI-U.CSV")))
        End Using
    End Sub

End Class
