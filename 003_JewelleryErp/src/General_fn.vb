''' <summary>
''' General text helpers for the printed documents.
''' </summary>
Public Class General_fn

    Private Shared ReadOnly Ones As String() = {"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten",
        "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
    Private Shared ReadOnly Tens As String() = {"", "", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"}

    ''' <summary>
    ''' Writes an amount in words in the Indian system (thousand, lakh, crore), rounded to paise:
    ''' 125050.5 gives "Rupees One Lakh Twenty Five Thousand Fifty and Fifty Paise Only". A
    ''' negative amount is written as its absolute value with "Minus" in front.
    ''' </summary>
    Public Shared Function AmountToWords(amount As Decimal) As String
        Dim value As Decimal = Math.Round(Math.Abs(amount), 2, MidpointRounding.AwayFromZero)
        Dim rupees As Long = CLng(Math.Truncate(value))
        Dim paise As Integer = CInt((value - rupees) * 100)

        Dim words As String = "Rupees " & If(rupees = 0, "Zero", NumberToWords(rupees))
        If paise > 0 Then words &= " and " & NumberToWords(paise) & " Paise"
        words &= " Only"
        If amount < 0 Then words = "Minus " & words
        Return words
    End Function

    Private Shared Function NumberToWords(number As Long) As String
        Dim parts As New List(Of String)
        If number >= 10000000 Then
            parts.Add(NumberToWords(number \ 10000000) & " Crore")
            number = number Mod 10000000
        End If
        If number >= 100000 Then
            parts.Add(TwoDigits(CInt(number \ 100000)) & " Lakh")
            number = number Mod 100000
        End If
        If number >= 1000 Then
            parts.Add(TwoDigits(CInt(number \ 1000)) & " Thousand")
            number = number Mod 1000
        End If
        If number >= 100 Then
            parts.Add(Ones(CInt(number \ 100)) & " Hundred")
            number = number Mod 100
        End If
        If number > 0 Then parts.Add(TwoDigits(CInt(number)))
        Return String.Join(" ", parts)
    End Function

    Private Shared Function TwoDigits(number As Integer) As String
        If number < 20 Then Return Ones(number)
        Return (Tens(number \ 10) & " " & Ones(number Mod 10)).Trim()
    End Function

End Class
