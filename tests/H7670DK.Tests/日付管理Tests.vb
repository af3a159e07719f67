Option Explicit On

''' <summary>
''' 日付管理の締め月の範囲。
''' </summary>
Public Class 日付管理Tests

    ''' <summary>
    ''' Dates are yyyymmdd integers; both range calls must return True, and the result is the
    ''' closing month's "start-end".
    ''' </summary>
    Private Function Fnc範囲(ByVal intSIME As Integer, ByVal intStart As Integer, ByVal intEnd As Integer) As String
        Dim obj As New H7670DK.日付管理 With {.mint締日 = intSIME, .mintStartDate = intStart, .mintEndDate = intEnd}
        Assert.True(obj.Fnc日付範囲取得())
        Assert.True(obj.Fnc年月範囲取得())
        Return obj.mintStart月日付 & "-" & obj.mintEnd月日付
    End Function

    <Fact>
    Public Sub 締日で月の範囲が決まる()
        ' Closing day 0 and 31 both give calendar months, February 2024 ending on the 29th; day 20
        ' runs from the 21st of the previous month to the 20th, so 20231225 to 20240210 spans
        ' 20231221-20240220.
        Assert.Equal("20240301-20240331", Fnc範囲(0, 20240301, 20240301))
        Assert.Equal("20240201-20240229", Fnc範囲(31, 20240215, 20240215))
        Assert.Equal("20240221-20240320", Fnc範囲(20, 20240301, 20240301))
        Assert.Equal("20240321-20240420", Fnc範囲(20, 20240321, 20240321))
        Assert.Equal("20231221-20240220", Fnc範囲(20, 20231225, 20240210))
    End Sub

    <Fact>
    Public Sub 実在しない日付や逆の範囲は偽()
        ' 20240230 is not a real date, and the second range ends before it starts; both must
        ' return False.
        Assert.False(New H7670DK.日付管理 With {.mintStartDate = 20240230, .mintEndDate = 20240301}.Fnc日付範囲取得())
        Assert.False(New H7670DK.日付管理 With {.mintStartDate = 20240301, .mintEndDate = 20240229}.Fnc日付範囲取得())
    End Sub

End Class
