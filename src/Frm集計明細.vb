Option Explicit On

''' <summary>
''' 売上明細（URTZM）の取得画面。
''' </summary>
Public Class Frm集計明細
    Inherits Form

    Public gcnnMate As Npgsql.NpgsqlConnection
    Public gintDataTableNo As Integer
    Public gintBaraType As Integer
    Public gblnFrmDisp As Boolean
    Public gintTanaDate As Integer
    Public gPara基本(50) As udtPara基本
    Public gPara取得(99) As udtPara取得
    Public gPara明細(9) As udtPara取得
    Public gParaヒント(9) As udtParaヒント
    Public gblnCancel As Boolean
    Public gudtOutTable_1 As New DataTable

    Public Sub subPara_new()
    End Sub

End Class
