' Stand-in for AdvanceSoftware.VBBarCode4 (BarCode, BarCodeSizeD, Unit): the symbol is encoded by
' ZXing.Net and its bars/modules are drawn here at the sizes the properties give (millimetres).
' Metafiles cannot be recorded under Mono, so the image is a Bitmap.
Imports System.Drawing.Imaging
Imports ZXing
Imports ZXing.Common

Namespace AdvanceSoftware.VBBarCode4
    Public Enum Unit
        Pixel = 0
        Millimeter = 1
        Inch = 2
    End Enum

    Public Enum BarType
        JAN13
        JAN8
        UPCA
        UPCE
        NW7
        Code39
        Code128
        ITF
        PDF417
        QR
    End Enum

    Public Structure BarCodeSizeD
        Public Width As Double
        Public Height As Double
        Public Sub New(ByVal w As Double, ByVal h As Double)
            Width = w
            Height = h
        End Sub
    End Structure

    Public Class BarCode
        Public Property BarType As BarType = BarType.JAN13
        Public Property Value As String = ""
        ' 以下、長さは mm
        Public Property Element As Double = 0.33      ' 細エレメント（モジュール）幅
        Public Property BarHeight As Double = 10
        Public Property BarWidth As Double = 0        ' 0 以外なら全体の幅をこの値にする
        Public Property CharSize As Double = 0        ' 0 なら 2mm
        Public Property Zoom As Double = 100          ' 幅の倍率（%）
        Public Property BlackRatio As Double = 100    ' バーの太り（%）
        Public Property BarRatio As Double = 2.5      ' 太細比
        Public Property ShowMessage As Boolean = True
        Public Property DpiX As Single = 96
        Public Property DpiY As Single = 96
        Public Property BarColor As Color = Color.Black
        Public Property BackColor As Color = Color.White
        Public Property Font As Font = New Font(FontFamily.GenericSansSerif, 9)
        Public Property QRErrorLevel As Integer = 2   ' 1:L 2:M 3:Q 4:H
        Public Property QRVersion As Integer = 0      ' 0 は自動

        ' チェックデジットを付けた符号化する値
        Public ReadOnly Property InternalValue As String
            Get
                Dim v As String = If(Value, "")
                Dim n As Integer = {12, 7, 11, -1}(If(BarType <= BarType.UPCE, CInt(BarType), 3))
                If v.Length = n AndAlso IsNumeric(v) Then v &= check_digit(v)
                If BarType = BarType.Code39 Then v = v.Trim("*"c)
                Return v
            End Get
        End Property

        ' モジュラス10／ウェイト3
        Private Shared Function check_digit(ByVal s As String) As String
            Dim sum As Integer = 0
            For i As Integer = 0 To s.Length - 1
                sum += (AscW(s(s.Length - 1 - i)) - 48) * If(i Mod 2 = 0, 3, 1)
            Next
            Return CStr((10 - sum Mod 10) Mod 10)
        End Function

        Private Function is_2d() As Boolean
            Return BarType = BarType.QR OrElse BarType = BarType.PDF417
        End Function

        Private Function encode() As BitMatrix
            Dim fmt As BarcodeFormat = {BarcodeFormat.EAN_13, BarcodeFormat.EAN_8, BarcodeFormat.UPC_A, BarcodeFormat.UPC_E,
                BarcodeFormat.CODABAR, BarcodeFormat.CODE_39, BarcodeFormat.CODE_128, BarcodeFormat.ITF,
                BarcodeFormat.PDF_417, BarcodeFormat.QR_CODE}(CInt(BarType))
            Dim hints As New Dictionary(Of EncodeHintType, Object) From {{EncodeHintType.MARGIN, 0}}
            If is_2d() Then hints(EncodeHintType.CHARACTER_SET) = "Shift_JIS"
            If BarType = BarType.QR Then
                hints(EncodeHintType.ERROR_CORRECTION) = {QrCode.Internal.ErrorCorrectionLevel.L, QrCode.Internal.ErrorCorrectionLevel.M,
                    QrCode.Internal.ErrorCorrectionLevel.Q, QrCode.Internal.ErrorCorrectionLevel.H}(Math.Min(Math.Max(QRErrorLevel, 1), 4) - 1)
                If QRVersion > 0 Then hints(EncodeHintType.QR_VERSION) = QRVersion
            End If
            ' 符号化できない値(JAN に英字など)は例外になり、呼び出し側がエラー一覧に載せる
            Return New MultiFormatWriter().encode(InternalValue, fmt, 0, 0, hints)
        End Function

        ' 1 次元: バー／スペースの幅（mm）を左から順に返す
        Private Function element_widths(ByVal bm As BitMatrix) As List(Of Double)
            Dim lst As New List(Of Double)
            Dim two_width As Boolean = BarType = BarType.NW7 OrElse BarType = BarType.Code39 OrElse BarType = BarType.ITF
            Dim m As Double = Element * Zoom / 100
            Dim x As Integer = 0
            Do While x < bm.Width
                Dim run As Integer = 1
                Do While x + run < bm.Width AndAlso bm(x + run, 0) = bm(x, 0)
                    run += 1
                Loop
                lst.Add(If(two_width, If(run > 1, m * BarRatio, m), run * m))
                x += run
            Loop
            Return lst
        End Function

        Private Function text_height() As Double
            Return If(ShowMessage AndAlso Not is_2d(), 0.8 + If(CharSize = 0, 2.0, CharSize) * 1.2, 0)
        End Function

        ' 全体の大きさ（mm）。符号化できないときは 0
        Private Function size_mm(ByVal bm As BitMatrix) As SizeF
            If bm Is Nothing Then Return SizeF.Empty
            Dim m As Double = Element * Zoom / 100
            Dim w As Double = If(is_2d(), bm.Width * m, element_widths(bm).Sum())
            If BarWidth > 0 Then w = BarWidth
            Dim h As Double = If(is_2d(), bm.Height * m * w / (bm.Width * m), BarHeight + text_height())
            Return New SizeF(CSng(w), CSng(h))
        End Function

        Public Function GetScaleSize(ByVal u As Unit) As BarCodeSizeD
            Dim sz As SizeF = size_mm(encode())
            Select Case u
                Case Unit.Pixel : Return New BarCodeSizeD(sz.Width * DpiX / 25.4, sz.Height * DpiY / 25.4)
                Case Unit.Inch : Return New BarCodeSizeD(sz.Width / 25.4, sz.Height / 25.4)
            End Select
            Return New BarCodeSizeD(sz.Width, sz.Height)
        End Function

        ' resolution が True なら DpiX/DpiY、False なら 96dpi で描く。符号化できない値は例外
        Public Function GetBarCodeImage(ByVal format As ImageFormat, ByVal resolution As Boolean) As Image
            Dim bm As BitMatrix = encode()
            Dim sz As SizeF = size_mm(bm)
            Dim dx As Single = If(resolution, DpiX, 96.0F), dy As Single = If(resolution, DpiY, 96.0F)
            Dim px As Double = dx / 25.4, py As Double = dy / 25.4
            Dim bmp As New Bitmap(Math.Max(1, CInt(Math.Ceiling(sz.Width * px))), Math.Max(1, CInt(Math.Ceiling(sz.Height * py))))
            bmp.SetResolution(dx, dy)
            Dim black As Double = If(BlackRatio > 0, 100 / BlackRatio, 1)
            Using g As Graphics = Graphics.FromImage(bmp), br As New SolidBrush(BarColor)
                g.Clear(BackColor)
                If is_2d() Then
                    Dim mw As Double = sz.Width * px / bm.Width, mh As Double = sz.Height * py / bm.Height
                    For y As Integer = 0 To bm.Height - 1
                        For x As Integer = 0 To bm.Width - 1
                            If bm(x, y) Then g.FillRectangle(br, CSng(x * mw), CSng(y * mh), CSng(mw * black), CSng(mh))
                        Next
                    Next
                Else
                    Dim ws As List(Of Double) = element_widths(bm)
                    Dim k As Double = sz.Width / ws.Sum() * px
                    Dim pos As Double = 0
                    For i As Integer = 0 To ws.Count - 1
                        If i Mod 2 = 0 Then g.FillRectangle(br, CSng(pos), 0, CSng(ws(i) * k * black), CSng(BarHeight * py))
                        pos += ws(i) * k
                    Next
                    If ShowMessage Then
                        Using fnt As New Font(Font.FontFamily, CSng(If(CharSize = 0, 2.0, CharSize) * py), Font.Style, GraphicsUnit.Pixel),
                              sf As New StringFormat With {.Alignment = StringAlignment.Center}
                            g.DrawString(InternalValue, fnt, br, New RectangleF(0, CSng((BarHeight + 0.8) * py), bmp.Width, CSng(text_height() * py)), sf)
                        End Using
                    End If
                End If
            End Using
            Return bmp
        End Function
    End Class
End Namespace
