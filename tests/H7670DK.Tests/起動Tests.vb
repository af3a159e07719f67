Option Explicit On

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' 起動：画面定義ファイルの作成と、設定ファイル・DB・画面定義の誤りの時のメッセージ。
''' </summary>
Public Class 起動Tests

    ''' <summary>
    ''' The main window is named " "; once it appears the definition file must hold the title, and
    ''' the title must be among the visible texts.
    ''' </summary>
    <Fact>
    Public Sub 起動すると画面定義を書き閉じるまで動く()
        Using env As New 実行環境
            env.sub起動()
            env.Fncウィンドウ待ち(" ")
            Dim xml = env.FncXml読込(Of H7670DK.mFrmH7670DK.XmlData)("H7670DK_仕訳データ作成.xml")
            Assert.Contains("売上・仕入　仕訳データ作成", xml.Xmlタイトル)
            Assert.Contains("売上・仕入　仕訳データ作成", env.Fnc画面文字())
            ' Still running after 2 s; Dispose then kills it.
            Assert.False(env.Fnc終了待ち(2))
        End Using
    End Sub

    ''' <summary>
    ''' Each case uses a fresh environment and breaks one thing: no 初期設定.xml, a database name never
    ''' created, or a definition file holding only a title.
    ''' </summary>
    <Fact>
    Public Sub 設定ファイル_DB_画面定義の誤りはメッセージを出す()
        Using env As New 実行環境
            File.Delete(env.FncINI("初期設定.xml"))
            env.sub起動()
            Assert.Contains("プログラム開始できませんでした", env.Fncメッセージ())
            ' After its message is closed, the program must exit by itself within the default 20
            ' s.
            Assert.True(env.Fnc終了待ち())
        End Using
        Using env As New 実行環境
            env.subXml書込("初期設定.xml", New H7670DK.Xml初期設定Data With {.Xmlオラクル = 実行環境.Fnc接続文字列("h7670dk_none")})
            env.sub起動()
            Assert.Contains("データベースに接続できませんでした", env.Fncメッセージ())
            Assert.True(env.Fnc終了待ち())
        End Using
        Using env As New 実行環境
            File.WriteAllText(env.FncINI("H7670DK_仕訳データ作成.xml"), "<XmlData><Xmlタイトル>x</Xmlタイトル></XmlData>")
            env.sub起動()
            Assert.Contains("XMLファイル Open ERROR", env.Fncメッセージ())
            Assert.True(env.Fnc終了待ち())
        End Using
    End Sub

End Class
