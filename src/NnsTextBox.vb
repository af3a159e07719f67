Option Explicit On

Namespace NnsTextBox

    ''' <summary>
    ''' 入力を MaxByte バイト（Shift_JIS）までに制限するテキストボックス。MaxByte 0 は制限なし。
    ''' </summary>
    Public Class NnsTextBox
        Inherits TextBox

        ''' <summary>
        ''' One shared encoder serves every box; it is used only to count bytes.
        ''' </summary>
        Private Shared Shift_JIS As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")

        ''' <summary>
        ''' A value of 0 or below turns the limit off, because the check requires MaxByte &gt; 0.
        ''' </summary>
        Public MaxByte As Integer

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)

            Dim strText As String = Me.Text

            If MaxByte > 0 AndAlso Shift_JIS.GetByteCount(strText) > MaxByte Then
                ' Characters are removed from the end one at a time until the text fits. With
                ' MaxByte 4, "ABあい" is 6 bytes; removing い leaves 4 bytes.
                Do While Shift_JIS.GetByteCount(strText) > MaxByte
                    strText = strText.Substring(0, strText.Length - 1)
                Loop
                ' Setting Text runs OnTextChanged again. That second pass fits the limit and
                ' reaches MyBase, so TextChanged listeners never see the over-long text.
                Me.Text = strText
                Me.SelectionStart = strText.Length
                Exit Sub
            End If

            MyBase.OnTextChanged(e)

        End Sub

    End Class

End Namespace
