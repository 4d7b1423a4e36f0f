Namespace Luna
''' <summary>
''' フォントの一覧・存在確認・文字列変換と GDI 用の LOGFONT
''' </summary>
Public Class clsFont

    ''' <summary>
    ''' GDI の LOGFONTW (92 バイト)。CreateFontIndirect に渡す
    ''' </summary>
    <Serializable, Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Public Structure LOGFONT
        ''' <summary>
        ''' Sequential layout marshals the fields in declaration order, so the order and types must
        ''' match the native structure; moving or resizing any field shifts every field after it.
        ''' </summary>
        Public lfHeight As Integer
        Public lfWidth As Integer
        Public lfEscapement As Integer
        Public lfOrientation As Integer
        Public lfWeight As Integer
        Public lfItalic As Byte
        Public lfUnderline As Byte
        Public lfStrikeOut As Byte
        Public lfCharSet As Byte
        Public lfOutPrecision As Byte
        Public lfClipPrecision As Byte
        Public lfQuality As Byte
        Public lfPitchAndFamily As Byte
        ''' <summary>
        ''' Marshalled as a fixed 32-character buffer, so a longer face name is truncated to fit.
        ''' </summary>
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=32)>
        Public lfFaceName As String
    End Structure

    ''' <summary>
    ''' フォント一覧の項目。ToString はフォント名
    ''' </summary>
    Public Class clsFontInfo
        Public ReadOnly Property Name As String
        Public ReadOnly Property IsOpenType As Boolean
        Public ReadOnly Property IsTrueType As Boolean

        ''' <summary>
        ''' hdc があればフォントのテーブルで種別を調べる ('CFF ' か 'DSIG' があれば OpenType、'glyf' があれば TrueType)。
        ''' 調べられないときは TrueType とする (InstalledFontCollection はアウトラインフォントだけを返す)
        ''' </summary>
        Public Sub New(ByVal font_name As String, ByVal hdc As IntPtr)
            Name = font_name
            ' Set before the DC check, so without a DC the font counts as TrueType and not
            ' OpenType.
            IsTrueType = True
            If hdc = IntPtr.Zero Then Return
            ' Only the charset and face name are set, and every other field stays zero, so a
            ' height of zero leaves GDI to pick its default size.
            Dim lf As New LOGFONT
            lf.lfCharSet = FontCharSet.DEFAULT
            lf.lfFaceName = font_name
            Dim hfont As IntPtr = GDI.CreateFontIndirect(lf)
            ' GetFontData reads from the font currently selected into the DC, so the font is
            ' selected first, and the previous object is restored before the font is deleted.
            Dim hold As IntPtr = GDI.SelectObject(hdc, hfont)
            IsOpenType = has_table(hdc, "CFF ") OrElse has_table(hdc, "DSIG")
            ' Overwrites the default, so a font without a glyf table is reported as not TrueType.
            IsTrueType = has_table(hdc, "glyf")
            GDI.SelectObject(hdc, hold)
            GDI.DeleteObject(hfont)
        End Sub

        Private Shared Function has_table(ByVal hdc As IntPtr, ByVal tag As String) As Boolean
            ' The tag must be exactly four ASCII bytes, including the trailing space in 'CFF '; on
            ' a little-endian machine they form the value GetFontData expects. A null buffer with
            ' size 0 asks only for the table's size, and the all-ones error value means the table
            ' is absent.
            Return GDI.GetFontData(hdc, BitConverter.ToUInt32(Text.Encoding.ASCII.GetBytes(tag), 0), 0, Nothing, 0) <> UInteger.MaxValue
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Shared Function GetFontList() As List(Of clsFontInfo)
        Dim list As New List(Of clsFontInfo)
        Dim hdc As IntPtr = IntPtr.Zero
        Try
            ' If creating the DC fails, hdc stays zero and no font is inspected.
            hdc = GDI.CreateCompatibleDC(IntPtr.Zero)
        Catch ex As Exception
        End Try
        Using ifc As New Drawing.Text.InstalledFontCollection
            For Each ff As FontFamily In ifc.Families
                Try
                    list.Add(New clsFontInfo(ff.Name, hdc))
                Catch ex As Exception
                    ' GDI からフォントのテーブルを読めない環境では種別を調べない
                    GDI.DeleteDC(hdc)
                    hdc = IntPtr.Zero
                    list.Add(New clsFontInfo(ff.Name, hdc))
                End Try
            Next
        End Using
        ' Skipped when the DC was never created or was already deleted in the loop.
        If hdc <> IntPtr.Zero Then GDI.DeleteDC(hdc)
        Return list
    End Function

    Public Shared Function ExistFontName(ByVal font_name As String) As Boolean
        Using ifc As New Drawing.Text.InstalledFontCollection
            ' Font names are compared case-insensitively.
            Return ifc.Families.Any(Function(ff) String.Compare(ff.Name, font_name, True) = 0)
        End Using
    End Function

    ''' <summary>型の TypeConverter で文字列にする (カルチャに依存しない形式)</summary>
    Public Shared Function ConvertToString(Of T)(ByVal value As T) As String
        ' The invariant culture keeps the stored text the same on any locale, and
        ' ConvertFromString reads it back.
        Return ComponentModel.TypeDescriptor.GetConverter(GetType(T)).ConvertToInvariantString(value)
    End Function

    Public Shared Function ConvertFromString(Of T)(ByVal text As String) As T
        Return CType(ComponentModel.TypeDescriptor.GetConverter(GetType(T)).ConvertFromInvariantString(text), T)
    End Function

End Class
End Namespace
