Option Explicit On

''' <summary>
''' 入力画面：見出し・機能キー・項目、F3 中止、F12 の入力チェック、Shift+F1 担当者と F1 終了。
''' </summary>
Public Class 入力画面Tests

    <Fact>
    Public Sub 見出し_機能キー_項目を表示する()
        Using env As New 実行環境
            env.sub起動()
            env.Fncウィンドウ待ち(" ")
            Dim lst = env.Fnc画面文字()
            For Each strText In {"売上・仕入　仕訳データ作成", "H7670DK", "店舗番号:", "端末番号:", "担当者:", "00001", "基準年月*:", "売上件数 :", "仕入件数 :"}
                Assert.Contains(strText, lst)
            Next
            For Each strKey In {"終了", "中止", "作成開始", "担当者", "設定"}
                ' Each key caption is checked as one screen string that starts with F and ends
                ' with the label, without fixing which key number it is.
                Assert.Contains(lst, Function(s) s.EndsWith(strKey) AndAlso s.StartsWith("F"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub F3で入力を消すとF12は止まる()
        Using env As New 実行環境
            env.sub画面定義_Set("SEND", "BACK")
            env.sub起動()
            env.subキー("F3")
            env.sub入力("202403")
            ' The second F3 clears the 202403 entered just before, so F12 finds an empty field and
            ' the SEND folder stays empty.
            env.subキー("F3")
            env.subキー("F12")
            Assert.Contains("入力項目にエラーがあります。処理を開始できません。", env.Fnc画面文字())
            Assert.Empty(Directory.GetFiles(Path.Combine(env.mstrDir, "SEND")))
        End Using
    End Sub

    <Fact>
    Public Sub 基準年月が空か誤りならF12は何も作らない()
        Using env As New 実行環境
            env.sub画面定義_Set("SEND", "BACK")
            env.sub起動()
            env.subキー("F12")
            Assert.Contains("入力項目にエラーがあります。処理を開始できません。", env.Fnc画面文字())
            ' Month 13 is refused just as an empty field is. Directory.GetFiles throws if a folder
            ' is missing, so both folders must exist for these checks.
            env.sub入力("202413")
            env.subキー("F12")
            Assert.Contains("入力項目にエラーがあります。処理を開始できません。", env.Fnc画面文字())
            Assert.Empty(Directory.GetFiles(Path.Combine(env.mstrDir, "SEND")))
            Assert.Empty(Directory.GetFiles(Path.Combine(env.mstrDir, "BACK")))
        End Using
    End Sub

    <Fact>
    Public Sub 担当者を変えてF1で設定ファイルに残る()
        Using env As New 実行環境
            env.sub起動()
            env.subキー("shift+F1")
            ' ctrl+a selects the current number, so the typed text replaces it instead of being
            ' added to it.
            env.subキー("ctrl+a", "担当者")
            env.sub入力("abc", "担当者")
            env.subキー("Return", "担当者")
            Dim lst = env.Fnc画面文字()
            ' "abc" is refused with the 0 to 65535 message, and the number on screen stays 00001.
            Assert.Contains("担当者番号は０－６５５３５の数字で入力してください。", lst)
            Assert.Contains("00001", lst)

            env.subキー("shift+F1")
            env.subキー("ctrl+a", "担当者")
            env.sub入力("42", "担当者")
            env.subキー("Return", "担当者")
            ' 42 is shown zero-padded to five digits.
            Assert.Contains("00042", env.Fnc画面文字())
            env.subキー("F1")
            Assert.True(env.Fnc終了待ち())
            ' F1 ends the program, and 初期設定.xml must then hold the padded text "00042" as Xml担当者.
            Assert.Equal("00042", env.FncXml読込(Of H7670DK.Xml初期設定Data)("初期設定.xml").Xml担当者)
        End Using
    End Sub

End Class
