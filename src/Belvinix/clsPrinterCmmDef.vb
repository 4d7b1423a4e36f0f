' Loads one printer's definition from a binary definition file next to the executable and answers
' layout questions from it: field index codes, print head selection, conversion between dots and
' tenths of a millimetre, character magnification sizes and barcode widths. The constructor calls
' ReadPrtDef, which walks the file's header, character and barcode records, keeps the entry whose
' PrtNameE matches the requested name, and turns each special magnification text into a row of the
' char_def_mag table. The lookups and conversions read PrtDef, PrtDefChar, PrtDefBar and that
' table, so they depend on ReadPrtDef having run. When no entry matches, defaults such as 200 dpi
' are installed and GetLastError returns the message. Shared helpers list the printer names in the
' same file, set default head counts from a printer name and cache the parallel ports reported by
' WMI.
Namespace Luna
Public Class clsPrinterCmmDef
    ''' <summary>
    ''' File name only; ReadPrtDef and ReadPrtDefNames combine it with the application directory, so
    ''' the file must sit beside the executable.
    ''' </summary>
    Private Const PRTDEF_NAME As String = "CmmPrinter.JPP"

    '-----------------------------------------------------------------------------
    ' WP300    Printer Definition

#Region "Printer Definition Structure"

#Region "Printer Definition Values"

    Public Enum enColorNumber
        FLD_COLOR_NULL = -1
        FLD_COLOR_0 = 0
        FLD_COLOR_1 = 1
        FLD_COLOR_2 = 2                  'GP-2000
        FLD_COLOR_3 = 3
    End Enum

    ''' <summary>
    ''' ColorToHead treats FLD_FACE_0 as the front face and any other value as the back face.
    ''' </summary>
    Public Enum enFaceNumber
        FLD_FACE_0 = 0
        FLD_FACE_1 = 1
    End Enum

    'Print Type
    Public Enum enPrtDefTypeId As Short
        ''' <summary>
        ''' INVALID is set by stPrtDef.Initialize and by the fallback path of ReadPrtDef, so callers
        ''' can test PrtTypeId to detect a failed load.
        ''' </summary>
        PRTDEF_ID_INVALID = -1
        PRTDEF_ID_BLP777 = 7
        PRTDEF_ID_JP707 = 20
        PRTDEF_ID_WP300 = 21
        PRTDEF_ID_JP300 = 22
    End Enum

    Public Enum enPrtDefBarcodeCdType As Short
        PRTDEF_CD_NO = 0
        PRTDEF_CD_JAN = 1
        PRTDEF_CD_ITF = 2
        PRTDEF_CD_C39 = 3
        PRTDEF_CD_M10W3 = 4
        PRTDEF_CD_M10W2S = 5
        PRTDEF_CD_C128 = 6
    End Enum

    ''' <summary>
    ''' Chosen by PrtFieldNoType and consumed by GetFieldIndex to decide how a field number is
    ''' rendered as a two-character code.
    ''' </summary>
    Public Enum enPrtDefFiendNo As Short
        PRTDEF_FNO_10 = 0
        PRTDEF_FNO_16A = 1
        PRTDEF_FNO_16 = 2
    End Enum

    ''' <summary>
    ''' The values set one bit per head: 0x0100 has one bit, 0x0300 has two, and 0x0303 has two bits
    ''' in each byte. Both-sided entries add bits in the low byte on top of the high-byte pattern.
    ''' </summary>
    Public Enum enPrtDefHeadType As Short
        PRDEF_HEAD_DEFAULT = 0               '自由                               0x0000
        PRDEF_HEAD_1 = &H100S                   '単面１ヘッド  =256                0x0100
        PRDEF_HEAD_2 = &H300S                   '単面２ヘッド  =768                0x0300
        PRDEF_HEAD_1_1 = &H1S + &H100S           '両面１-１ヘッド      =257        0x0101
        PRDEF_HEAD_2_1 = &H300S + &H1S           '両面２-１ヘッド      =769        0x0301
        PRDEF_HEAD_2_2 = &H300S + &H2S + &H1S    '両面２-２ヘッド      =771        0x0303
        PRDEF_HEAD_3_1 = &H700S + &H1S           '両面３-１ヘッド      =1793       0x0701
        PRDEF_HEAD_4 = &HF00S                   '三面4ヘッド          =3840       0x0F00
    End Enum

    ''' <summary>
    ''' Members are indices into PrtDef.PrtOption1 through PrtOption1(index). IMG = 8 leaves index 7
    ''' unused, so IMGX is 9 and ELIMIT is 15, all within the 0–31 array.
    ''' </summary>
    Public Enum enPrtDefOption1
        PRTDEF_OPT_BOX
        PRTDEF_OPT_G16
        PRTDEF_OPT_G24
        PRTDEF_OPT_REV
        PRTDEF_OPT_COPY
        PRTDEF_OPT_NUM
        PRTDEF_OPT_IMGEXT
        PRTDEF_OPT_IMG = 8
        PRTDEF_OPT_IMGX
        PRTDEF_OPT_IMGY
        PRTDEF_OPT_PDF
        PRTDEF_OPT_QR
        PRTDEF_OPT_PRTCNT
        PRTDEF_OPT_IMGJP
        PRTDEF_OPT_ELIMIT
    End Enum

#End Region

    ''' <summary>
    ''' Header record of one printer entry. FileGet reads it field by field in declaration order, so
    ''' reordering or retyping members changes how the file is read. It is followed in the file by
    ''' PrtCharCount character records and PrtBarCount barcode records.
    ''' </summary>
    Private Structure stPrtDef
        Public Version                   As Short
        Public PrtName                   As String    'プリンター名称（システム)     20byte
        Public PrtTypeId                 As enPrtDefTypeId         'プリンター機種ＩＤ
        Public PrtDpi                    As Short                   'プリンター解像度
        Public PrtDpi2                   As Short                   '２Ｎ印用プリンター解像度
        Public PrtPaperWidth             As Short                   '用紙幅(0.1mm)
        Public PrtPaperHeight            As Short                   '用紙高さ(0.1mm)
        ''' <summary>
        ''' VBFixedArray takes the upper bound, so each area array has three elements. PrtArea uses
        ''' index 0 as the origin and index 1 as the extent.
        ''' </summary>
        <VBFixedArray(2)> Public PrtAreaX() As Short                '印字領域(dot)
        <VBFixedArray(2)> Public PrtAreaY() As Short                '印字領域(dot)
        '--------------------------------------------------------------
        Public PrtVersion                As String    'Version                  10 byte
        Public PrtRemark                 As String    '先頭文字定義             2 byte
        '--------------------------------------------------------------
        Public PrtFieldMax               As Short                   '最大フィールド数
        Public PrtFlagCenter             As Byte                    'Center Flag
        Public PrtFlagResv               As Byte                    'Resv
        Public PrtFieldDigit             As Short                   '最大フィールト０数
        Public PrtFieldNoType            As enPrtDefFiendNo
        Public PrtHeadType               As enPrtDefHeadType        'Head Option
        <VBFixedArray(4)> Public PrtResvN1() As Short               'Reserve 
        <VBFixedArray(4)> Public PrtResvS1() As String              'Reserve 
        '--------------------------------------------------------------
        Public PrtNameE                  As String
        ''' <summary>
        ''' Indexed through enPrtDefOption1 by the public PrtOption1 accessor.
        ''' </summary>
        <VBFixedArray(31)> Public PrtOption1() As Short
        <VBFixedArray(31)> Public PrtOption2() As Short
        ''' <summary>
        ''' Number of stPrtDefChar records that follow this header in the file. It also bounds the
        ''' search in SearchPrtDefChar.
        ''' </summary>
        Public PrtCharCount              As Short                   '文字定義件数
        ''' <summary>
        ''' Number of stPrtDefBar records that follow the character records. It also bounds the
        ''' search in SearchPrtDefBar.
        ''' </summary>
        Public PrtBarCount               As Short                   'バーコード定義件数
        <VBFixedArray(7)> Public PrtResvCount() As Short

        ''' <summary>
        ''' Allocates every fixed array with the same upper bounds as its VBFixedArray attribute;
        ''' the arrays are Nothing until this runs, so indexing them fails before it.
        ''' </summary>
        Public Sub Initialize()
            ReDim PrtAreaX(2)
            ReDim PrtAreaY(2)
            ReDim PrtResvN1(4)
            ReDim PrtResvS1(4)
            ReDim PrtOption1(31)
            ReDim PrtOption2(31)
            ReDim PrtResvCount(7)
            PrtTypeId = enPrtDefTypeId.PRTDEF_ID_INVALID
        End Sub
    End Structure

    ''' <summary>
    ''' One parsed magnification entry: a character type and the width and height in dots that
    ''' char_mag_convert read from a CharMagDef text.
    ''' </summary>
    Private Structure stPrtDefCharMag
        Dim type As Integer
        Dim dotw As Integer
        Dim doth As Integer
    End Structure

    ''' <summary>
    ''' Character definition record. Lookups match CharTypeCode against a single character, and
    ''' CharMagDef is rewritten by char_mag_convert when CharMagSpecial is non-zero.
    ''' </summary>
    Public Structure stPrtDefChar
        'Character Information
        Public CharName                  As String    '文字名称　　　　　　  20byte
        Public CharTypeCode              As String    '文字タイプコードＩＤ  1 byte
        Public CharDigit                 As Short     '最大文字０数
        Public CharSizeW                 As Short     '標準文字幅(dot)
        Public CharSizeH                 As Short     '標準文字高さ(dot)
        <VBFixedArray(2)> Public CharMagX() As Byte   '文字拡大率(x)
        <VBFixedArray(2)> Public CharMagY() As Byte   '文字拡大率(y)
        Public CharMagSpecial            As Byte
        ''' <summary>
        ''' Holds lines such as "type=width,height" separated by CR LF. After char_mag_convert it
        ''' holds only the char_def_mag row number as text, which SearchPrtCharSize recognises by
        ''' its length being under 3.
        ''' </summary>
        Public CharMagDef                As String
        Public CharDispFont              As String
        Public CharDispBold              As Byte
        Public CharDispItalic            As Byte
        <VBFixedArray(7)> Public CharDispResv() As Byte
        Public CharAtrKanji              As Byte      '漢字化    
        Public CharAtrBold               As Byte      '太字    
        Public CharAtrVertical           As Byte      '縦倍角    
        Public CharAtrGaiji              As Byte      '外字    
        Public CharAtrTrueType           As Byte      'True Type 
        <VBFixedArray(6)> Public CharAtrResv() As Byte              'Reserve 
        Public CharValid                 As String
        <VBFixedArray(7)> Public CharResvN1() As Short              'Reserve 
        <VBFixedArray(5)> Public CharResvS1() As String             'Reserve 
        Public CharNameE                 As String
        Public CharDispFontE             As String

        ''' <summary>
        ''' Must be called before the arrays are indexed, for the same reason as
        ''' stPrtDef.Initialize.
        ''' </summary>
        Public Sub Initialize()
            ReDim CharMagX(2)
            ReDim CharMagY(2)
            ReDim CharDispResv(7)
            ReDim CharAtrResv(6)
            ReDim CharResvN1(7)
            ReDim CharResvS1(5)
        End Sub
    End Structure

    ''' <summary>
    ''' Barcode definition record, found by SearchPrtDefBar and measured by BarcodeWidth.
    ''' </summary>
    Public Structure stPrtDefBar
        'Character Information
        Public BarName                   As String    'バーコード名称　　　　　　  20byte
        Public BarTypeCode               As String    'バーコードタイプコードＩＤ  1 byte
        Public BarDigit                  As Short     '最大バーコード０数
        '--------------------------------------------------------------
        Public BarAtrJan                 As Byte
        Public BarAtrHuman               As Byte
        Public BarAtrEven                As Byte
        <VBFixedArray(6)> Public BarAtrResv() As Byte               'Reserve 
        '--------------------------------------------------------------
        Public BarStartChar              As String
        Public BarStopChar               As String
        ''' <summary>
        ''' Up to ten single-character type codes. BarcodeWidth compares them with Chr(btype) to
        ''' pick the matching BarSize row.
        ''' </summary>
        <VBFixedArray(9)> Public BarTypeCode2() As String           'タイプコードＩＤ  
        ''' <summary>
        ''' Ten rows of three bytes. BarcodeWidth reads column 0 as the per-character width and
        ''' column 1 as a fixed addend; row 0 is the default for JAN-style codes.
        ''' </summary>
        <VBFixedArray(9, 2)> Public BarSize(,) As Byte
        Public BarCheckDigit             As Short
        Public BarValid                  As String
        <VBFixedArray(7)> Public BarResvN1() As Short               'Reserve 
        <VBFixedArray(6)> Public BarResvS1() As String              'Reserve 
        '--------------------------------------------------------------
        Public BarNameE                  As String

        Public Sub Initialize()
            ReDim BarAtrResv(6)
            ReDim BarTypeCode2(9)
            ReDim BarSize(9, 2)
            ReDim BarResvN1(7)
            ReDim BarResvS1(6)
        End Sub
    End Structure

#End Region

    ''' <summary>
    ''' Upper limit on printer entries scanned in the file; the loops stop earlier at end of file.
    ''' </summary>
    Private Const PRTDEF_TYPE_MAX = 20
    Private Const PRTDEF_CHAR_MAX = 30
    Private Const PRTDEF_BAR_MAX = 20

    Private Const PRTDEF_VER = 21315

    ''' <summary>
    ''' Bounds of char_def_mag: at most 5 special magnification definitions, each with at most 20
    ''' entries.
    ''' </summary>
    Private Const CHARDEF_MAX_MAGTYPE = 5
    Private Const CHARDEF_MAX_MAGSIZE = 20

    ''' <summary>
    ''' Next free row of char_def_mag. It is reset to 0 for each successful ReadPrtDef match and
    ''' advanced by char_mag_convert.
    ''' </summary>
    Private char_def_mag_cnt                  As Integer
    ''' <summary>
    ''' Stays Nothing until ReadPrtDef finds a match, which is why SearchPrtCharSize checks it
    ''' before use.
    ''' </summary>
    Private char_def_mag(,)                   As stPrtDefCharMag

    Private PrtDef As stPrtDef
    ''' <summary>
    ''' Declared with upper bound PRTDEF_CHAR_MAX, giving 31 slots; only the first
    ''' PrtDef.PrtCharCount hold loaded data.
    ''' </summary>
    Private PrtDefChar(PRTDEF_CHAR_MAX)       As stPrtDefChar
    Private PrtDefBar(PRTDEF_BAR_MAX)         As stPrtDefBar

    'Infomation
    Private mlast_error As String = ""

#Region "New"

    ''' <summary>
    ''' Initialize is called before ReadPrtDef so the area arrays exist even when loading fails and
    ''' the defaults are written.
    ''' </summary>
    Public Sub New(pname As String)
        PrtDef = New stPrtDef
        PrtDef.Initialize()

        ReadPrtDef(pname)
    End Sub

    ''' <summary>
    ''' Empty unless ReadPrtDef failed to open the file or found no entry for the name.
    ''' </summary>
    Public Function GetLastError() As String
        Return mlast_error
    End Function
#End Region

    '=======================================================================
    ' プリンター共通定義
    '=======================================================================
    Public Function PrtTypeId() As enPrtDefTypeId
        Return PrtDef.PrtTypeId
    End Function


    Public Function PrtNameE() As String
        Return PrtDef.PrtNameE
    End Function

    Public Function PrtDpi() As Integer
        Return PrtDef.PrtDpi
    End Function

    Public Function PrtFieldMax() As Integer
        Return PrtDef.PrtFieldMax
    End Function

    ''' <summary>
    ''' The flag is stored as a byte, and any non-zero value counts as true.
    ''' </summary>
    Public Function PrtFlagCenter() As Boolean
        Return (PrtDef.PrtFlagCenter <> 0)
    End Function

    Public Function PrtAreaX(index As Integer) As Integer
        Return PrtDef.PrtAreaX(index)
    End Function

    Public Function PrtArea() As Rectangle
        ' The constructor's third and fourth arguments are width and height, so index 1 of each
        ' area array is read as a size, not a far corner.
        Return New Rectangle(PrtDef.PrtAreaX(0), PrtDef.PrtAreaY(0), PrtDef.PrtAreaX(1), PrtDef.PrtAreaY(1))
    End Function

    Public Function PrtOption1(index As enPrtDefOption1) As Integer
        Return PrtDef.PrtOption1(index)
    End Function

    '======================================================================================
    '   フィールドのインデックスコード変換　０～９
    '======================================================================================
    Public Function GetFieldIndex(idx As Integer) As String
        ' Produces a two-character code for a field number; any idx of 0 or less gives "". Example
        ' for idx = 26: PRTDEF_FNO_10 gives "26"; PRTDEF_FNO_16A gives Chr(48+1) & Chr(48+10) =
        ' "1:", since digits past 9 continue into the ASCII characters after "9"; the hex style
        ' gives "1A".
        Dim w1 As Integer
        Dim w2 As Integer
        Dim wk As String
        wk = ""
        If idx > 0 Then
            Select Case PrtDef.PrtFieldNoType
                Case enPrtDefFiendNo.PRTDEF_FNO_10
                    ' Values of 100 or more produce three or more digits here, unlike the other
                    ' two styles.
                    wk = Format(idx, "00")
                Case enPrtDefFiendNo.PRTDEF_FNO_16A
                    w1 = (idx \ 16) + Asc("0")
                    w2 = (idx Mod 16) + Asc("0")
                    wk = Chr(w1) & Chr(w2)
                Case Else
                    ' Right keeps only the last two hex digits, so 256 and 0 would both give "00".
                    wk = Right("00" & Hex(idx), 2)
            End Select
        End If
        Return wk
    End Function

    '===============================================================================
    'プリントカラーより搭載ヘッド選択
    '=   CmmColor.ColorNo:カラー配置()   -1:NONE/0:Black/1/2/3
    '=   faceno:印字面
    '=   ColorNo:選択色   FLD_COLOR_ALL:全色印字 
    '===============================================================================
    Public Function ColorToHead(label As clsLabel, face As enFaceNumber, phead As clsPrinterInfo.enPrinterHead) As Integer
        ' Returns a head number, or -1 for the back face of a printer with no back heads. Front
        ' heads are numbered from 1 (0 on a one-head printer), and back heads continue after the
        ' front heads. Example: 2 front heads, 1 back head, back face, phead = 1 gives 1 + 2 = 3.
        Dim hno As Integer
        hno = -1
        With label.PrinterInfo
            ' Single-sided printer: only face 0 gets a head, and a single front head is always
            ' reported as 0.
            If .HeadCountBack = 0 Then
                If face = enFaceNumber.FLD_FACE_0 Then
                    If .HeadCountFront = 1 Then
                        hno = 0
                    ElseIf phead = clsPrinterInfo.enPrinterHead.HeadDefault Then
                        hno = 1
                    Else
                        ' A requested head beyond the front head count falls back to head 1
                        ' instead of failing.
                        If phead <= .HeadCountFront Then
                            hno = phead
                        Else
                            hno = 1
                        End If
                    End If
                End If
                Return hno
            End If
            '両面印字
            If face = enFaceNumber.FLD_FACE_0 Then
                If phead = clsPrinterInfo.enPrinterHead.HeadDefault Then
                    hno = 1
                Else
                    If phead <= .HeadCountFront Then
                        hno = phead
                    Else
                        hno = 1
                    End If
                End If
            Else
                '裏面用
                If phead = clsPrinterInfo.enPrinterHead.HeadDefault Then
                    ' The default back head is the fixed number 3, not derived from
                    ' HeadCountFront.
                    hno = 3
                Else
                    If phead <= .HeadCountBack Then
                        hno = phead + .HeadCountFront
                    Else
                        ' An out-of-range back head falls back to the first back head, numbered
                        ' directly after the front heads.
                        hno = .HeadCountFront + 1
                    End If
                End If
            End If
        End With
        Return hno
    End Function

    '=======================================================================
    ' Print Char Def MAG
    '=======================================================================
    Private Sub char_mag_convert(ByRef def As stPrtDefChar)

        ' Parses CharMagDef lines of the form "type=width,height" into the next char_def_mag row,
        ' then replaces the text with that row number. ReadPrtDef passes the stored array element
        ' ByRef, so the rewrite persists for later SearchPrtCharSize calls. Example: "3=24,24" CR
        ' LF "4=32,32" fills entries 0 and 1 of row 0 and becomes "0".
        Dim sstr = def.CharMagDef
        Dim findx As Integer
        Dim idx As Integer
        Dim wtyp As Integer
        Dim wy As Integer
        Dim ci As Integer
        Dim w As String

        If def.CharMagSpecial = 0 Then
            Exit Sub
        End If
        ' Once all CHARDEF_MAX_MAGTYPE rows are used, further definitions keep their original text
        ' and are parsed directly by SearchPrtCharSize.
        If char_def_mag_cnt >= CHARDEF_MAX_MAGTYPE Then
            Exit Sub
        End If
        ci = 0

        Do While True
            '文字種
            findx = sstr.IndexOf("=")
            If findx < 0 Then
                Exit Do
            End If
            ' Val reads leading numeric text and gives 0 for non-numeric text, so a malformed
            ' number does not throw.
            wtyp = Val(sstr.Substring(0, findx))
            sstr = sstr.Substring(findx + 1)
            '幅
            findx = sstr.IndexOf(",")
            If findx < 0 Then
                Exit Do
            End If
            idx = Val(sstr.Substring(0, findx))
            sstr = sstr.Substring(findx + 1)
            '高さ
            findx = sstr.IndexOf(Chr(13))
            If findx >= 0 Then
                w = sstr.Substring(0, findx)
            Else
                w = sstr
            End If
            wy = Val(w)

            ' Entries past CHARDEF_MAX_MAGSIZE are not stored.
            If ci >= CHARDEF_MAX_MAGSIZE Then
                Exit Sub
            End If
            char_def_mag(char_def_mag_cnt, ci).type = wtyp
            char_def_mag(char_def_mag_cnt, ci).dotw = idx
            char_def_mag(char_def_mag_cnt, ci).doth = wy
            ci = ci + 1

            findx = sstr.IndexOf(vbCrLf)
            If findx < 0 Then
                Exit Do
            End If
            ' Skips the two-character CR LF separator to reach the next line.
            sstr = sstr.Substring(findx + 2)
        Loop
        def.CharMagDef = Format(char_def_mag_cnt)
        char_def_mag_cnt = char_def_mag_cnt + 1
    End Sub

    '===============================================================
    '　文字コードより文字種を取得
    ' index: 字体指定 0:4pin 1:8pin 2:16pin 3:16pin-BOLD 4:24pin
    ' found = -1:見付かれず    OK=文字種
    '===============================================================
    Public Function GetPrtCharMagType(ByRef typ As Integer, ByRef idx As Integer) As Integer
        ' typ selects the char_def_mag row and idx the entry within it. A dotw of 0 marks an empty
        ' slot, so unused entries report -1. Negative arguments are not rejected.
        If typ < CHARDEF_MAX_MAGTYPE And idx < CHARDEF_MAX_MAGSIZE Then
            If char_def_mag(typ, idx).dotw > 0 Then
                Return char_def_mag(typ, idx).type
            End If
        End If
        Return -1
    End Function


    '=====================================================================================
    ' ドットをmmに変換  JPに合わせている:小数点切り捨て 14.12 -> 141mm   14.15 -> 141mm
    '=====================================================================================
    Public Function PrtDotToMm(dot As Integer) As Integer
        ' Returns tenths of a millimetre, truncated by Fix. Example: 100 dots at 200 dpi is 25.4 ×
        ' 100 / 200 = 12.7 mm, returned as 127. A dpi of 0 falls back to 200.
        Dim fmm As Single
        Dim fdot As Single
        fdot = dot
        If PrtDef.PrtDpi > 0 Then
            fmm = 25.4 * fdot / PrtDef.PrtDpi
        Else
            fmm = 25.4 * fdot / 200
        End If
        Return CInt(Fix(fmm * 10))
    End Function
    ''' <summary>
    ''' Same conversion, but returns millimetres rounded to one decimal. Example: 46 dots at 200 dpi
    ''' is 5.842 mm, returned as 5.8.
    ''' </summary>
    Public Function PrtDotToMm2(dot As Integer) As Single
        Dim fmm As Single
        If PrtDef.PrtDpi > 0 Then
            fmm = 25.4 * dot / PrtDef.PrtDpi
        Else
            fmm = 25.4 * dot / 200
        End If
        Return Math.Round(fmm, 1)
    End Function

    '=======================================================================
    'mmをドットに変換
    '=======================================================================
    Public Function PrtMmToDot(mm As Integer) As Integer
        Dim fmm As Single
        Dim fdot As Single
        fmm = mm
        If (PrtDef.PrtDpi > 0) Then
            fdot = PrtDef.PrtDpi * fmm / 25.4
        Else
            fdot = 200 * fmm / 25.4
        End If
        Return (fdot / 10)     '12.4->12.8 -> 124dot   12.8->12.9 -> 128dot
    End Function
    ''' <summary>
    ''' Single overload: mm is in whole millimetres and is not divided by 10, so 12.7 at 200 dpi
    ''' gives 100 dots.
    ''' </summary>
    Public Function PrtMmToDot(mm As Single) As Integer
        Dim fmm As Single
        Dim fdot As Single
        fmm = mm
        If (PrtDef.PrtDpi > 0) Then
            fdot = PrtDef.PrtDpi * fmm / 25.4
        Else
            fdot = 200 * fmm / 25.4
        End If
        Return (fdot)     '12.4->12.8 -> 124dot   12.8->12.9 -> 128dot
    End Function

    '=======================================================================
    ' Angle to Direction
    '=======================================================================
    Public Function PrtAngleToDir(Angle As Single) As Integer
        ' Only the exact angles 90, 180 and 270 map to directions 1 to 3; every other angle,
        ' including 360 and negative angles, gives 0.
        Select Case Angle
            Case 90
                Return 1
            Case 180
                Return 2
            Case 270
                Return 3
        End Select
        Return 0
    End Function

    '=======================================================================
    ' 文字データーのサイズから文字サイズ変換
    '=======================================================================
    Public Sub SearchPrtCharSize(typ As Integer, mag As String, ByRef ww As Integer, ByRef hh As Integer)
        Dim found As Boolean = False
        Dim ifund As Integer
        Dim idx As Integer

        ' 16 × 16 dots is the result whenever nothing matches or the table is missing.
        ww = 16
        hh = 16
        Dim sstr = mag
        Dim findx As Integer

        ' A short mag string is the row number written by char_mag_convert; longer strings are
        ' definition text parsed in the loop below. Example: mag "2", typ 3 scans row 2 for an
        ' entry of type 3.
        If Len(mag) < 3 Then
            If char_def_mag Is Nothing Then
                Exit Sub
            End If
            idx = Val(mag)      '3=32dot 
            For ifund = 0 To CHARDEF_MAX_MAGSIZE - 1
                ' Searches all CHARDEF_MAX_MAGSIZE slots of the row, including empty ones, whose
                ' type is 0.
                If typ = char_def_mag(idx, ifund).type Then
                    ww = char_def_mag(idx, ifund).dotw
                    hh = char_def_mag(idx, ifund).doth
                    Exit For
                End If
            Next
            Exit Sub
        End If

        Do While True
            '文字種
            findx = sstr.IndexOf("=")
            If findx < 0 Then
                Exit Do
            End If
            idx = Val(sstr.Substring(0, findx))
            ' Only the line whose type equals typ is read. Other lines are skipped at the CR LF
            ' check below.
            If (idx = typ) Then
                sstr = sstr.Substring(findx + 1)
                findx = sstr.IndexOf(",")
                If findx < 0 Then
                    Exit Do
                End If
                ' Val stops at the comma, so this reads only the width part of "width,height".
                ww = Val(sstr)
                sstr = sstr.Substring(findx + 1)
                findx = sstr.IndexOf(Chr(13))
                If findx > 0 Then
                    sstr = sstr.Substring(0, findx)
                End If
                hh = Val(sstr)
                found = True
                Exit Do
            End If

            findx = sstr.IndexOf(vbCrLf)
            If findx < 0 Then
                Exit Do
            End If
            sstr = sstr.Substring(findx + 2)
        Loop
    End Sub

    '=======================================================================
    ' Print Char Def
    '=======================================================================
    Public Function SearchPrtDefChar(code As Integer, ByRef def As stPrtDefChar) As Integer
        Dim eindex As Integer
        Dim typcode As String
        Dim ret As Integer

        ' Type codes are stored as one-character strings, so the numeric code is turned into its
        ' character before comparing.
        typcode = Chr(code)
        ret = -1

        For eindex = 0 To PrtDef.PrtCharCount - 1
            If typcode = PrtDefChar(eindex).CharTypeCode Then
                ' Assigning a structure copies its fields, but its array fields still refer to the
                ' same arrays as the stored entry.
                def = PrtDefChar(eindex)
                ret = eindex
                Exit For
            End If
        Next
        ' Returns the index of the first matching entry, or -1 with def left unchanged.
        Return ret

    End Function

    '=======================================================================
    ' Print Barcode Def
    '=======================================================================
    Public Function SearchPrtDefBar(code As Integer, ByRef def As stPrtDefBar) As Integer
        Dim eindex As Integer
        Dim typcode As String
        Dim ret As Integer

        typcode = Chr(code)
        ret = -1

        For eindex = 0 To PrtDef.PrtBarCount - 1
            If typcode = PrtDefBar(eindex).BarTypeCode Then
                def = PrtDefBar(eindex)
                ret = eindex
                Exit For
            End If
        Next
        ' Returns the index of the first matching entry, or -1 with def left unchanged.
        Return ret


    End Function


    '=======================================================================
    ' Barcode Width Check
    '=======================================================================
    Public Function BarcodeWidth(btype As Short, btext As String, def As stPrtDefBar) As Single
        ' Returns the width in millimetres (one decimal) as BarSize(row, 1) + length ×
        ' BarSize(row, 0) dots. Example: row values 2 and 20 with a 13-character JAN text give 20
        ' + 13 × 2 = 46 dots, which is 5.8 mm at 200 dpi.
        Dim bstr = Chr(btype)
        Dim blen As Integer = Len(btext)
        Dim i As Integer
        Dim bszw As Integer = 0
        Dim bszh As Integer = 0
        Dim w As Integer

        bszw = 0
        ' JAN-style codes round the text length up to 8 or 13, so input with or without a check
        ' digit measures the same. Other lengths stay as given.
        If def.BarAtrJan <> 0 Then
            Select Case blen
                Case 7, 8
                    blen = 8
                Case 11, 12, 13
                    blen = 13
            End Select
            bszw = def.BarSize(0, 0)
            bszh = def.BarSize(0, 1)
        End If

        ' A matching entry in BarTypeCode2 overrides the JAN default sizes. Without either, both
        ' sizes stay 0 and the width is 0.
        For i = 0 To 9
            If def.BarTypeCode2(i) IsNot Nothing AndAlso bstr = def.BarTypeCode2(i) Then
                bszw = def.BarSize(i, 0)
                bszh = def.BarSize(i, 1)
                Exit For
            End If
        Next

        ' At 300 dpi or more, codes with a start character leave two characters out of the count,
        ' clamped at zero.
        If PrtDef.PrtDpi >= 300 Then
            If def.BarStartChar <> "" Then
                blen = blen - 2
                If blen < 0 Then
                    blen = 0
                End If
            End If
        End If

        w = bszh + (blen) * bszw
        Return PrtDotToMm2(w)
    End Function

    '==========================================================================
    '　最小デフォルトヘッドを取得　（１面印字時)
    '     プリンタ名称からの判断
    '==========================================================================
    Public Shared Sub GetHeadDefault(printer_name As String, ByRef printer_info As clsPrinterInfo)
        ' The substring tests run in order and the first hit wins, so a name containing a longer
        ' model string is checked before a shorter one it contains. HeadCount(0) is the front head
        ' count and HeadCount(1) the back head count.
        With printer_info
            If printer_name.Contains("VP-4000") Then
                .HeadCount(0) = 2
                .HeadCount(1) = 2
            ElseIf printer_name.Contains("VP-3000W") Then
                .HeadCount(0) = 2
                .HeadCount(1) = 1
            ElseIf printer_name.Contains("VP-3000") Then
                .HeadCount(0) = 2
                .HeadCount(1) = 1
            ElseIf printer_name.Contains("VP-2000") Then
                .HeadCount(0) = 2
                .HeadCount(1) = 0
            Else
                .HeadCount(0) = 1
                .HeadCount(1) = 0
            End If
            ' Head 1 is never switched here. Head 2 needs a second front head, head 3 any back
            ' head, and head 4 a second back head.
            .HeadInfo2.HeadEnable = .HeadCount(0) > 1
            .HeadInfo3.HeadEnable = .HeadCount(1) > 0
            .HeadInfo4.HeadEnable = .HeadCount(1) > 1
        End With
    End Sub


    '==========================================================================
    ' 
    ' parallel port list
    ' 
    '==========================================================================
    Private Shared mparallel_ports As String() = Nothing
    ''' <summary>
    ''' The list is built once and cached in a shared field. After the first call, the standard
    ''' argument has no effect on the result.
    ''' </summary>
    Public Shared Function GetParallelPortList(standard As Boolean) As String()
        If mparallel_ports Is Nothing Then
            Dim list As New List(Of String)
            Try
                Dim objWMI As Object
                Dim colItems As Object
                Dim objItem As Object

                '--- WMIオブジェクトを作成する
                objWMI = GetObject("winmgmts:\\.\root\cimv2")
                '--- 検索する
                colItems = objWMI.ExecQuery(
                "SELECT * FROM Win32_ParallelPort")
                '--- 検索結果を表示する
                For Each objItem In colItems
                    list.Add(objItem.DeviceId.ToString)
                Next
            Catch ex As Exception
            End Try
            ' Guarantees LPT1 and LPT2 appear even when WMI reports no ports.
            If standard Then
                If list.Contains("LPT1") = False Then
                    list.Add("LPT1")
                End If
                If list.Contains("LPT2") = False Then
                    list.Add("LPT2")
                End If
            End If
            Dim arr = list.ToArray
            ' Sorted so the order does not depend on the order WMI reports devices.
            Array.Sort(arr)
            mparallel_ports = arr
        End If
        Return mparallel_ports
    End Function

    '==========================================================================
    ' 
    ' 印刷定義ファイルの読み込み
    ' 引数：   prname   ﾌﾟﾘﾝﾀ名
    ' 返り値：
    '==========================================================================
    Public Function ReadPrtDef(prname As String) As Boolean
        ' Returns True and replaces the stored definition when an entry's PrtNameE equals prname.
        ' Otherwise it returns False, sets mlast_error and installs defaults. Entries that are
        ' read but not matched are kept only in the local arrays.
        Dim filex As Integer
        Dim filenm As String
        Dim w As Integer
        Dim i As Integer
        Dim ret As Boolean
        Dim PrtDefBar() As stPrtDefBar
        Dim PrtDefChar() As stPrtDefChar
        ' These locals shadow the fields of the same names; Me. is used below wherever the fields
        ' are meant.
        Dim PrtDef As stPrtDef

        PrtDef = New stPrtDef
        ' Resetting the stored header first means a failed load reports PRTDEF_ID_INVALID, and its
        ' arrays exist for the default writes at SetDefault.
        Me.PrtDef.Initialize()
        Me.PrtDefChar.Initialize()
        Me.PrtDefBar.Initialize()
        PrtDef.Initialize()

        PrtDefChar = New stPrtDefChar(PRTDEF_CHAR_MAX) {}
        PrtDefBar = New stPrtDefBar(PRTDEF_BAR_MAX) {}

        '印刷定義ファイルの取得
        filex = FreeFile()
        filenm = System.IO.Path.Combine(My.Application.Info.DirectoryPath, PRTDEF_NAME) '文字定義読み込み
        ret = False
        On Error GoTo ErrorHandler1
        ' GetAttr raises an error when the file is missing, which jumps to ErrorHandler1 before
        ' any file is opened.
        w = GetAttr(filenm)
        FileOpen(filex, filenm, OpenMode.Binary, OpenAccess.Read, OpenShare.LockWrite)
        ' From here on the file is open, so errors go to the handler that closes it first.
        On Error GoTo ErrorHandler2
        For w = 0 To PRTDEF_TYPE_MAX - 1
            If EOF(filex) Then
                Exit For
            End If
            FileGet(filex, PrtDef)

            ' A header with an empty name is skipped, and no character or barcode records are read
            ' after it.
            If PrtDef.PrtName <> "" Then

                ' Character and barcode records are read even for entries that do not match,
                ' because they must be consumed to reach the next header.
                For i = 0 To PrtDef.PrtCharCount - 1
                    FileGet(filex, PrtDefChar(i))
                Next

                For i = 0 To PrtDef.PrtBarCount - 1
                    FileGet(filex, PrtDefBar(i))
                Next
                If PrtDef.PrtNameE = prname Then
                    Me.PrtDef = PrtDef

                    '----文字種の変換----------------------
                    char_def_mag_cnt = 0
                    ' The magnification table is rebuilt only for the matched printer, so rows
                    ' from an earlier load do not survive.
                    ReDim char_def_mag(CHARDEF_MAX_MAGTYPE - 1, CHARDEF_MAX_MAGSIZE - 1)
                    For i = 0 To PrtDef.PrtCharCount - 1
                        Me.PrtDefChar(i) = PrtDefChar(i)
                        ' The field element is passed so its CharMagDef is rewritten in place to
                        ' the row number.
                        char_mag_convert(Me.PrtDefChar(i))
                    Next
                    '--------------------------------------
                    For i = 0 To PrtDef.PrtBarCount - 1
                        Me.PrtDefBar(i) = PrtDefBar(i)
                    Next
                    ret = True

                    Exit For
                End If
            End If
        Next
        FileClose(filex)
        If ret = False Then
            mlast_error = String.Format(clsMessage.Text("指定のプリンターには対応していません {0}"), prname)
            ' Reaching the end without a match uses the same defaults as a read error, but with a
            ' different message.
            GoTo SetDefault
        End If
        Return True

ErrorHandler2:
        ' Falls through into ErrorHandler1 and then SetDefault, so every failure ends with the
        ' defaults and a False result.
        FileClose(filex)
ErrorHandler1:
        mlast_error = String.Format(clsMessage.Text("プリンター機種情報がありません {0}({1})"), prname, filenm)
SetDefault:
        '--------------------------------------------
        Me.PrtDef.PrtTypeId = enPrtDefTypeId.PRTDEF_ID_INVALID
        ' Fallback values: 200 dpi, 128 fields, a paper size of 100 × 120 in the header's 0.1 mm
        ' units, and a print area extent of 100 × 120.
        Me.PrtDef.PrtFieldMax = 128
        Me.PrtDef.PrtFieldDigit = 32
        Me.PrtDef.PrtDpi = 200
        Me.PrtDef.PrtPaperWidth = 100
        Me.PrtDef.PrtPaperHeight = 120
        Me.PrtDef.PrtAreaX(1) = 100
        Me.PrtDef.PrtAreaY(1) = 120
        Return False
    End Function

    '=======================================================
    '     印刷定義ファイルの読み込み
    '       引数：clist  ﾌﾟﾘﾝﾀ名のコレクション
    '=======================================================
    Public Shared Sub ReadPrtDefNames(clist As List(Of String))
        Dim filex As Integer
        Dim filenm As String
        Dim w As Integer
        Dim i As Integer
        Dim prfind As Integer
        Dim PrtDefBar() As stPrtDefBar
        Dim PrtDefChar() As stPrtDefChar
        Dim PrtDef As stPrtDef

        PrtDef = New stPrtDef
        PrtDef.Initialize()
        PrtDefChar = New stPrtDefChar(PRTDEF_CHAR_MAX) {}
        PrtDefBar = New stPrtDefBar(PRTDEF_BAR_MAX) {}

        '印刷定義ファイルの取得

        filex = FreeFile()
        filenm = System.IO.Path.Combine(My.Application.Info.DirectoryPath, PRTDEF_NAME) '文字定義読み込み

        ' The list is cleared before reading, so on a read error it holds only the names added
        ' before the failure.
        clist.Clear()
        prfind = -1
        On Error GoTo ErrorHandler1
        w = GetAttr(filenm)
        FileOpen(filex, filenm, OpenMode.Binary, OpenAccess.Read, OpenShare.LockWrite)
        On Error GoTo ErrorHandler2
        For w = 0 To PRTDEF_TYPE_MAX - 1
            If EOF(filex) Then
                Exit For
            End If
            FileGet(filex, PrtDef)

            If PrtDef.PrtName <> "" Then
                ' Adds names in file order without removing duplicates.
                clist.Add(PrtDef.PrtNameE)
                prfind = 0

                ' The character and barcode records are read only to advance past them to the next
                ' header.
                For i = 0 To PrtDef.PrtCharCount - 1
                    FileGet(filex, PrtDefChar(i))
                Next

                For i = 0 To PrtDef.PrtBarCount - 1
                    FileGet(filex, PrtDefBar(i))
                Next
            End If
        Next
        FileClose(filex)

        Exit Sub

ErrorHandler2:
        FileClose(filex)
ErrorHandler1:
        ' Failures are reported to the user with a message box instead of a return value.
        MsgBox("Read Error", MsgBoxStyle.Critical, "PrtDef")

    End Sub


End Class
End Namespace
