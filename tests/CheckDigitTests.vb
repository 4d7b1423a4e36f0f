Imports Luna.Wings

Public Class CheckDigitTests
    <Fact> Public Sub JanAndUpcGetTheirCheckDigit()
        Dim jan As String = "490123456789"
        ' With the length argument 12 the check digit is appended: weighting the digits 3,1,3…
        ' from the right gives 126, and (10 - 6) mod 10 gives 4.
        CheckDigit.CheckDigitJan(jan, 12)
        Assert.Equal("4901234567894", jan)
        Dim jan8 As String = "4902102"
        CheckDigit.CheckDigitJan(jan8, 7)
        Assert.Equal("49021028", jan8)
        Dim upc As String = "03600029145"
        CheckDigit.CheckDigitUpc(upc, 11)
        Assert.Equal("036000291452", upc)
    End Sub

    <Fact> Public Sub ItfAndCode39ReplaceTheLastCharacter()
        ' The last character is a placeholder that the ITF routine overwrites with the computed
        ' digit 3, keeping the length at 14.
        Dim itf As String = "1540014128876X"
        CheckDigit.CheckDigitItf(itf, 14)
        Assert.Equal("15400141288763", itf)
        Dim odd As String = "123"
        ' A three-digit value at length 3 comes back unchanged.
        CheckDigit.CheckDigitItf(odd, 3)
        Assert.Equal("123", odd)
        Dim c39 As String = "*CODE39?*"
        ' Only the ? before the closing asterisk is replaced, here by W.
        CheckDigit.CheckDigitCode39(c39, 9)
        Assert.Equal("*CODE39W*", c39)
    End Sub

    <Fact> Public Sub Mod10VariantsWeighTheirDigits()
        Dim w3 As String = "490123456789?"
        ' The ? placeholder gets the same 4 that the JAN case appends.
        CheckDigit.CheckDigitM10w3(w3, 13)
        Assert.Equal("4901234567894", w3)
        Dim luhn As String = "7992739871?"
        CheckDigit.CheckDigitM10w2Sp(luhn, 11)
        Assert.Equal("79927398713", luhn)
        ' A value of even length checks that the weights still start from the rightmost data
        ' digit: 9,8,7,6,5,4,3,2,1 gives 43 and so the check digit 7.
        Dim luhn_even As String = "123456789?"
        CheckDigit.CheckDigitM10w2Sp(luhn_even, 10)
        Assert.Equal("1234567897", luhn_even)
    End Sub
End Class
