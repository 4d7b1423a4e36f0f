' Defines the enumerations that describe a layout field of clsLayoutField: its kind, text options,
' barcode type, QR version, shape, grid overlay, RFID settings and composite-symbol format. Most
' of the enums carry a TypeConverter attribute pointing at EnumDisplayNameConverter, and their
' members carry EnumDisplayName labels, so text conversion through the standard TypeConverter
' mechanism can use those labels instead of member names. Every member has an explicit value, so
' the number behind a member stays fixed whatever order the members are declared in. Option Strict
' Off allows implicit narrowing and late binding in this file.
Option Strict Off
Option Explicit On

Imports System.ComponentModel

Namespace Luna

Partial Public Class clsLayoutField
    Implements IDisposable

#Region "列挙型"

    'フィールドのタイプ
    <TypeConverter(GetType(EnumDisplayNameConverter))>
    Public Enum enFieldType
        ''' <summary>
        ''' Empty is 0, the default of an unassigned enFieldType, so a field whose type was never
        ''' set reads as Empty. The other kinds are spaced in hundreds, with GridImage (350) and
        ''' SyntheticSymbol (610) placed between them.
        ''' </summary>
        <EnumDisplayName("空き")> Empty = 0
        <EnumDisplayName("文字")> [Text] = 100
        <EnumDisplayName("バーコード")> [Barcode] = 200
        <EnumDisplayName("画像")> [Image] = 300
        <EnumDisplayName("画像リスト")> [GridImage] = 350
        <EnumDisplayName("図形")> [Shape] = 400
        <EnumDisplayName("ブロック")> [Block] = 500
        <EnumDisplayName("RFID")> [Rfid] = 600
        <EnumDisplayName("合成シンボル")> [SyntheticSymbol] = 610
    End Enum

    'テキストタイプ
    Public Enum enFieldTextType
        ''' <summary>
        ''' Unlike its neighbours, this enum has no TypeConverter or display labels, so text
        ''' conversion shows the raw member names PrinterFont, WindowsFont and CareFont.
        ''' </summary>
        PrinterFont = 10
        WindowsFont = 20
        CareFont = 30
    End Enum

    'テキスト自動縮小
    <TypeConverter(GetType(EnumDisplayNameConverter))>
    Public Enum enTextAutosize
        ''' <summary>
        ''' No (0) is the default, so shrinking stays off unless Shrink is set.
        ''' </summary>
        <EnumDisplayName("なし")> [No] = 0
        <EnumDisplayName("自動縮小")> [Shrink] = 1
    End Enum

    'テキスト方向
    <TypeConverter(GetType(EnumDisplayNameConverter))>
    Public Enum enTextDirection
        ''' <summary>
        ''' Horizon (0) is the default, so an unset direction means horizontal text.
        ''' </summary>
        <EnumDisplayName("横書き")> [Horizon] = 0
        <EnumDisplayName("縦書き")> [Vertical] = 1
    End Enum

    'バーコードタイプ
    <TypeConverter(GetType(EnumDisplayNameConverter))>
    Public Enum enFieldBarcodeType
        <EnumDisplayName("JAN")> [JAN] = 10
        <EnumDisplayName("UPC")> [UPC] = 20
        ''' <summary>
        ''' The member name is CodeBar while the displayed label is NW7. Code must use the member
        ''' name, and the label is used only for display.
        ''' </summary>
        <EnumDisplayName("NW7")> [CodeBar] = 30
        <EnumDisplayName("2OF5")> [TwoOfFive] = 35
        <EnumDisplayName("CODE39")> [Code39] = 40
        <EnumDisplayName("CODE93")> [Code93] = 45
        <EnumDisplayName("CODE128")> [Code128] = 50
        <EnumDisplayName("ITF")> [ITF] = 60
        <EnumDisplayName("DataBar")> [DataBar] = 65
        <EnumDisplayName("QR")> [QR] = 70
        <EnumDisplayName("PDF")> [PDF] = 80
        <EnumDisplayName("DataMatrix")> [DataMatrix] = 85
        <EnumDisplayName("郵便")> [Postal] = 90
    End Enum

    'QRバージョン
    <TypeConverter(GetType(EnumDisplayNameConverter))>
    Public Enum enFieldBarcodeQrType
        ''' <summary>
        ''' QRAuto is 0 and the default. Each QRTypeN has the value N, so an Integer version casts
        ''' straight to its member. For example, CType(12, enFieldBarcodeQrType) gives QRType12 and
        ''' 0 gives QRAuto, while numbers above 40 match no named member.
        ''' </summary>
        <EnumDisplayName("自動")> [QRAuto] = 0
        <EnumDisplayName("Version1")> [QRType1] = 1
        <EnumDisplayName("Version2")> [QRType2] = 2
        <EnumDisplayName("Version3")> [QRType3] = 3
        <EnumDisplayName("Version4")> [QRType4] = 4
        <EnumDisplayName("Version5")> [QRType5] = 5
        <EnumDisplayName("Version6")> [QRType6] = 6
        <EnumDisplayName("Version7")> [QRType7] = 7
        <EnumDisplayName("Version8")> [QRType8] = 8
        <EnumDisplayName("Version9")> [QRType9] = 9
        <EnumDisplayName("Version10")> [QRType10] = 10
        <EnumDisplayName("Version11")> [QRType11] = 11
        <EnumDisplayName("Version12")> [QRType12] = 12
        <EnumDisplayName("Version13")> [QRType13] = 13
        <EnumDisplayName("Version14")> [QRType14] = 14
        <EnumDisplayName("Version15")> [QRType15] = 15
        <EnumDisplayName("Version16")> [QRType16] = 16
        <EnumDisplayName("Version17")> [QRType17] = 17
        <EnumDisplayName("Version18")> [QRType18] = 18
        <EnumDisplayName("Version19")> [QRType19] = 19
        <EnumDisplayName("Version20")> [QRType20] = 20
        <EnumDisplayName("Version21")> [QRType21] = 21
        <EnumDisplayName("Version22")> [QRType22] = 22
        <EnumDisplayName("Version23")> [QRType23] = 23
        <EnumDisplayName("Version24")> [QRType24] = 24
        <EnumDisplayName("Version25")> [QRType25] = 25
        <EnumDisplayName("Version26")> [QRType26] = 26
        <EnumDisplayName("Version27")> [QRType27] = 27
        <EnumDisplayName("Version28")> [QRType28] = 28
        <EnumDisplayName("Version29")> [QRType29] = 29
        <EnumDisplayName("Version30")> [QRType30] = 30
        <EnumDisplayName("Version31")> [QRType31] = 31
        <EnumDisplayName("Version32")> [QRType32] = 32
        <EnumDisplayName("Version33")> [QRType33] = 33
        <EnumDisplayName("Version34")> [QRType34] = 34
        <EnumDisplayName("Version35")> [QRType35] = 35
        <EnumDisplayName("Version36")> [QRType36] = 36
        <EnumDisplayName("Version37")> [QRType37] = 37
        <EnumDisplayName("Version38")> [QRType38] = 38
        <EnumDisplayName("Version39")> [QRType39] = 39
        <EnumDisplayName("Version40")> [QRType40] = 40
    End Enum

    'シェイプタイプ
    <TypeConverter(GetType(EnumDisplayNameConverter))>
    Public Enum enFieldShapeType
        ''' <summary>
        ''' Shapes run in steps of ten with no zero member, so an unassigned enFieldShapeType holds
        ''' 0, which matches no named shape.
        ''' </summary>
        <EnumDisplayName("直線")> [Line] = 10
        <EnumDisplayName("矩形")> [Box] = 20
        <EnumDisplayName("塗りつぶし")> [Fill] = 30
        <EnumDisplayName("矩形+塗りつぶし")> [BoxFill] = 40
        <EnumDisplayName("円形")> [Circle] = 50
        <EnumDisplayName("円形+塗りつぶし")> [CircleFill] = 60
    End Enum

    'グリッドへの重複表示
    <TypeConverter(GetType(EnumDisplayNameConverter))>
    Public Enum enGridOverlay
        ''' <summary>
        ''' No (0) is the default, so there is no overlay unless Right or Down is chosen.
        ''' </summary>
        <EnumDisplayName("なし")> No = 0
        <EnumDisplayName("右の桁")> [Right] = 1
        <EnumDisplayName("下の行")> [Down] = 2
    End Enum


#End Region

#Region "RFID"

    <TypeConverter(GetType(EnumDisplayNameConverter))>
    Public Enum enFieldRfIdSelect
        ''' <summary>
        ''' Values start at 1, so the default 0 is neither EPC nor TID.
        ''' </summary>
        <EnumDisplayName("EPC")> EPC = 1
        <EnumDisplayName("TID")> TID = 2
    End Enum

    'アクセスワード登録（ロック解除）
    <TypeConverter(GetType(EnumDisplayNameConverter))>
    Public Enum enFieldRfIdLock
        ''' <summary>
        ''' None is -1, so the default 0 of an unassigned value is UnLocked rather than None. Any
        ''' "do nothing" setting must assign None explicitly. Values 0 to 3 run UnLocked,
        ''' PermaUnLocked, Locked, PermaLocked.
        ''' </summary>
        <EnumDisplayName("何もしない")> None = -1
        <EnumDisplayName("UnLock")> UnLocked = 0
        <EnumDisplayName("PermaUnLock")> PermaUnLocked = 1
        <EnumDisplayName("Lock")> Locked = 2
        <EnumDisplayName("PermaLock")> PermaLocked = 3
    End Enum

    <TypeConverter(GetType(EnumDisplayNameConverter))>
    Public Enum enFieldRfIdModulation
        ''' <summary>
        ''' Each label follows 80 + 5 × value. For example, Modulation2 (2) shows 90% and
        ''' Modulation4 (4) shows 100%.
        ''' </summary>
        <EnumDisplayName("80%")> Modulation0 = 0
        <EnumDisplayName("85%")> Modulation1 = 1
        <EnumDisplayName("90%")> Modulation2 = 2
        <EnumDisplayName("95%")> Modulation3 = 3
        <EnumDisplayName("100%")> Modulation4 = 4
    End Enum

    <TypeConverter(GetType(EnumDisplayNameConverter))>
    Public Enum enFieldRfIdHopping
        ''' <summary>
        ''' Hopping0 shows the whole 24-38 channel span. Hopping1 to Hopping3 split that span into
        ''' three five-channel blocks, and Hopping4 lists channels 5, 11, 17 and 23-25.
        ''' </summary>
        <EnumDisplayName("24-38ch")> Hopping0 = 0
        <EnumDisplayName("24-28ch")> Hopping1 = 1
        <EnumDisplayName("29-33ch")> Hopping2 = 2
        <EnumDisplayName("34-38ch")> Hopping3 = 3
        <EnumDisplayName("5,11,17,23-25ch")> Hopping4 = 4
    End Enum

#End Region


    '合成シンボルの形式
    <TypeConverter(GetType(EnumDisplayNameConverter))>
    Public Enum enFieldSyntheticSymbolType
        ''' <summary>
        ''' Each TypeN has the value N from 1 to 12, so the default 0 matches no format. The labels
        ''' name the symbology used for each form, from EAN/UPC through GS1-128 to the GS1 DataBar
        ''' variants.
        ''' </summary>
        <EnumDisplayName("EAN-13,JAN-13")> Type1 = 1
        <EnumDisplayName("UPC-A")> Type2 = 2
        <EnumDisplayName("EAN-8,JAN-8")> Type3 = 3
        <EnumDisplayName("UPC-E")> Type4 = 4
        <EnumDisplayName("GS1-128+CC-A,CC-B")> Type5 = 5
        <EnumDisplayName("GS1-128+CC-C")> Type6 = 6
        <EnumDisplayName("GS1 DataBar")> Type7 = 7
        <EnumDisplayName("GS1 DataBar Stacked")> Type8 = 8
        <EnumDisplayName("GS1 DataBar Stacked-Omni")> Type9 = 9
        <EnumDisplayName("GS1 DataBar Limited")> Type10 = 10
        <EnumDisplayName("GS1 DataBar Expanded")> Type11 = 11
        <EnumDisplayName("GS1 DataBar Expanded Stacked")> Type12 = 12
    End Enum

End Class

End Namespace
