' Extends the VBBarCode4 barcode control so that Code93, 2-of-5, DataBar and DataMatrix are
' rendered here as EMF metafiles, while every other type is passed to the base control.
' GetBarCodeImageEmf picks a renderer by TypeExt. Each renderer records into a fresh Metafile kept
' in meta_file and stores the rendered text in minternal_value. For these four types,
' GetScaleSizeMM and InternalValueEx read that shared state, so they reflect the most recent
' GetBarCodeImageEmf call, and GetScaleSizeMM needs such a call to have run first. The mm/pixel
' helpers convert using the control's DpiX and DpiY.
Option Strict On
Imports AdvanceSoftware.VBBarCode4
Imports System.Drawing.Imaging

Namespace Luna
Public Class clsVbBarcodeExt
    Inherits AdvanceSoftware.VBBarCode4.BarCode

    ''' <summary>
    ''' Last metafile recorded by a renderer in this class. GetScaleSizeMM measures it, so it stays
    ''' Nothing until one of the four custom renderers has drawn something.
    ''' </summary>
    Private meta_file As Metafile = Nothing
    ''' <summary>
    ''' Text most recently rendered by a custom renderer, returned by InternalValueEx for those
    ''' types.
    ''' </summary>
    Private minternal_value As String = ""
    ''' <summary>
    ''' Selects the path taken in GetBarCodeImageEmf, GetScaleSizeMM and InternalValueEx; it starts
    ''' as the enum member whose value is 0.
    ''' </summary>
    Public Property TypeExt As clsLayoutField.enFieldBarcodeType = CType(0, clsLayoutField.enFieldBarcodeType)
    Public Property TypeDataBar As clsLayoutField.enFieldBarcodeDataBarType = clsLayoutField.enFieldBarcodeDataBarType.DataBar
    ''' <summary>
    ''' Passed with TypeSub3 to clsBarcode2of5.MakePattern when building the 2-of-5 pattern.
    ''' </summary>
    Public Property Type2of5 As clsLayoutField.enFieldBarcode2of5Type = clsLayoutField.enFieldBarcode2of5Type.Industrial
    Public Property TypeSub2 As String = ""
    Public Property TypeSub3 As String = ""

    '内部で変換した値
    Public Property InternalValueEx As String
        Get
            ' Custom-rendered types report the text recorded at their last render, PDF and QR
            ' report the raw Value, and all other types defer to the base control's InternalValue.
            Select Case TypeExt
                Case clsLayoutField.enFieldBarcodeType.Code93,
                      clsLayoutField.enFieldBarcodeType.DataBar,
                      clsLayoutField.enFieldBarcodeType.DataMatrix,
                      clsLayoutField.enFieldBarcodeType.TwoOfFive
                    Return minternal_value
                Case clsLayoutField.enFieldBarcodeType.PDF,
                      clsLayoutField.enFieldBarcodeType.QR
                    Return Me.Value
            End Select
            Return InternalValue
        End Get
        Private Set(ByVal value As String)
            minternal_value = value
        End Set
    End Property

    '拡張版
    Public Function GetBarCodeImageEmf(ByVal resolution As Boolean) As Image
        Dim img As Image

        ' Only these four types go through the renderers below; any other TypeExt uses the base
        ' control's EMF output and leaves meta_file unchanged. The Code93 and 2-of-5 renderers
        ' return Nothing when their pattern builder yields an empty pattern.
        Select Case TypeExt
            Case clsLayoutField.enFieldBarcodeType.Code93
                img = get_barcode_image_emf_code93(resolution)
            Case clsLayoutField.enFieldBarcodeType.DataBar
                img = get_barcode_image_emf_databar(resolution)
            Case clsLayoutField.enFieldBarcodeType.DataMatrix
                img = get_barcode_image_emf_datamatrix(resolution)
            Case clsLayoutField.enFieldBarcodeType.TwoOfFive
                img = get_barcode_image_emf_2of5(resolution)
            Case Else
                img = MyBase.GetBarCodeImage(ImageFormat.Emf, resolution)
        End Select

        Return img
    End Function

    '拡張版
    Public Function GetScaleSizeMM() As BarCodeSizeD
        Dim sz As New BarCodeSizeD(0, 0)

        Select Case TypeExt
            Case clsLayoutField.enFieldBarcodeType.Code93,
                    clsLayoutField.enFieldBarcodeType.TwoOfFive,
                    clsLayoutField.enFieldBarcodeType.DataBar,
                    clsLayoutField.enFieldBarcodeType.DataMatrix

                Dim size As SizeF
                ' The metafile size is in pixels and is converted with the control's DPI; for
                ' example, 300 x 200 px at 96 dpi gives about 79.4 x 52.9 mm. A nonzero BarWidth
                ' replaces the measured width, matching the box width that the DataBar and
                ' DataMatrix renderers draw.
                size = pixel_to_mm_size(meta_file.Size)
                If Me.BarWidth <> 0 Then size.Width = CSng(Me.BarWidth)
                sz = New BarCodeSizeD(size.Width, size.Height)

            Case Else
                ' Other types use the base control's scale size with a unit value of 1.
                sz = MyBase.GetScaleSize(CType(1, Unit))
        End Select

        Return sz
    End Function

    '下の方に印字する文字を描画する
    Private Function human_string_draw(ByVal g As Graphics, _
                                       ByVal base_rct As RectangleF, _
                                       ByVal txt As String) As Boolean
        ' Draws the message below the bars one character at a time, at even steps across the bar
        ' width inside a 2 mm margin on each side, over a background strip. It always returns
        ' False, and the callers ignore the result.
        Try
            With g
                .TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit '新規追加

                Dim f_size As Single
                ' Font height comes from CharSize in mm, defaulting to 2 mm when CharSize is 0; at
                ' 96 dpi, 2 mm is about 7.56 px.
                f_size = mm_to_pixel_x(CSng(If(CharSize = 0, 2.0, CharSize)))
                Using fnt As New Font(Me.Font.Name, f_size, Me.Font.Style, GraphicsUnit.Pixel)
                    Dim rct As RectangleF = base_rct
                    Dim margin As Single = mm_to_pixel_x(CSng(2.0))
                    ' Character step example: for a 40 mm wide barcode and 9 characters, (40 - 4)
                    ' / 9 gives 4 mm between character origins.
                    Dim c_offset As Single = (rct.Width - margin * 2) / txt.Length
                    Dim sz_rct As SizeF = .MeasureString(txt, fnt)

                    '背景を塗る
                    rct.Y += mm_to_pixel_x(CSng(0.8))
                    ' The strip starts 0.8 mm below the bars and covers 90% of the measured text
                    ' height, painting over anything behind the text.
                    rct.Height = CSng(sz_rct.Height * 0.9)
                    Using brush As New SolidBrush(Me.BackColor)
                        .FillRectangle(brush, rct)
                    End Using
                    rct.X += margin

                    Dim s As String
                    Using brush As New SolidBrush(Me.BarColor)
                        For i As Integer = 0 To txt.Length - 1
                            s = txt(i)
                            .DrawString(s, fnt, brush, rct.Location)
                            rct.X += c_offset
                        Next
                    End Using
                End Using
            End With
        Catch ex As Exception
        End Try

        Return False
    End Function

    'mmをdpiを考慮したpixにして返す
    Private Function mm_to_pixel_x(ByVal mm As Single) As Single
        ' Converts mm to pixels at DpiX using 25.4 mm per inch, so 10 mm at 96 dpi is about 37.8
        ' px.
        Return CSng(mm * DpiX / 25.4)
    End Function
    Private Function mm_to_pixel_y(ByVal mm As Single) As Single
        Return CSng(mm * DpiY / 25.4)
    End Function
    Private Function pixel_to_mm_size(ByVal pix As SizeF) As SizeF
        ' Inverse of the two helpers above, converting each axis with its own DPI.
        Dim rtn As New SizeF(CSng(pix.Width * 25.4 / DpiX), CSng(pix.Height * 25.4 / DpiY))
        Return rtn
    End Function

    '
    ' CODE93用のパターンを作って返す
    '
    Private Function get_barcode_image_emf_code93(ByVal resolution As Boolean) As Metafile
        ' Builds a Code93 pattern of digit widths and draws it as alternating bars and spaces,
        ' starting with a bar. An empty pattern returns Nothing without touching meta_file or
        ' minternal_value.
        Dim msg As String = Me.Value
        Dim pattern As String = clsBarCode93.MakePattern(msg)
        If pattern.Length = 0 Then Return Nothing
        ' An extra one-module element is appended after the pattern; it falls in a bar position
        ' only when the pattern length is even.
        pattern &= "1"

        ' The 1x1 bitmap only supplies a reference device context for the EMF. Its HDC is released
        ' before a Graphics is opened on the metafile.
        Using b_map As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(b_map)
                Dim hdc As IntPtr = g.GetHdc
                meta_file = New Imaging.Metafile(hdc, EmfType.EmfOnly)
                g.ReleaseHdc(hdc)
            End Using

            Using g As Graphics = Graphics.FromImage(meta_file)

                '最初に単位をピクセルに変更する
                With g
                    .ResetTransform()
                    .PageUnit = GraphicsUnit.Pixel
                    ' All drawing is scaled by Zoom as a percentage, so element widths grow with
                    ' Zoom.
                    .ScaleTransform(CSng(Me.Zoom / 100), CSng(Me.Zoom / 100))

                    '原点
                    Dim source As PointF = New PointF(mm_to_pixel_x(0), mm_to_pixel_y(0))
                    If Not source.IsEmpty Then
                        Using brush As New SolidBrush(BackColor)
                            .FillRectangle(brush, 0, 0, 1, 1)
                        End Using
                    End If
                    .Clear(Me.BackColor)

                    ' Module width is fixed at 0.19 mm, about 0.72 px at 96 dpi, before Zoom
                    ' scaling.
                    Dim baseHeight As Single = mm_to_pixel_x(CSng(0.19))
                    ' Height is divided by Zoom/100 before the scale transform multiplies it back,
                    ' so bars stay BarHeight mm tall at any Zoom; for example, BarHeight 10 at
                    ' Zoom 200 is drawn as 5 mm and scaled to 10 mm.
                    Dim height As Single = mm_to_pixel_y(CSng(BarHeight * 100.0 / Zoom))
                    Dim orgPoint As PointF = source

                    '長方形の初期値
                    Dim rct As New RectangleF(orgPoint, New SizeF(1, height))
                    Dim flag As Boolean = True
                    Dim w As Single
                    Using black As New SolidBrush(Me.BarColor)
                        For Each a As Char In pattern
                            ' Each pattern digit is a width in modules; a '3' at 96 dpi is about
                            ' 2.15 px. Bars are drawn w*100/BlackRatio wide while the cursor still
                            ' advances by w, so BlackRatio 80 makes each bar 1.25 times its slot,
                            ' overlapping the following space.
                            w = CSng(Val(a)) * baseHeight
                            If flag = True Then
                                rct.Width = CSng(w * 100.0F / BlackRatio)  'black幅（0-100）
                                .FillRectangle(black, rct)
                            End If

                            rct.X += w '位置変える
                            flag = Not flag
                        Next


                        If ShowMessage Then
                            ' The text area runs from the origin to the end of the last element
                            ' and starts at the bottom edge of the bars.
                            Dim f_rect As New RectangleF(source.X, source.Y + height, rct.X - source.X, 0)
                            Me.human_string_draw(g, f_rect, msg)
                        End If
                    End Using
                End With
            End Using
        End Using

        Me.minternal_value = msg
        Return meta_file
    End Function
    
    '
    ' 2of5のパターンを返す
    '
    Private Function get_barcode_image_emf_2of5(ByVal resolution As Boolean) As Metafile
        ' Uses the same drawing scheme as the Code93 renderer, except that the pattern comes from
        ' clsBarcode2of5 using Type2of5 and TypeSub3, the narrow width is Element mm, and no
        ' trailing element is added.
        Dim msg As String = Me.Value
        Dim pattern As String = clsBarcode2of5.MakePattern(msg, Type2of5, TypeSub3)
        If pattern.Length = 0 Then Return Nothing

        Using b_map As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(b_map)
                Dim hdc As IntPtr = g.GetHdc
                meta_file = New Imaging.Metafile(hdc, EmfType.EmfOnly)
                g.ReleaseHdc(hdc)
            End Using

            Using g As Graphics = Graphics.FromImage(meta_file)

                '最初に単位をピクセルに変更する
                With g
                    .ResetTransform()
                    .PageUnit = GraphicsUnit.Pixel
                    .ScaleTransform(CSng(Me.Zoom / 100), CSng(Me.Zoom / 100))

                    '原点
                    Dim source As PointF = New PointF(mm_to_pixel_x(0), mm_to_pixel_y(0))
                    If Not source.IsEmpty Then
                        Using brush As New SolidBrush(BackColor)
                            .FillRectangle(brush, 0, 0, 1, 1)
                        End Using
                    End If

                    .Clear(Me.BackColor)

                    Dim baseHeight As Single = mm_to_pixel_x(CSng(Me.Element))
                    Dim height As Single = mm_to_pixel_y(CSng(BarHeight * 100.0 / Zoom))
                    Dim orgPoint As PointF = source

                    '長方形の初期値
                    Dim rct As New RectangleF(orgPoint, New SizeF(1, height))
                    Dim flag As Boolean = True
                    Dim w As Single
                    Using black As New SolidBrush(Me.BarColor)
                        For Each a As Char In pattern
                            w = baseHeight
                            ' Any character other than '1' is a wide element, BarRatio times the
                            ' narrow one; for example, Element 0.3 mm with BarRatio 2.5 gives 0.75
                            ' mm.
                            If CStr(a) <> "1" Then w = CSng(w * BarRatio)

                            If flag = True Then
                                rct.Width = CSng(w * 100.0F / BlackRatio)  'black幅（0-100）
                                .FillRectangle(black, rct)
                            End If

                            rct.X += w '位置変える
                            flag = Not flag
                        Next


                        If ShowMessage Then
                            Dim f_rect As New RectangleF(source.X, source.Y + height, rct.X - source.X, 0)
                            Me.human_string_draw(g, f_rect, msg)
                        End If
                    End Using
                End With
            End Using
        End Using

        Me.minternal_value = msg
        Return meta_file
    End Function

    '
    ' DataBar
    '
    Private Function get_barcode_image_emf_databar(ByVal resolution As Boolean) As Metafile
        ' Draws a framed box BarWidth mm wide and BarHeight mm tall (after the Zoom cancellation),
        ' with the DataBar variant's display name and the value centred inside, instead of bar
        ' modules. No pattern is built, so there is no early exit returning Nothing.
        Dim msg As String = Me.Value
        Using b_map As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(b_map)
                Dim hdc As IntPtr = g.GetHdc
                meta_file = New Imaging.Metafile(hdc, EmfType.EmfOnly)
                g.ReleaseHdc(hdc)
            End Using

            Using g As Graphics = Graphics.FromImage(meta_file)

                '最初に単位をピクセルに変更する
                With g
                    .ResetTransform()
                    .PageUnit = GraphicsUnit.Pixel
                    .ScaleTransform(CSng(Me.Zoom / 100), CSng(Me.Zoom / 100))

                    '原点
                    Dim source As PointF = New PointF(mm_to_pixel_x(0), mm_to_pixel_y(0))
                    If Not source.IsEmpty Then
                        Using brush As New SolidBrush(BackColor)
                            .FillRectangle(brush, 0, 0, 1, 1)
                        End Using
                    End If
                    .Clear(Me.BackColor)

                    Dim baseWidth As Single = mm_to_pixel_x(CSng(Me.BarWidth))
                    Dim baseHeight As Single = mm_to_pixel_y(CSng(BarHeight * 100.0 / Zoom))
                    Dim rct As New RectangleF(source, New SizeF(baseWidth, baseHeight))

                    'いったん背景を塗る
                    If BackColor <> Color.Transparent Then
                        Using brush As New SolidBrush(Me.BackColor)
                            .FillRectangle(brush, rct)
                        End Using
                    End If

                    '枠
                    Using pen As New Pen(Me.BarColor, 1)
                        .DrawRectangle(pen, rct.X, rct.Y, rct.Width, rct.Height)
                    End Using

                    Using brush As New SolidBrush(Me.BarColor)
                        Try
                            .TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit '新規追加
                            Dim f_size As Single
                            f_size = mm_to_pixel_x(CSng(If(CharSize = 0, 2.0, CharSize)))
                            ' Without a GraphicsUnit argument, the pixel-derived size is taken in
                            ' the Font's default unit of points.
                            Using fnt As New Font(Me.Font.Name, f_size, Me.Font.Style)
                                Using format_s As New StringFormat
                                    format_s.Alignment = StringAlignment.Center
                                    format_s.LineAlignment = StringAlignment.Center
                                    ' The first line is the display name looked up for TypeDataBar
                                    ' through EnumDisplayNameAttribute; the second line is the
                                    ' value.
                                    Dim draw_msg As String = _
                                                    EnumDisplayNameAttribute.GetDisplayName(GetType(clsLayoutField.enFieldBarcodeDataBarType), CInt(TypeDataBar)) _
                                                      & vbCrLf & _
                                                    msg
                                    .DrawString(draw_msg, fnt, brush, rct, format_s)
                                End Using
                            End Using
                        Catch ex As Exception
                        End Try
                    End Using
                End With
            End Using
        End Using

        Me.minternal_value = msg
        Return meta_file
    End Function

    '
    ' DataMatrix
    '
    Private Function get_barcode_image_emf_datamatrix(ByVal resolution As Boolean) As Metafile
        ' Uses the same framed-box rendering as the DataBar path, labelled with the fixed text
        ' Data Matrix above the value.
        Dim msg As String = Me.Value
        Using b_map As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(b_map)
                Dim hdc As IntPtr = g.GetHdc
                meta_file = New Imaging.Metafile(hdc, EmfType.EmfOnly)
                g.ReleaseHdc(hdc)
            End Using

            Using g As Graphics = Graphics.FromImage(meta_file)

                '最初に単位をピクセルに変更する
                With g
                    .ResetTransform()
                    .PageUnit = GraphicsUnit.Pixel
                    .ScaleTransform(CSng(Me.Zoom / 100), CSng(Me.Zoom / 100))

                    '原点
                    Dim source As PointF = New PointF(mm_to_pixel_x(0), mm_to_pixel_y(0))
                    If Not source.IsEmpty Then
                        Using brush As New SolidBrush(BackColor)
                            .FillRectangle(brush, 0, 0, 1, 1)
                        End Using
                    End If
                    .Clear(Me.BackColor)

                    Dim baseWidth As Single = mm_to_pixel_x(CSng(Me.BarWidth))
                    Dim baseHeight As Single = mm_to_pixel_y(CSng(BarHeight * 100.0 / Zoom))
                    Dim rct As New RectangleF(source, New SizeF(baseWidth, baseHeight))

                    'いったん背景を塗る
                    If BackColor <> Color.Transparent Then
                        Using brush As New SolidBrush(Me.BackColor)
                            .FillRectangle(brush, rct)
                        End Using
                    End If

                    '枠
                    Using pen As New Pen(Me.BarColor, 1)
                        .DrawRectangle(pen, rct.X, rct.Y, rct.Width, rct.Height)
                    End Using

                    Using brush As New SolidBrush(Me.BarColor)
                        Try
                            .TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit '新規追加
                            Dim f_size As Single
                            f_size = mm_to_pixel_x(CSng(If(CharSize = 0, 2.0, CharSize)))
                            Using fnt As New Font(Me.Font.Name, f_size, Me.Font.Style)
                                Using format_s As New StringFormat
                                    format_s.Alignment = StringAlignment.Center
                                    format_s.LineAlignment = StringAlignment.Center
                                    Dim draw_msg As String = _
                                                  "Data Matrix" _
                                                      & vbCrLf & _
                                                    msg
                                    .DrawString(draw_msg, fnt, brush, rct, format_s)
                                End Using
                            End Using
                        Catch ex As Exception
                        End Try
                    End Using
                End With
            End Using
        End Using

        Me.minternal_value = msg
        Return meta_file
    End Function


End Class
End Namespace 'Lunaで分ける
