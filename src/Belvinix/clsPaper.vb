' Defines paper sizes and the unit conversions that printing needs. clsPaper builds, at first use,
' one clsPaperInfo per enSize member, taking the width and height in millimetres from the "(WxH)"
' text of each member's display name, and answers size and index lookups from that list.
' clsPaperInfo keeps a size code, a user size and an orientation, and its Code setter reads
' standard sizes back from clsPaper. clsPrinter lists installed printers, reads a printer's paper
' sizes, and converts between millimetres, hundredths of an inch and pixels at a given dpi.
Imports System
Imports System.Collections.Generic
Imports C1.Win.C1FlexGrid
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Reflection

Namespace Luna
''' <summary>
''' 用紙情報定義
''' </summary>
''' <remarks></remarks>
Public Class clsPaper

    ''' <summary>用紙ID</summary>
    <System.ComponentModel.TypeConverterAttribute(GetType(EnumDisplayNameConverter))> _
    Public Enum enSize

        ''' <summary>
        ''' Enum.GetNames returns members in value order, so User (0) becomes the first table entry,
        ''' followed by A3 (8), A4 (9) and so on, with A2 (66) after B5 (13).
        ''' </summary>
        <EnumDisplayName("カスタム指定")> User = 0
        <EnumDisplayName("A2(420x594)")> A2 = 66
        <EnumDisplayName("A3(297x420)")> A3 = 8
        <EnumDisplayName("A4(210x297)")> A4 = 9
        <EnumDisplayName("A5(148x210)")> A5 = 11
        <EnumDisplayName("A6(105x148)")> A6 = 70
        <EnumDisplayName("B4(257x364)")> B4 = 12
        <EnumDisplayName("B5(182x257)")> B5 = 13
        <EnumDisplayName("B6(128x182)")> B6 = 88
        <EnumDisplayName("A列本判(625x880)")> ARH = 1050
        <EnumDisplayName("B列本判(765x1085)")> BRH = 1060

        ''' <summary>
        ''' Only the text between the parentheses of each display name sets the size, so changing
        ''' that text changes the stored millimetres.
        ''' </summary>
        <EnumDisplayName("新聞(564x813)")> SSHINBUN = 1101
        ''' <summary>
        ''' アートポスト判(591x758)
        ''' </summary>
        ''' <remarks></remarks>
        <EnumDisplayName("アートポスト判(591x758)")> SART = 1102
        ''' <summary>
        ''' 菊判(636x939)
        ''' </summary>
        ''' <remarks></remarks>
        <EnumDisplayName("菊判(636x939)")> SKIKU = 1103
        ''' <summary>
        ''' 四六判(788x1091)
        ''' </summary>
        ''' <remarks></remarks>
        <EnumDisplayName("四六判(788x1091)")> S46 = 1104
        ''' <summary>
        ''' L判(800x1100)
        ''' </summary>
        ''' <remarks></remarks>
        <EnumDisplayName("L判(800x1100)")> SL = 1105
        ''' <summary>
        ''' クラフト判(900x1200)
        ''' </summary>
        ''' <remarks></remarks>
        <EnumDisplayName("クラフト判(900x1200)")> SCRAFT = 1106


    End Enum

    ''' <summary>用紙方向</summary>
    <System.ComponentModel.TypeConverterAttribute(GetType(EnumDisplayNameConverter))> _
    Public Enum enDirection
        ''' <summary>
        ''' Vertical is 0, so a new clsPaperInfo is portrait unless Direction is set.
        ''' </summary>
        <EnumDisplayName("縦")> Vertical
        <EnumDisplayName("横")> Horizontal
    End Enum

    ''' <summary>
    ''' Filled once by the shared constructor; later lookups only read it, though Items lets callers
    ''' change the entries.
    ''' </summary>
    Private Shared msize_table As New List(Of clsPaperInfo)

    Shared Sub New()
        'enSizeの内容からテーブルを構成する
        For Each itm As String In System.Enum.GetNames(GetType(enSize))
            Dim sid As enSize = System.Enum.Parse(GetType(enSize), itm)
            Dim fld As FieldInfo = GetType(enSize).GetField(itm)
            Dim calt As Attribute = Attribute.GetCustomAttribute(fld, GetType(EnumDisplayNameAttribute))
            Dim attr As EnumDisplayNameAttribute = TryCast(calt, EnumDisplayNameAttribute)
            Dim tstr As String = If(attr Is Nothing, "", attr.GetName)
            ' 328 by 453 is kept whenever the name has no "(...)" part, as with User, or when
            ' parsing fails.
            Dim sz As New SizeF(328, 453)
            Dim p1 As Integer = tstr.IndexOf("(")
            If p1 >= 0 Then
                ' The closing parenthesis is searched for only after the opening one.
                Dim p2 As Integer = tstr.IndexOf(")", p1)
                If p2 > p1 Then
                    '(xxxx) -> xxxx
                    Dim str As String = tstr.Substring(p1 + 1, p2 - p1 - 1)
                    ' xxx x xxx
                    Dim sp() As String = str.Split("x"c)
                    ' For "A4(210x297)", p1 is 2 and p2 is 10, so the text is "210x297" and it
                    ' splits into 210 and 297; parsing follows the current culture.
                    Try
                        sz.Width = Single.Parse(sp(0).Trim)
                        ' A missing second part throws here after Width is already set, so the
                        ' entry keeps the parsed width with the default height of 453.
                        sz.Height = Single.Parse(sp(1).Trim)
                    Catch ex As Exception
                    End Try
                End If
            End If

            ' The stored name is the whole display text, dimensions included.
            msize_table.Add(New clsPaperInfo(attr.GetName, sid, sz))
        Next
    End Sub

    ''' <summary>
    ''' 用紙IDから寸法[mm]を得る.用紙方向は縦
    ''' </summary>
    ''' <param name="scode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSize(ByVal scode As enSize) As SizeF
        ' This is a linear search that returns RawSize; a code missing from the table falls back
        ' to entry 0, the User entry, whose size is 328 by 453 unless a caller changed it through
        ' Items.
        For Each si As clsPaperInfo In msize_table
            If si.Code = scode Then
                Return si.RawSize
            End If
        Next
        Return msize_table(0).RawSize
    End Function
    ''' <summary>
    ''' 用紙テーブルのリスト上の位置を返す
    ''' </summary>
    ''' <param name="scode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetIndex(ByVal scode As enSize) As Integer
        ' Gives -1 when absent; otherwise an index into the Items list.
        Dim ret As Integer = -1
        Dim cnt As Integer = 0
        For Each si As clsPaperInfo In msize_table
            If si.Code = scode Then
                ret = cnt : Exit For
            End If
            cnt += 1
        Next
        Return ret
    End Function

    ''' <summary>
    ''' This returns the shared list itself, so edits made through it change what GetSize and
    ''' GetIndex see.
    ''' </summary>
    Public Shared Function Items() As List(Of clsPaperInfo)
        Return msize_table
    End Function

End Class

''' <summary>
''' 用紙定義
''' </summary>
''' <remarks></remarks>
Public Class clsPaperInfo

    ''' <summary>用紙名称</summary>
    Private mname As String

    ''' <summary>
    ''' With this constructor the code is User (0) and both sizes are zero; Name has no setter and
    ''' is XmlIgnore, so it stays "" after deserialization.
    ''' </summary>
    Public Sub New()
        mname = ""
    End Sub

    Public Sub New(ByVal name As String, ByVal code As clsPaper.enSize, ByVal siz As SizeF)
        mname = name
        mcode = code
        msize = siz
        ' The user size starts equal to the standard size and changes only through Width and
        ' Height.
        muser_size = siz
    End Sub

    ''' <summary>
    ''' 用紙名称
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("用紙")> _
    <XmlIgnore()> _
    Public ReadOnly Property Name() As String
        Get
            Return mname
        End Get
    End Property

    ''' <summary>用紙ID</summary>
    Private mcode As clsPaper.enSize

    ''' <summary>
    ''' 用紙ID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("用紙")> _
    Public Property Code() As clsPaper.enSize
        Get
            Return mcode
        End Get
        Set(ByVal Value As clsPaper.enSize)
            ' A standard code refreshes msize from the clsPaper table; setting User keeps msize as
            ' it was and switches RawSize over to muser_size.
            mcode = Value
            If mcode <> clsPaper.enSize.User Then
                msize = clsPaper.GetSize(mcode)
            End If
        End Set
    End Property

    ''' <summary>用紙サイズ</summary>
    Private msize As SizeF
    ''' <summary>
    ''' Width and Height read and write this field whatever Code is, while RawSize uses it only for
    ''' User.
    ''' </summary>
    Private muser_size As SizeF
    Private mdirection As clsPaper.enDirection

    ''' <summary>
    ''' The orientation affects only Size, not RawSize or SizeByInchi.
    ''' </summary>
    <Category("用紙")> _
    Public Property Direction() As clsPaper.enDirection
        Get
            Return mdirection
        End Get
        Set(ByVal Value As clsPaper.enDirection)
            mdirection = Value
        End Set
    End Property

    ''' <summary>
    ''' X(横幅)方向
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("用紙")> _
    Public Property Width() As Single
        Get
            ' Rounded to one decimal for display, so 210.04 reads as 210.
            Return Math.Round(muser_size.Width, 1)
        End Get
        Set(ByVal Value As Single)
            muser_size.Width = Value
        End Set
    End Property

    ''' <summary>
    ''' Y(縦長さ)方向
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("用紙")> _
    Public Property Height() As Single
        Get
            Return Math.Round(muser_size.Height, 1)
        End Get
        Set(ByVal Value As Single)
            ' Setting this changes the paper only while Code is User.
            muser_size.Height = Value
        End Set
    End Property

    ''' <summary>
    ''' 用紙の寸法
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Size() As SizeF
        Dim sz As SizeF = RawSize()

        ' Only Horizontal sends the pair to clsShared.Swap; Vertical returns RawSize unchanged.
        If mdirection = clsPaper.enDirection.Horizontal Then
            clsShared.Swap(sz.Width, sz.Height)
        End If
        Return sz
    End Function
    ''' <summary>
    ''' 用紙の寸法(user=userで設定寸法,その他は規定値)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RawSize() As SizeF
        ' User gives the editable size; every other code gives the table size set through Code.
        If mcode = clsPaper.enSize.User Then
            Return muser_size
        Else
            Return msize
        End If
    End Function

    ''' <summary>
    ''' 寸法[Inchi]指定
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("用紙")> _
    Public Function SizeByInchi() As System.Drawing.Size
        ' The result is in hundredths of an inch, ignoring orientation: 210 by 297 mm gives 826.77
        ' and 1169.29, which are stored as 827 and 1169.
        Dim r As New System.Drawing.Size
        Dim sz = RawSize()
        r.Width = sz.Width * 100 / 25.4
        r.Height = sz.Height * 100 / 25.4
        Return r
    End Function

End Class

''' <summary>
''' プリンター情報
''' </summary>
''' <remarks></remarks>
Public Class clsPrinter

    ''' <summary>
    ''' Filled once when the class is first used, so printers installed later do not appear until
    ''' the process restarts.
    ''' </summary>
    Private Shared printer_names As New List(Of String)

    Shared Sub New()
        For Each nm As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            printer_names.Add(nm)
        Next
    End Sub

    ''' <summary>
    ''' プリンタドライバ名
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPrinterNames() As String()
        If printer_names IsNot Nothing Then
            Return printer_names.ToArray
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function Contains(ByVal nm As String) As Boolean
        ' The match is an exact, case-sensitive string comparison against the installed names.
        Return printer_names.Contains(nm)
    End Function

    ''' <summary>
    ''' 用紙の選択
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPaperSize(ByVal nm As String) As List(Of PaperSize)
        Dim ret As New List(Of PaperSize)
        ' The PrintDocument exists only to point PrinterSettings at the named printer and read its
        ' paper sizes.
        Using pdc As New PrintDocument
            With pdc
                .PrinterSettings.PrinterName = nm
                For Each ps As PaperSize In pdc.PrinterSettings.PaperSizes
                    ret.Add(ps)
                Next
            End With
        End Using
        Return ret
    End Function

    ''' <summary>inch -> ミリ</summary>
    ''' <param name="inch">INCH[1/100inch]</param>
    ''' <returns>ミリ[mm]</returns>
    ''' <remarks></remarks>
    Public Shared Function InchToMm(ByVal inch As Integer) As Single
        ' Takes hundredths of an inch, so 827 gives 210.06 mm.
        Return CType(inch * 25.4 / 100, Single)
    End Function

    Public Shared Function InchToMm(ByVal inchx As Integer, ByVal inchy As Integer) As SizeF
        Dim ret As SizeF

        ret = New SizeF(InchToMm(inchx), InchToMm(inchy))

        Return ret
    End Function

    Public Shared Function InchToMm(ByVal rect As RectangleF) As RectangleF
        Dim ret As RectangleF
        ' Truncate drops the fractions before converting, so an X of 10.9 becomes 10 and then 2.54
        ' mm.
        Dim tmp As Rectangle = Rectangle.Truncate(rect)
        ret = New RectangleF(InchToMm(tmp.X), InchToMm(tmp.Y), InchToMm(tmp.Width), InchToMm(tmp.Height))

        Return ret
    End Function

    ''' <summary>
    ''' CInt rounds to the nearest whole number, using banker's rounding on exact halves, so 210 mm
    ''' gives 826.77 and then 827.
    ''' </summary>
    Public Shared Function MmToInch(ByVal mm As Single) As Integer
        '25.4mm ->1inch==100
        Return CInt(mm / 25.4 * 100)
    End Function

    Public Shared Function InchToPixel(ByVal dpi As Single, ByVal inch As Single) As Integer
        Dim ret As Integer = 0

        ' The inch value is in hundredths, so 827 at 600 dpi gives 4962 pixels.
        ret = CInt(inch * dpi / 100)

        Return ret
    End Function

    Public Shared Function InchToPixel(ByVal dpi As SizeF, ByVal rct As RectangleF) As Rectangle
        Dim ret As New Rectangle

        ' Each edge is converted and rounded on its own, so X plus Width can differ by a pixel
        ' from converting the right edge directly.
        ret.X = InchToPixel(dpi.Width, rct.Left)
        ret.Y = InchToPixel(dpi.Height, rct.Top)
        ret.Width = InchToPixel(dpi.Width, rct.Width)
        ret.Height = InchToPixel(dpi.Height, rct.Height)

        Return ret
    End Function

    Public Shared Function PixelToInch(ByVal dpi As Single, ByVal pixel As Integer) As Integer
        Dim ret As Integer = 0

        ' This is the inverse of InchToPixel: 4962 pixels at 600 dpi gives 827; a dpi of 0 fails
        ' in CInt.
        ret = CInt(pixel * 100 / dpi)

        Return ret
    End Function

    Public Shared Function PixelToInch(ByVal dpi As SizeF, ByVal rct As Rectangle) As Rectangle
        Dim ret As New Rectangle

        ' Horizontal values use dpi.Width and vertical ones use dpi.Height, so devices with
        ' different X and Y resolutions convert correctly.
        ret.X = PixelToInch(dpi.Width, rct.Left)
        ret.Y = PixelToInch(dpi.Height, rct.Top)
        ret.Width = PixelToInch(dpi.Width, rct.Width)
        ret.Height = PixelToInch(dpi.Height, rct.Height)

        Return ret
    End Function

    Public Shared Function MmToPixel(ByVal dpi As Single, ByVal v As Single) As Integer
        ' 210 mm at 300 dpi gives 2480.3, which rounds to 2480 pixels.
        Return CInt((v * dpi / 25.4))
    End Function

    Public Shared Function MmToPixel(ByVal dpi As SizeF, ByVal rct As RectangleF) As Rectangle
        Dim ret As New Rectangle

        ' As with the other rectangle overloads, each field is rounded independently.
        ret.X = MmToPixel(dpi.Width, rct.Left)
        ret.Y = MmToPixel(dpi.Height, rct.Top)
        ret.Width = MmToPixel(dpi.Width, rct.Width)
        ret.Height = MmToPixel(dpi.Height, rct.Height)

        Return ret
    End Function

    Public Shared Function MmToPixel(ByVal dpi As SizeF, ByVal siz As SizeF) As Size
        Dim ret As Size

        ' Each axis uses its own dpi component, so the result does not change with the orientation
        ' of the input.
        ret.Width = MmToPixel(dpi.Width, siz.Width)
        ret.Height = MmToPixel(dpi.Height, siz.Height)

        Return ret
    End Function

    Public Shared Function MmToPixel(ByVal dpi As SizeF, ByVal pt As PointF) As Point
        Dim ret As New Point

        ret.X = MmToPixel(dpi.Width, pt.X)
        ret.Y = MmToPixel(dpi.Height, pt.Y)

        Return ret
    End Function
End Class
End Namespace
