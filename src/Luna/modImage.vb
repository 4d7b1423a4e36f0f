Imports System.Drawing.Imaging
Imports System.IO

Namespace Luna
''' <summary>
''' 画像の補助関数
''' </summary>
Public Module modImage

    ''' <summary>
    ''' バイト列から画像を作る(ストリームは画像と共に保持)
    ''' </summary>
    Public Function ImageFromByte(ByVal mem As Byte()) As Image
        If mem Is Nothing OrElse mem.Length = 0 Then Return Nothing
        Try
            ' The MemoryStream is not disposed here. GDI+ keeps reading from the stream for as
            ' long as the image is used, so it has to stay open with the image.
            Return Image.FromStream(New MemoryStream(mem))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 画像をバイト列にする(元の形式、できなければPNG)
    ''' </summary>
    Public Function ImageToByte(ByVal img As Image) As Byte()
        If img Is Nothing Then Return Nothing
        Using ms As New MemoryStream
            Try
                ' RawFormat keeps the format the image was decoded from. A bitmap created in
                ' memory reports MemoryBmp, which has no encoder, so Save throws and the PNG
                ' branch runs instead.
                img.Save(ms, img.RawFormat)
            Catch ex As Exception
                ' Drops any bytes the failed attempt left in the stream before the PNG is written.
                ms.SetLength(0)
                img.Save(ms, ImageFormat.Png)
            End Try
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>
    ''' ファイルから画像を読み込み、ファイルの内容を mem に残す
    ''' </summary>
    Public Function ImageFromFile(ByVal fn As String, ByRef mem As Byte()) As Image
        Try
            mem = File.ReadAllBytes(fn)
        Catch ex As Exception
            mem = Nothing
        End Try
        Dim img As Image = ImageFromByte(mem)
        ' mem and the result are either both set or both Nothing, so a caller never keeps bytes
        ' that did not decode, such as a missing file or a non-image file.
        If img Is Nothing Then mem = Nothing
        Return img
    End Function

    ''' <summary>
    ''' ファイルから画像を読み込む(ファイルはロックしない)
    ''' </summary>
    Public Function ImageFromFile(ByVal fn As String) As Image
        Dim mem As Byte() = Nothing
        Return ImageFromFile(fn, mem)
    End Function

    ''' <summary>
    ''' 画像の解像度から寸法(mm)を得る
    ''' </summary>
    ''' <param name="min_dpi">これより低い解像度はこの値とする</param>
    Public Function ImageSizeMM(ByVal img As Image, ByVal min_dpi As Single) As SizeF
        If img Is Nothing Then Return SizeF.Empty
        ' Resolutions below min_dpi are raised to it, including 0 from images without one. For
        ' example, 960×480 px at 72 dpi with min_dpi 96 gives 960×25.4/96 = 254 mm by 127 mm.
        Dim dx As Single = Math.Max(img.HorizontalResolution, min_dpi)
        Dim dy As Single = Math.Max(img.VerticalResolution, min_dpi)
        Return New SizeF(img.Width * 25.4F / dx, img.Height * 25.4F / dy)
    End Function

    ''' <summary>
    ''' 明度がしきい値(0～1)未満で透明でない画素を fore、その他を back にした画像
    ''' </summary>
    Public Function ImageToBw(ByVal img As Image, ByVal fore As Color, ByVal back As Color, ByVal threshold As Single) As Image
        ' Redrawing into 32bpp ARGB lets read_pixels return one Integer per pixel whatever the
        ' source format. This temporary copy is disposed below.
        Dim src As Bitmap = to_argb(img)
        Dim bmp As New Bitmap(src.Width, src.Height, PixelFormat.Format32bppArgb)
        copy_resolution(bmp, img)
        Dim px As Integer() = read_pixels(src)
        Dim f As Integer = fore.ToArgb, b As Integer = back.ToArgb
        For i As Integer = 0 To px.Length - 1
            ' Fully transparent pixels always take back. Mid-grey (128,128,128) has brightness
            ' 0.502, so with threshold 0.5 it becomes back.
            px(i) = If(is_dark(px(i), threshold), f, b)
        Next
        write_pixels(bmp, px)
        src.Dispose()
        Return bmp
    End Function

    ''' <summary>
    ''' 画像を周囲へずらして重ね、bold(mm)だけ太らせた画像を作る(縁取り用)
    ''' </summary>
    ''' <param name="siz">画像の寸法(mm)</param>
    ''' <param name="bold">太らせる幅(mm)</param>
    ''' <param name="stp">ずらす増分(画素)</param>
    ''' <param name="back">背景色(透過させる色)</param>
    Public Function ImageShift(ByVal img As Image, ByVal siz As SizeF, ByVal bold As Single, ByVal stp As Integer, ByVal back As Color) As Image
        ' bold is turned into pixels per axis through the image's pixels per millimetre. For
        ' example, 600 px over 50 mm with bold 1 mm gives bx = 12, and the canvas grows by bx on
        ' each side.
        Dim bx As Integer = CInt(bold * img.Width / siz.Width)
        Dim by As Integer = CInt(bold * img.Height / siz.Height)
        stp = Math.Max(stp, 1)
        Dim bmp As New Bitmap(img.Width + bx * 2, img.Height + by * 2, PixelFormat.Format32bppArgb)
        copy_resolution(bmp, img)
        Using g As Graphics = Graphics.FromImage(bmp), attr As New ImageAttributes
            ' The canvas starts in the back colour, and the colour key makes back-coloured pixels
            ' of img transparent. Each shifted copy therefore adds only its foreground and never
            ' paints over earlier copies.
            g.Clear(back)
            attr.SetColorKey(back, back)
            Dim rc As New Rectangle(0, 0, img.Width, img.Height)
            ' Offsets run -by, -by+stp, … up to by, so with by = 4 and stp = 3 they are -4, -1 and
            ' 2. Drawing at (bx+dx, by+dy) puts offset 0 in the middle of the enlarged canvas.
            For dy As Integer = -by To by Step stp
                ' The ellipse test is skipped when bx or by is 0, and then every offset on the
                ' other axis is drawn. With bx = by = 4, (4,0) is kept while (4,4) is dropped
                ' because 1 + 1 > 1.
                For dx As Integer = -bx To bx Step stp
                    ' 楕円の内側だけずらす
                    If bx > 0 AndAlso by > 0 AndAlso (dx / bx) ^ 2 + (dy / by) ^ 2 > 1 Then Continue For
                    rc.Location = New Point(bx + dx, by + dy)
                    g.DrawImage(img, rc, 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, attr)
                Next
            Next
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' 拡張子から画像形式を得る(該当なしはNothing)
    ''' </summary>
    Public Function ImageExtToFormat(ByVal fn As String) As ImageFormat
        ' fn must not be Nothing, since ToUpper is called on its extension. A name without an
        ' extension gives an empty string and so Nothing.
        Select Case Path.GetExtension(fn).ToUpper
            Case ".BMP"
                Return ImageFormat.Bmp
            Case ".TIF", ".TIFF"
                Return ImageFormat.Tiff
            Case ".JPG", ".JPEG"
                Return ImageFormat.Jpeg
            Case ".PNG"
                Return ImageFormat.Png
            Case ".GIF"
                Return ImageFormat.Gif
            Case ".EMF"
                Return ImageFormat.Emf
            Case ".WMF"
                Return ImageFormat.Wmf
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' 画像ファイル群を1つのマルチページTIFF(非圧縮)にまとめる
    ''' </summary>
    ''' <param name="bpp">1=白黒、その他=RGB</param>
    Public Function ImageTiffMultiPage(ByVal fn As String, ByVal files As List(Of String), ByVal bpp As Integer) As Boolean
        Dim pages As New List(Of Image)
        Try
            For Each f As String In files
                ' An unreadable file adds Nothing to pages. to_argb then fails on it inside
                ' tiff_write, and the exception turns into False.
                pages.Add(ImageFromFile(f))
            Next
            tiff_write(fn, pages, bpp = 1, 0.5F)
            Return True
        Catch ex As Exception
            Return False
        Finally
            For Each p As Image In pages
                If p IsNot Nothing Then p.Dispose()
            Next
        End Try
    End Function

    ''' <summary>
    ''' 明度がしきい値(0～1)未満を黒とする白黒(1bit)画像で保存
    ''' </summary>
    Public Sub ImageSaveBW(ByVal fn As String, ByVal fmt As ImageFormat, ByVal img As Image, ByVal threshold As Single, ByVal compression As EncoderValue)
        Dim src As Bitmap = to_argb(img)
        Dim w As Integer = src.Width, h As Integer = src.Height
        Dim px As Integer() = read_pixels(src)
        src.Dispose()
        Using bw As New Bitmap(w, h, PixelFormat.Format1bppIndexed)
            copy_resolution(bw, img)
            Dim bd As BitmapData = bw.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format1bppIndexed)
            ' One row buffer of Stride bytes, which GDI+ rounds up to a multiple of 4: 10 pixels
            ' need 2 bytes of bits, but Stride is 4.
            Dim line(bd.Stride - 1) As Byte
            For y As Integer = 0 To h - 1
                Array.Clear(line, 0, line.Length)
                ' Pixel x goes to byte x >> 3, most significant bit first, so x = 10 sets mask
                ' &H20 in byte 1. Cleared bits stay black.
                For x As Integer = 0 To w - 1
                    ' 既定のパレットは 0=黒 1=白
                    If Not is_dark(px(y * w + x), threshold) Then line(x >> 3) = line(x >> 3) Or CByte(&H80 >> (x And 7))
                Next
                Runtime.InteropServices.Marshal.Copy(line, 0, IntPtr.Add(bd.Scan0, y * bd.Stride), line.Length)
            Next
            bw.UnlockBits(bd)
            If fmt.Guid = ImageFormat.Tiff.Guid Then
                Dim codec As ImageCodecInfo = Array.Find(ImageCodecInfo.GetImageEncoders, Function(c) c.FormatID = ImageFormat.Tiff.Guid)
                Using ep As New EncoderParameters(1)
                    ep.Param(0) = New EncoderParameter(Encoder.Compression, CLng(compression))
                    ' On this fallback the 1-bit image is written uncompressed, whatever
                    ' compression says. Its pure black and white pixels fall on opposite sides of
                    ' 0.5, so they come out unchanged.
                    Try
                        bw.Save(fn, codec, ep)
                    Catch ex As NotImplementedException
                        ' 1bitのTIFFを書けないGDI+(libgdiplus)では自前で書く
                        tiff_write(fn, New List(Of Image) From {bw}, True, 0.5F)
                    End Try
                End Using
            Else
                bw.Save(fn, fmt)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' 非圧縮のTIFFを書く(1ページ1ストリップ、白黒は1bit BlackIsZero、その他は24bit RGB)
    ''' </summary>
    Private Sub tiff_write(ByVal fn As String, ByVal pages As List(Of Image), ByVal bw As Boolean, ByVal threshold As Single)
        Using fs As New FileStream(fn, FileMode.Create), w As New BinaryWriter(fs)
            w.Write(New Byte() {&H49, &H49, 42, 0})
            ' Placeholder for the first IFD offset at position 4. link points here until the first
            ' page's IFD position is known.
            w.Write(0)
            Dim link As Long = 4    '次のIFDの位置を書く場所
            For Each img As Image In pages
                Dim src As Bitmap = to_argb(img)
                Dim wd As Integer = src.Width, ht As Integer = src.Height
                Dim px As Integer() = read_pixels(src)
                src.Dispose()
                ' Bytes per row: 1-bit packs 8 pixels per byte, rounded up (10 pixels give 2
                ' bytes), and RGB takes 3 bytes per pixel, with no further row padding.
                Dim stride As Integer = If(bw, (wd + 7) \ 8, wd * 3)
                Dim data(stride * ht - 1) As Byte
                For y As Integer = 0 To ht - 1
                    For x As Integer = 0 To wd - 1
                        Dim c As Integer = px(y * wd + x)
                        If bw Then
                            If Not is_dark(c, threshold) Then data(y * stride + (x >> 3)) = data(y * stride + (x >> 3)) Or CByte(&H80 >> (x And 7))
                        Else
                            data(y * stride + x * 3) = CByte((c >> 16) And &HFF)
                            data(y * stride + x * 3 + 1) = CByte((c >> 8) And &HFF)
                            data(y * stride + x * 3 + 2) = CByte(c And &HFF)
                        End If
                    Next
                Next
                Dim pos As Long = fs.Position
                w.Write(data)
                ' BitsPerSample(8,8,8) と解像度(有理数)
                Dim extra As Long = fs.Position
                ' After the strip: three SHORT values of 8 at extra, XResolution at extra + 6 and
                ' YResolution at extra + 14, each as numerator dpi over denominator 1. 1-bit pages
                ' use only the resolutions.
                w.Write(CShort(8)) : w.Write(CShort(8)) : w.Write(CShort(8))
                Dim dpi As Integer = CInt(If(img.HorizontalResolution > 0, img.HorizontalResolution, 96))
                w.Write(dpi) : w.Write(1) : w.Write(dpi) : w.Write(1)
                Dim ifd As Long = fs.Position
                ' Points the previous next-IFD field (for the first page, the header's at 4) at
                ' this IFD, then returns to the end to write it. Offsets are stored as 32-bit
                ' Integers.
                fs.Position = link : w.Write(CInt(ifd)) : fs.Position = ifd
                ' Each entry is tag, type (3 SHORT, 4 LONG, 5 RATIONAL), count, then value or
                ' offset, in ascending tag order. They cover no compression, Photometric 1
                ' (BlackIsZero) or 2 (RGB), one strip of ht rows at pos, and ResolutionUnit 2
                ' (inch).
                Dim tags As Integer()() = {
                    New Integer() {256, 4, 1, wd}, New Integer() {257, 4, 1, ht},
                    New Integer() {258, 3, If(bw, 1, 3), If(bw, 1, CInt(extra))},
                    New Integer() {259, 3, 1, 1}, New Integer() {262, 3, 1, If(bw, 1, 2)},
                    New Integer() {273, 4, 1, CInt(pos)}, New Integer() {277, 3, 1, If(bw, 1, 3)},
                    New Integer() {278, 4, 1, ht}, New Integer() {279, 4, 1, data.Length},
                    New Integer() {282, 5, 1, CInt(extra + 6)}, New Integer() {283, 5, 1, CInt(extra + 14)},
                    New Integer() {296, 3, 1, 2}}
                w.Write(CShort(tags.Length))
                For Each t As Integer() In tags
                    w.Write(CShort(t(0))) : w.Write(CShort(t(1))) : w.Write(t(2))
                    ' A single SHORT fills the first two bytes of the 4-byte value field, followed
                    ' by two zero bytes, so every entry stays 12 bytes long.
                    If t(1) = 3 AndAlso t(2) = 1 Then
                        w.Write(CShort(t(3))) : w.Write(CShort(0))
                    Else
                        w.Write(t(3))
                    End If
                Next
                ' Remembers this IFD's next-IFD field; the 0 written there ends the chain unless a
                ' later page patches it.
                link = fs.Position
                w.Write(0)
            Next
        End Using
    End Sub

    Private Sub copy_resolution(ByVal dst As Bitmap, ByVal src As Image)
        If src.HorizontalResolution > 0 AndAlso src.VerticalResolution > 0 Then dst.SetResolution(src.HorizontalResolution, src.VerticalResolution)
    End Sub

    Private Function to_argb(ByVal img As Image) As Bitmap
        Dim bmp As New Bitmap(img.Width, img.Height, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            ' Giving width and height copies pixel for pixel, whereas DrawImage without a size
            ' would scale by the source DPI. The caller disposes the result.
            g.DrawImage(img, 0, 0, img.Width, img.Height)
        End Using
        Return bmp
    End Function

    Private Function read_pixels(ByVal bmp As Bitmap) As Integer()
        Dim px(bmp.Width * bmp.Height - 1) As Integer
        Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        For y As Integer = 0 To bmp.Height - 1
            ' Copies row by row through Stride, so pixel (x, y) lands at y·Width + x. Each 32bpp
            ' ARGB pixel read as an Integer equals its Color.ToArgb value.
            Runtime.InteropServices.Marshal.Copy(IntPtr.Add(bd.Scan0, y * bd.Stride), px, y * bmp.Width, bmp.Width)
        Next
        bmp.UnlockBits(bd)
        Return px
    End Function

    Private Sub write_pixels(ByVal bmp As Bitmap, ByVal px As Integer())
        Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        For y As Integer = 0 To bmp.Height - 1
            Runtime.InteropServices.Marshal.Copy(px, y * bmp.Width, IntPtr.Add(bd.Scan0, y * bd.Stride), bmp.Width)
        Next
        bmp.UnlockBits(bd)
    End Sub

    ''' <summary>
    ''' 透明でなく、明度(0～1)がしきい値未満
    ''' </summary>
    Private Function is_dark(ByVal argb As Integer, ByVal threshold As Single) As Boolean
        Dim c As Color = Color.FromArgb(argb)
        If c.A = 0 Then Return False
        ' Brightness weights red, green and blue as 0.299, 0.587 and 0.114. Pure red gives 0.299,
        ' dark at threshold 0.5, while pure green gives 0.587 and is not dark.
        Return (c.R * 0.299F + c.G * 0.587F + c.B * 0.114F) / 255.0F < threshold
    End Function

End Module
End Namespace
