Option Explicit On

''' <summary>
''' 送信ファイルとバックアップの設定画面。
''' </summary>
Public Class FrmH7670DK_設定
    Inherits Form

End Class
