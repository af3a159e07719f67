Option Explicit On

''' <summary>
''' 日付範囲の管理。締日 0 または 31 以上は月末締め。
''' </summary>
Public Class 日付管理

    Public mint週開始 As Integer
    Public mint期首 As Integer
    ''' <summary>
    ''' Any value from 1 to one less than the month's length is used as the closing day. A value of
    ''' 0 or less, or one at or past the month's length, means month end; for example, 30 in
    ''' February 2024 gives the 29th.
    ''' </summary>
    Public mint締日 As Integer
    Public mintStartDate As Integer                                     'yyyymmdd
    Public mintEndDate As Integer                                       'yyyymmdd
    ''' <summary>
    ''' Output of Fnc年月範囲取得 in yyyymmdd form. Both keep their old values when that call returns
    ''' False.
    ''' </summary>
    Public mintStart月日付 As Integer
    Public mintEnd月日付 As Integer

    ''' <summary>
    ''' mintStartDate と mintEndDate が実在の日付で、開始が終了以前なら True。
    ''' </summary>
    Public Function Fnc日付範囲取得() As Boolean

        Dim dtStart As Date
        Dim dtEnd As Date

        If Fnc開始終了_Get(dtStart, dtEnd) = False Then
            Return False
        End If

        ' A range with the same start and end day is valid.
        Return dtStart <= dtEnd

    End Function

    ''' <summary>
    ''' mintStartDate を含む締め月の初日を mintStart月日付 に、mintEndDate を含む締め月の末日を mintEnd月日付 に
    ''' 設定する。例：締日 20 で 20240301 は 20240221〜20240320 の月。
    ''' </summary>
    Public Function Fnc年月範囲取得() As Boolean

        Dim dtStart As Date
        Dim dtEnd As Date

        If Fnc開始終了_Get(dtStart, dtEnd) = False Then
            Return False
        End If

        ' Trace with 締日 20 and start 20240301: the closing month is March 1, one month earlier is
        ' Feb 1, its closing day is Feb 20, plus one day gives 20240221. With month-end closing,
        ' 20240315 gives 20240301.
        dtStart = Fnc締め月末_Get(Fnc締め月_Get(dtStart).AddMonths(-1)).AddDays(1)
        ' With 締日 20, an end of 20240325 is past the March 20 close, so it falls in the April
        ' month and gives 20240420.
        dtEnd = Fnc締め月末_Get(Fnc締め月_Get(dtEnd))

        mintStart月日付 = CInt(Format(dtStart, "yyyyMMdd"))
        mintEnd月日付 = CInt(Format(dtEnd, "yyyyMMdd"))

        Return True

    End Function

    ''' <summary>
    ''' その日を含む締め月の1日を返す。締日を過ぎた日は翌月。
    ''' </summary>
    Private Function Fnc締め月_Get(ByVal dtDate As Date) As Date

        Dim dt月 As New Date(dtDate.Year, dtDate.Month, 1)

        ' A date after the closing day belongs to the next month's period, for example March 21
        ' with 締日 20.
        If dtDate > Fnc締め月末_Get(dt月) Then
            dt月 = dt月.AddMonths(1)
        End If

        Return dt月

    End Function

    ''' <summary>
    ''' 締め月（その月の1日）の締め日を返す。
    ''' </summary>
    Private Function Fnc締め月末_Get(ByVal dt月 As Date) As Date

        Dim intDays As Integer = Date.DaysInMonth(dt月.Year, dt月.Month)

        If mint締日 > 0 And mint締日 < intDays Then
            intDays = mint締日
        End If

        Return New Date(dt月.Year, dt月.Month, intDays)

    End Function

    ''' <summary>
    ''' mintStartDate と mintEndDate を日付にする。どちらかが実在しない日付なら False。
    ''' </summary>
    Private Function Fnc開始終了_Get(ByRef dtStart As Date, ByRef dtEnd As Date) As Boolean
        ' Zero-padding makes 0 into "00000000", which fails to parse and gives False. Because the
        ' operator is And, both parses always run.
        Return Date.TryParseExact(Format(mintStartDate, "00000000"), "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, dtStart) And
               Date.TryParseExact(Format(mintEndDate, "00000000"), "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, dtEnd)
    End Function

End Class
