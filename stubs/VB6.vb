' Stand-in for Microsoft.VisualBasic.Compatibility (VB6.Format), which is not to be had here.
Namespace Microsoft.VisualBasic.Compatibility.VB6
    Public Module Formatting
        ''' <summary>
        ''' Style is handed straight to Strings.Format, so only the format codes that function knows
        ''' take effect; unlike the library's VB6 Format, this stub takes no first-day-of-week or
        ''' first-week-of-year arguments.
        ''' </summary>
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            ' 数字や日付の文字列は値にしてから書式を当てる
            If TypeOf Expression Is String AndAlso IsNumeric(Expression) Then
                Dim d As Decimal
                Expression = If(Decimal.TryParse(CStr(Expression), d), CObj(d), CDbl(Expression))
            ElseIf TypeOf Expression Is String AndAlso IsDate(Expression) Then
                Expression = CDate(Expression)
            End If
            Return Strings.Format(Expression, Style)
        End Function
    End Module
End Namespace
