Option Explicit On

''' <summary>
''' 画面上部の見出し。0 画面名、1 プログラムID、2 バージョン、3〜8 店舗・端末・担当者、11 プリンター。
''' </summary>
Public Class CntHP
    Inherits UserControl

    ''' <summary>
    ''' Slots 9 and 10 can hold text, but their labels are hidden.
    ''' </summary>
    Public mcntHP_NAME(11) As String
    Private mlblHP(11) As Label

    Public Sub New()

        Dim intI As Integer

        Me.Dock = DockStyle.Top
        Me.Height = 56
        Me.BackColor = Color.Navy

        For intI = 0 To 11
            mlblHP(intI) = New Label
            mlblHP(intI).AutoSize = True
            mlblHP(intI).ForeColor = Color.White
            Me.Controls.Add(mlblHP(intI))
        Next

        '画面名は大きく左上、他は右側に並べる
        mlblHP(0).Font = New Font(Me.Font.FontFamily, 16)
        mlblHP(0).Location = New Point(10, 12)
        mlblHP(1).Location = New Point(560, 6)
        mlblHP(2).Location = New Point(640, 6)
        mlblHP(11).Location = New Point(760, 6)
        For intI = 3 To 8
            ' Slots 3 to 8 share one row 65 pixels apart, so slot 8 starts at x 885.
            mlblHP(intI).Location = New Point(560 + (intI - 3) * 65, 30)
        Next
        mlblHP(9).Visible = False
        mlblHP(10).Visible = False

        mcntHP_Init()

    End Sub

    ''' <summary>
    ''' Clears all twelve slots and shows the blanks at once.
    ''' </summary>
    Public Sub mcntHP_Init()

        Dim intI As Integer

        For intI = 0 To 11
            mcntHP_NAME(intI) = ""
        Next
        mcntHP_Disp()

    End Sub

    ''' <summary>
    ''' Callers change mcntHP_NAME first and then call this; setting the array alone changes nothing
    ''' on screen.
    ''' </summary>
    Public Sub mcntHP_Disp()

        Dim intI As Integer

        For intI = 0 To 11
            mlblHP(intI).Text = mcntHP_NAME(intI)
        Next

    End Sub

End Class
