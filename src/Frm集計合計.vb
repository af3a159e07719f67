Option Explicit On

''' <summary>
''' 集計合計画面。このプログラムでは接続を受け取るだけ。
''' </summary>
Public Class Frm集計合計
    Inherits Form

    ''' <summary>
    ''' The class only stores this connection; opening, closing and querying are left to whatever
    ''' code assigns it.
    ''' </summary>
    Public gcnnMate As Npgsql.NpgsqlConnection

End Class

''' <summary>
''' マスタ検索画面。このプログラムでは接続を受け取るだけ。
''' </summary>
Public Class FrmMs_Get
    Inherits Form

    Public mcnnMate As Npgsql.NpgsqlConnection

End Class
