' Adds the RFID and composite-symbol settings of a layout field, plus the code that validates,
' converts and draws the RFID contents. Four-digit hex settings are normalised by
' check_rfid_hex_value before they are stored. The length getters turn them into integers, with
' FFFF meaning automatic size (-1). RfidText is built by RfidToValueString and parsed back by
' RfidFromValueString, which sends each tagged line through map_rfid_field and CheckRfidHexString
' before it overwrites a data property. Drawing first renders that same multi-line text into the
' cached mbitmap_buffer (draw_rfid_text), then copies it onto the label with the background keyed
' out and opacity applied (field_draw_rfid).
Imports System.Collections.Generic
Imports System.Text
Imports i_com.clsLabelPrintingDocument
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.Drawing.Design
Imports System.Drawing.Imaging
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports VBBarCode4.BarCode
Imports VBBarCode4

Namespace Luna
Partial Public Class clsLayoutField
    Implements IDisposable


#Region "クラス定義"

    ''' <summary>RFIDテキストオブジェクトの書込サイズ（EPC/ユーザーデータ/TID/リザーブ)</summary>
    <Category("種別_RFID 書込サイズ"), Description("EPC書込サイズ(16進表4文字、0:書込なし、FFFF:自動)")>
    <PropertyDisplayName("EPC")>
    <attr(enFieldType.Rfid), DefaultValue("0000")>
    Public Property RfidEPCLengthHex() As String
        Get
            Return mrfid_epc_length
        End Get
        Set(ByVal value As String)
            ' check_rfid_hex_value returns an empty string for bad input, so the length test
            ' rejects it and the previous value is kept. For example, "1a" is stored as "001A",
            ' while "12345" (five digits) or "xyz" leaves the field unchanged.
            Dim val As String = check_rfid_hex_value(value, 4)
            If val.Length = 4 Then
                mrfid_epc_length = val
            End If
        End Set
    End Property
    ''' <summary>RFIDテキストオブジェクトの書込サイズ（ユーザーデータ)</summary>
    <Category("種別_RFID 書込サイズ"), Description("ユーザーデータ書込サイズ(16進表4文字、0:書込なし、FFFF:自動)")>
    <PropertyDisplayName("ユーザーデータ")>
    <attr(enFieldType.Rfid), DefaultValue("0000")>
    Public Property RfidUserLengthHex() As String
        Get
            Return mrfid_user_length
        End Get
        Set(ByVal value As String)
            ' Same normalisation as the EPC size: any accepted value is stored as four upper-case
            ' hex digits.
            Dim val As String = check_rfid_hex_value(value, 4)
            If val.Length = 4 Then
                mrfid_user_length = val
            End If
        End Set
    End Property
    ''' <summary>RFIDテキストオブジェクトの書込サイズ（TID)</summary>
    <PropertyDisplayName("タグID"), Category("種別_RFID 書込サイズ"), Description("タグID書込サイズ(16進表4文字、0:書込なし、FFFF:自動)")>
    <attr(enFieldType.Rfid), DefaultValue("0000")>
    Public Property RfidTIDLengthHex() As String
        Get
            Return mrfid_tid_length
        End Get
        Set(ByVal value As String)
            ' Same normalisation as the EPC size.
            Dim val As String = check_rfid_hex_value(value, 4)
            If val.Length = 4 Then
                mrfid_tid_length = val
            End If
        End Set
    End Property
    ''' <summary>RFIDテキストオブジェクトの書込サイズ（リザーブ)</summary>
    <Category("種別_RFID 書込サイズ"), DefaultValue("0000"), Description("リザーブデータ書込サイズ(16進表4文字、0:書込なし、FFFF:自動)")>
    <attr(enFieldType.Rfid)>
    <PropertyDisplayName("リザーブ")>
    Public Property RfidReservedLengthHex() As String
        Get
            Return mrfid_reserved_length
        End Get
        Set(ByVal value As String)
            ' Same normalisation as the EPC size.
            Dim val As String = check_rfid_hex_value(value, 4)
            If val.Length = 4 Then
                mrfid_reserved_length = val
            End If
        End Set
    End Property
    ''' <summary>RFIDテキストオブジェクトの書込サイズ（EPC/ユーザーデータ/TID/リザーブ)</summary>
    <Category("種別_RFID 書込サイズ"), Browsable(False), System.Xml.Serialization.XmlIgnore()>
    Public ReadOnly Property RfidEPCLength() As Integer
        Get
            ' Integer view of the stored hex, for callers that need a number: "0000" gives 0 and
            ' "FFFF" gives -1.
            Return rfid_length_hex_to_int(mrfid_epc_length)
        End Get
    End Property
    ''' <summary>RFIDテキストオブジェクトの書込サイズ（EPC/ユーザーデータ/TID/リザーブ)</summary>
    <Category("種別_RFID 書込サイズ"), Browsable(False), System.Xml.Serialization.XmlIgnore()>
    Public ReadOnly Property RfidUserLength() As Integer
        Get
            ' Same conversion as RfidEPCLength, applied to the user-data size.
            Return rfid_length_hex_to_int(mrfid_user_length)
        End Get
    End Property
    ''' <summary>RFIDテキストオブジェクトの書込サイズ（EPC/ユーザーデータ/TID/リザーブ)</summary>
    <Category("種別_RFID 書込サイズ"), Browsable(False), System.Xml.Serialization.XmlIgnore()>
    Public ReadOnly Property RfidTIDLength() As Integer
        Get
            ' Same conversion as RfidEPCLength, applied to the tag ID size.
            Return rfid_length_hex_to_int(mrfid_tid_length)
        End Get
    End Property
    ''' <summary>RFIDテキストオブジェクトの書込サイズ（EPC/ユーザーデータ/TID/リザーブ)</summary>
    <Category("種別_RFID 書込サイズ"), Browsable(False), System.Xml.Serialization.XmlIgnore()>
    Public ReadOnly Property RfidReservedLength() As Integer
        Get
            ' Same conversion as RfidEPCLength, applied to the reserved size.
            Return rfid_length_hex_to_int(mrfid_reserved_length)
        End Get
    End Property
    ''' <summary>
    ''' Converts a four-digit hex size to an integer. For example, "0010" gives 16, and "FFFF"
    ''' parses to 65535, which is mapped to -1.
    ''' </summary>
    Private Function rfid_length_hex_to_int(ByVal hex As String) As Integer
        Dim val As Integer = 0
        ' If parsing fails, TryParse sets val to 0, so a malformed string is treated the same as
        ' "no write" rather than raising an error.
        If Integer.TryParse(hex, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.CurrentCulture, val) = True Then
            If val = 65535 Then
                'FFFF はオートサイズ
                val = -1
            End If
        End If
        Return val
    End Function

    ''' <summary>RFIDオブジェクトの内容（EPC/ユーザーデータ/TID/リザーブを複数行で）</summary>
    <Category("種別 RFID"), Description("RFID内容の文字列"), Editor(GetType(clsTextEditor), GetType(UITypeEditor))>
    <PropertyDisplayName("内容"), Browsable(False), System.Xml.Serialization.XmlIgnore()>
    <attr(enFieldType.Rfid)>
    Public Property RfidText() As String
        Get
            ' The content is not stored anywhere; it is rebuilt on every read from the individual
            ' data properties. Because of XmlIgnore, those properties are what gets persisted.
            Return RfidToValueString()
        End Get
        Set(ByVal value As String)
            ' Only lines that carry a known prefix and pass the hex check change anything; other
            ' lines are ignored.
            RfidFromValueString(value)
        End Set
    End Property
    ''' <summary>RFIDテキストオブジェクトの書込パスワードロック（EPC/ユーザーデータ/TID/リザーブ/アクセスパスワード/キルパスワード)</summary>
    <PropertyDisplayName("EPC"), Description("EPCロック指定"), Category("種別_RFID ロック"), DefaultValue(GetType(enFieldRfIdLock), "None")>
    <attr(enFieldType.Rfid)>
    Public Property RfidEPCLock() As enFieldRfIdLock
    ''' <summary>RFIDテキストオブジェクトの書込パスワードロック（EPC/ユーザーデータ/TID/リザーブ/アクセスパスワード/キルパスワード)</summary>
    <PropertyDisplayName("ユーザーデータ"), Description("ユーザーデータロック指定"), Category("種別_RFID ロック"), DefaultValue(GetType(enFieldRfIdLock), "None")>
    <attr(enFieldType.Rfid)>
    Public Property RfidUserDataLock() As enFieldRfIdLock
    ''' <summary>RFIDテキストオブジェクトの書込パスワードロック（EPC/ユーザーデータ/TID/リザーブ/アクセスパスワード/キルパスワード)</summary>
    <PropertyDisplayName("タグID"), Description("タグIDロック指定"), Category("種別_RFID ロック"), DefaultValue(GetType(enFieldRfIdLock), "None")>
    <attr(enFieldType.Rfid)>
    Public Property RfidTIDLock() As enFieldRfIdLock
    ''' <summary>RFIDテキストオブジェクトの書込パスワードロック（EPC/ユーザーデータ/TID/リザーブ/アクセスパスワード/キルパスワード)</summary>
    <PropertyDisplayName("リザーブ"), Description("リザーブデータロック指定"), Category("種別_RFID ロック"), DefaultValue(GetType(enFieldRfIdLock), "None"), Browsable(False), System.Xml.Serialization.XmlIgnore()>
    <attr(enFieldType.Rfid)>
    Public Property RfidReservedLock() As enFieldRfIdLock
    ''' <summary>RFIDテキストオブジェクトの書込パスワードロック（EPC/ユーザーデータ/TID/リザーブ/アクセスパスワード/キルパスワード)</summary>
    <PropertyDisplayName("アクセスパスワード"), Description("アクセスパスワードロック指定"), Category("種別_RFID ロック"), DefaultValue(GetType(enFieldRfIdLock), "None")>
    <attr(enFieldType.Rfid)>
    Public Property RfidAccessPasswordLock() As enFieldRfIdLock
    ''' <summary>RFIDテキストオブジェクトの書込パスワードロック（EPC/ユーザーデータ/TID/リザーブ/アクセスパスワード/キルパスワード)</summary>
    <PropertyDisplayName("キルパスワード"), Description("キルパスワードロック指定"), Category("種別_RFID ロック"), DefaultValue(GetType(enFieldRfIdLock), "None")>
    <attr(enFieldType.Rfid)>
    Public Property RfidKillPasswordLock() As enFieldRfIdLock
    ''' <summary>リトライ回数 0-10回</summary>
    <PropertyDisplayName("リトライ回数"), Description("リトライ回数(0～10)指定"), Category("種別 RFID"), DefaultValue(GetType(Integer), "0")>
    <attr(enFieldType.Rfid)>
    Public Property RfidRetryCount() As Integer
        Get
            Return mrfid_retry
        End Get
        Set(ByVal value As Integer)
            ' Values outside 0 to 10 inclusive are dropped silently, so the previous count
            ' remains.
            If value >= 0 AndAlso value <= 10 Then
                mrfid_retry = value
            End If
        End Set
    End Property
    ''' <summary>RFIDのチャネル  5,11,17,23-38 のいずれか</summary>
    <PropertyDisplayName("RF チャネル"), Description("5,11,17,23-38 で指定"), Category("種別_RFID オプション"), DefaultValue(GetType(Integer), "5")>
    <attr(enFieldType.Rfid)>
    Public Property RfidChannel() As Integer
        Get
            Return mrfid_rfchannel
        End Get
        Set(ByVal value As Integer)
            ' Accepts exactly 5, 11, 17 and the inclusive range 23 to 38. Any other value, for
            ' example 20, matches no Case and the channel stays as it was.
            Select Case value
                Case 5, 11, 17, 23 To 38
                    mrfid_rfchannel = value
            End Select
        End Set
    End Property
    ''' <summary>RFIDのFHSS   </summary>
    <PropertyDisplayName("FHSS"), Description(""), Category("種別_RFID オプション"), DefaultValue(GetType(Boolean), "False")>
    <TypeConverter(GetType(clsBooleanTextConverter)), BooleanText("有効", "無効"), attr(enFieldType.Rfid)>
    Public Property RfidFHSS() As Boolean
    ''' <summary>RFIDのLBT   </summary>
    <PropertyDisplayName("LBT"), Description(""), Category("種別_RFID オプション"), DefaultValue(GetType(Boolean), "False")>
    <TypeConverter(GetType(clsBooleanTextConverter)), BooleanText("有効", "無効"), attr(enFieldType.Rfid)>
    Public Property RfidLBT() As Boolean
    ''' <summary>RFIDのRT 16進4文字で変換値を指定 </summary>
    <PropertyDisplayName("RT"), Description("16進4文字で指定"), Category("種別_RFID オプション"), DefaultValue("0000")>
    <attr(enFieldType.Rfid)>
    Public Property RfidRT() As String
        Get
            Return mrfid_rt
        End Get
        Set(ByVal value As String)
            ' Same four-digit hex normalisation as the size properties: for example, "ab" is
            ' stored as "00AB", and invalid text is ignored.
            Dim val As String = check_rfid_hex_value(value, 4)
            If val.Length = 4 Then mrfid_rt = val
        End Set
    End Property
    ''' <summary>RFIDのIT 16進4文字で変換値を指定 </summary>
    <PropertyDisplayName("IT"), Description("16進4文字で指定"), Category("種別_RFID オプション"), DefaultValue("0000")>
    <attr(enFieldType.Rfid)>
    Public Property RfidIT() As String
        Get
            Return mrfid_it
        End Get
        Set(ByVal value As String)
            ' Same normalisation as RfidRT.
            Dim val As String = check_rfid_hex_value(value, 4)
            If val.Length = 4 Then mrfid_it = val
        End Set
    End Property
    ''' <summary>RFIDのCST 16進4文字で変換値を指定 </summary>
    <PropertyDisplayName("CST"), Description("16進4文字で指定"), Category("種別_RFID オプション"), DefaultValue("0000")>
    <attr(enFieldType.Rfid)>
    Public Property RfidCST() As String
        Get
            Return mrfid_cst
        End Get
        Set(ByVal value As String)
            ' Same normalisation as RfidRT.
            Dim val As String = check_rfid_hex_value(value, 4)
            If val.Length = 4 Then mrfid_cst = val
        End Set
    End Property
    ''' <summary>RFIDのRFL 16進4文字で変換値を指定 </summary>
    <PropertyDisplayName("RFL"), Description("16進4文字で指定"), Category("種別_RFID オプション"), DefaultValue("0000")>
    <attr(enFieldType.Rfid)>
    Public Property RfidRFL() As String
        Get
            Return mrfid_rfl
        End Get
        Set(ByVal value As String)
            ' Same normalisation as RfidRT.
            Dim val As String = check_rfid_hex_value(value, 4)
            If val.Length = 4 Then mrfid_rfl = val
        End Set
    End Property
    '''<summary>RFIDのTx Power  </summary>
    <PropertyDisplayName("Tx Power"), Description("500-1500 (dBm×100) で指定"), Category("種別_RFID オプション"), DefaultValue(GetType(Integer), "500")>
    <attr(enFieldType.Rfid)>
    Public Property RfidTxPower() As Integer
        Get
            Return mrfid_txpower
        End Get
        Set(ByVal value As Integer)
            ' Both ends are inclusive (500 and 1500 are accepted); anything else leaves the
            ' previous power in place.
            If value >= 500 AndAlso value <= 1500 Then
                mrfid_txpower = value
            End If
        End Set
    End Property
    ''' <summary>RFIDの周波数ホッピング範囲</summary>
    <PropertyDisplayName("周波数ホッピング範囲"), Description("周波数ホッピング範囲選択"), Category("種別_RFID オプション"), DefaultValue(GetType(enFieldRfIdHopping), "Hopping0")>
    <attr(enFieldType.Rfid)>
    Public Property RfidHopping() As enFieldRfIdHopping
    ''' <summary>RFIDの周波数ホッピング使用</summary>
    <PropertyDisplayName("周波数ホッピング"), Description("周波数ホッピング使用"), Category("種別_RFID オプション"), DefaultValue(GetType(Boolean), "False")>
    <TypeConverter(GetType(clsBooleanTextConverter)), BooleanText("有効", "無効"), attr(enFieldType.Rfid)>
    Public Property RfidHoppingEnable() As Boolean
    ''' <summary>RFIDの変調度</summary>
    <PropertyDisplayName("変調度"), Description("変調度選択"), Category("種別_RFID オプション"), DefaultValue(GetType(enFieldRfIdModulation), "Modulation0")>
    <attr(enFieldType.Rfid)>
    Public Property RfidModulation() As enFieldRfIdModulation
    ''' <summary>RFIDのEPC差込項目名 </summary>
    <PropertyDisplayName("EPC"), Description("EPC差込項目名"), Category("種別_RFID 差込項目")>
    <Editor(GetType(clsTextEditor), GetType(UITypeEditor))>
    <attr(enFieldType.Rfid)>
    Public Property RfidImportEPCItemName() As String
    ''' <summary>RFIDのユーザーデータ差込項目名 </summary>
    <PropertyDisplayName("ユーザーデータ"), Description("ユーザーデータ差込項目名"), Category("種別_RFID 差込項目")>
    <Editor(GetType(clsTextEditor), GetType(UITypeEditor))>
    <attr(enFieldType.Rfid)>
    Public Property RfidImportUserDataItemName() As String
    ''' <summary>RFIDのタグID差込項目名 </summary>
    <PropertyDisplayName("タグID"), Description("タグID差込項目名"), Category("種別_RFID 差込項目")>
    <Editor(GetType(clsTextEditor), GetType(UITypeEditor))>
    <attr(enFieldType.Rfid)>
    Public Property RfidImportTIDItemName() As String
    ''' <summary>RFIDのリザーブデータ差込項目名 </summary>
    <PropertyDisplayName("リザーブ"), Description("リザーブデータ差込項目名"), Category("種別_RFID 差込項目")>
    <Editor(GetType(clsTextEditor), GetType(UITypeEditor))>
    <attr(enFieldType.Rfid)>
    Public Property RfidImportReservedItemName() As String
    ''' <summary>RFIDのアクセスパスワード差込項目名 </summary>
    <PropertyDisplayName("アクセスパスワード"), Description("アクセスパスワード差込項目名"), Category("種別_RFID 差込項目")>
    <Editor(GetType(clsTextEditor), GetType(UITypeEditor))>
    <attr(enFieldType.Rfid)>
    Public Property RfidImportAccessPasswordItemName() As String
    ''' <summary>RFIDのキルパスワード差込項目名 </summary>
    <PropertyDisplayName("キルパスワード"), Description("キルパスワード差込項目名"), Category("種別_RFID 差込項目")>
    <Editor(GetType(clsTextEditor), GetType(UITypeEditor))>
    <attr(enFieldType.Rfid)>
    Public Property RfidImportKillPasswordItemName() As String

    ''' <summary>
    ''' Normalises a hex string to exactly digit upper-case characters, or returns "" if the value
    ''' is rejected. txt must not be Nothing, because Trim is called on it. An empty string passes
    ''' the length test but fails TryParse, so it yields "".
    ''' </summary>
    Private Function check_rfid_hex_value(ByVal txt As String, ByVal digit As Integer) As String
        Dim res As String = ""
        Dim val As UInteger = 0
        ' The length test uses the trimmed text, and HexNumber style allows leading and trailing
        ' white space, so " 1a " is accepted. A "0x" prefix is not allowed by that style.
        If txt.Trim.Length <= digit AndAlso UInteger.TryParse(txt, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.CurrentCulture, val) Then
            ' The "X" format zero-pads to the requested width. For example, with digit 4, the
            ' value 26 becomes "001A".
            res = val.ToString("X" & digit.ToString())
        End If
        Return res
    End Function

    ''' <summary>16進文字列チェック</summary>
    ''' <param name="nm">対象の名称</param>
    ''' <param name="txt">チェック対象の文字列</param>
    ''' <param name="display">エラー時にメッセージ表示する場合True、そうでない場合False</param>
    ''' <returns>True 16進文字列として正常 False:エラー</returns>
    Public Function CheckRfidHexString(ByVal nm As String, ByVal txt As String, Optional ByVal display As Boolean = True) As Boolean
        ' Validates RFID data as an even-length string of hex characters, reporting an error
        ' either in a dialog or in the parent label's error list.
        Dim res As Boolean = True
        Dim msg As String = ""
        'RFIDのmcsモードの場合はチェックしない
        If RfidMcsMode Then
            Return res
        End If
        ' An odd length fails before any characters are looked at. An empty string has length 0,
        ' so it passes, because the loop has nothing to reject.
        If txt.Length Mod 2 = 0 Then
            Dim cc As String
            ' Each character is upper-cased before comparison, so lower-case a to f are accepted.
            ' The loop stops at the first invalid character.
            For Each cc In txt
                Select Case cc.ToUpper
                    Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                    Case "A", "B", "C", "D", "E", "F"
                    Case Else
                        msg = clsMessage.Text("RFID {0} の内容は16進数表記（0～9, A～F）です")
                        res = False
                        Exit For
                End Select
            Next
        Else
            msg = clsMessage.Text("RFID {0} の内容は偶数桁の16進数です")
            res = False
        End If
        ' msg is non-empty only when a check failed. The rejected text is put on the clipboard in
        ' both reporting modes.
        If msg.Length > 0 Then
            Clipboard.SetText(txt)
            ' The {0} placeholder in the localised message receives the caller's display name, for
            ' example "EPC".
            msg = String.Format(msg, nm)
            If display Then
                msg &= vbCrLf & vbCrLf & clsMessage.Text("（入力内容はクリップボードにコピーされています）")
                MessageBox.Show(msg, clsMessage.Text("RDIF入力データエラー"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' In silent mode the error goes to the parent label's list with the &3& prefix. If
                ' there is no parent label, nothing is recorded, but the function still returns
                ' False.
                If Me.ParentLabel IsNot Nothing Then
                    '&3& はエラーレベル3:タグ書込み関連エラーを示し、各書き込みタグは複数設置できるためコントロールバー上パーツには表示しない。
                    Me.ParentLabel.ErrorListAdd(False, Me, "&3&" & msg, txt)
                End If
            End If
        End If
        Return res
    End Function

    ''' <summary>RFIDテキストフィールドを描く</summary>
    Private Function field_draw_rfid(ByVal g As Graphics) As Boolean
        ' Puts the RFID text onto g, reusing the cached buffer when allowed. Returns False when
        ' there is nothing to draw.
        Dim ret As Boolean = False
        ' The buffer is reused only when one exists and bit 0 of mdraw_flag is clear. Otherwise
        ' draw_rfid_text rebuilds it from the current data.
        If mbitmap_buffer IsNot Nothing AndAlso (mdraw_flag And 1) = 0 Then
            'クラシックラベル印刷中で既に作成済みのバッファーがある場合はそれを使用する
            ret = True
        Else
            ret = draw_rfid_text(g)
        End If
        If ret Then
            ' The source is the whole buffer, which has the size of marea_o. The three destination
            ' points are upper-left, upper-right and lower-left, which DrawImage uses as a
            ' parallelogram; here they form the marea_o rectangle itself.
            Dim rect As Rectangle = New Rectangle(0, 0, marea_o.Width, marea_o.Height)
            Dim destPara() As Point = {marea_o.Location, New Point(marea_o.Right, marea_o.Top), New Point(marea_o.Left, marea_o.Bottom)}
            Dim imageAttr As ImageAttributes = New ImageAttributes()
            ' Using RawBackColor as both colour-key bounds makes every pixel of exactly that
            ' colour transparent. This colour is what draw_rfid_text clears the buffer with, so
            ' unpainted areas do not cover other fields.
            imageAttr.SetColorKey(RawBackColor, RawBackColor)
            If mopacity < 100 Then
                Dim cmat As New Imaging.ColorMatrix
                ' Matrix33 scales alpha. For example, mopacity 40 gives 0.4, and 100 or more skips
                ' the matrix so the image is drawn fully opaque.
                cmat.Matrix33 = mopacity / 100
                imageAttr.SetColorMatrix(cmat)
            End If
            g.DrawImage(mbitmap_buffer, destPara, rect, GraphicsUnit.Pixel, imageAttr)
            imageAttr.Dispose()
        End If
        Return ret
    End Function

    ''' <summary>RFIDテキストを描く</summary>
    Private Function draw_rfid_text(ByVal g As Graphics) As Boolean
        Dim rslt As Boolean = False
        Dim fnt As Font = Nothing
        ' Converts the font size from points to millimetres and rounds to one decimal: 10 pt gives
        ' 3.5278, which rounds to 3.5. ScaleYtoPixel then turns that into a pixel height.
        Dim PtSize As Single = CSng(Math.Round(RfidDisplayFontPoint * 25.4 / 72, 1))
        Try
            ' If font creation fails (for example, an unusable font name), drawing is skipped and
            ' the method returns False.
            fnt = New Font(RfidDisplayFontName, ScaleYtoPixel(PtSize), FontStyle.Regular, GraphicsUnit.Pixel)
        Catch ex As Exception
            GoTo SkipDraw
        End Try
        ' The displayed text is the same summary that RfidText returns, so the label preview
        ' matches the property editor.
        Dim rfid_data As String = RfidToValueString()
        Dim txtWidth As Integer = mscaled_size.Width
        Dim sf As StringFormat = New StringFormat(StringFormatFlags.MeasureTrailingSpaces)
        ' Without a fixed width, the text is measured against mdraw_bounds with NoWrap, so each
        ' line keeps its natural width.
        If txtWidth = 0 Then
            txtWidth = mdraw_bounds.Width
            sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoWrap
        End If
        Dim sizef As SizeF = g.MeasureString(rfid_data, fnt, txtWidth, sf)
        Dim sz As Size = mscaled_size
        ' Only a zero dimension takes the measured value; the Single is converted (rounded) to
        ' Integer. A fixed mscaled_size always wins.
        If sz.Width = 0 Then sz.Width = sizef.Width
        If sz.Height = 0 Then sz.Height = sizef.Height
        ' If both dimensions are still zero, nothing is drawn and the method returns False, which
        ' keeps the old buffer out of use.
        If sz.IsEmpty = True Then
        Else
            Dim PtRotateCenter As New PointF(0.5, 0.5)
            Dim PtOffset As New Point(0, 0)
            ' PtOffset, as left after calculate_rotate for this size and centre point, is used
            ' below as the translation applied before rotating by mangle.
            calculate_rotate(PtOffset, sz, PtRotateCenter, enDrawOrgin.orgLeftTop)

            'バッファーにテキストを描く
            If mbitmap_buffer IsNot Nothing Then
                mbitmap_buffer.Dispose()
                mbitmap_buffer = Nothing
            End If
            Try
                ' The bitmap has the size of marea_o, which matches the source rectangle that
                ' field_draw_rfid copies from.
                mbitmap_buffer = New Bitmap(marea_o.Width, marea_o.Height)
            Catch ex As Exception
                GoTo SkipDraw
            End Try
            Dim rectS As Rectangle
            Using dc As Graphics = Graphics.FromImage(mbitmap_buffer)
                dc.ResetTransform()    ' g.Transformの初期化
                ' Clearing with RawBackColor sets up the colour key that field_draw_rfid uses to
                ' make untouched pixels transparent.
                dc.Clear(RawBackColor)
                dc.TranslateTransform(PtOffset.X, PtOffset.Y)                  ' 位置移動
                dc.RotateTransform(mangle)                     ' 回転
                dc.ScaleTransform(1, 1)               ' スケール変更
                dc.SmoothingMode = g.SmoothingMode
                dc.TextRenderingHint = g.TextRenderingHint
                rectS = New Rectangle(0, 0, sz.Width, sz.Height)
                ' The fill covers only the text rectangle rectS, which sits inside the rotated
                ' coordinate space rather than the whole bitmap.
                If mfill_color <> Color.Transparent Then
                    Using brsh As New SolidBrush(mfill_color)
                        dc.FillRectangle(brsh, rectS)
                    End Using
                End If
                ' Draws two frames with a 12-pixel pen, whose stroke is centred on the path. The
                ' first frame is inset 6, so its outer edge lies on rectS. The second is inset a
                ' further 22 (28 in total), leaving a 10-pixel gap between the two strokes.
                If mfore_color2 <> Color.Transparent Then
                    'フィールドの外側に指定された太さの線を描く
                    Dim rect As Rectangle = rectS

                    Using pen As New Pen(mfore_color2, 12)
                        pen.LineJoin = Drawing2D.LineJoin.Round
                        rect.Inflate(-6, -6)
                        dc.DrawRectangle(pen, rect)
                        rect.Inflate(-22, -22)
                        dc.DrawRectangle(pen, rect)
                    End Using
                End If
                Using brsh As New SolidBrush(RawForeColor)
                    ' Draws the text into rectS with the same StringFormat used for measuring, so
                    ' wrapping matches the size computed above.
                    dc.DrawString(rfid_data, fnt, brsh, CType(rectS, RectangleF), sf)
                End Using
            End Using
            rslt = True
        End If
' Both failure jumps and the normal path end here. The Nothing checks cover the jump after font
' creation, which happens before sf exists.
SkipDraw:
        If fnt IsNot Nothing Then fnt.Dispose()
        If sf IsNot Nothing Then sf.Dispose()
        Return rslt
    End Function

    ''' <summary>
    ''' RFID一括表示
    ''' </summary>
    '''<returns>一括表示文字列</returns>
    Public Function RfidToValueString() As String
        ' Builds one "TAG:value" line per non-empty area in a fixed order: EPC, TID, USER,
        ' RESERVED, PASS, KILL. Every line ends with a newline. For example, EPC "3000" with
        ' password "0123456789" gives "EPC:3000", then "PASS:01234567".
        Dim sb As New System.Text.StringBuilder
        If Me.RfidEPC.Length > 0 Then
            sb.AppendLine("EPC:" & Me.RfidEPC)
        End If
        If Me.RfidTID.Length > 0 Then
            sb.AppendLine("TID:" & Me.RfidTID)
        End If
        If Me.RfidUserData.Length > 0 Then
            sb.AppendLine("USER:" & Me.RfidUserData)
        End If
        If Me.RfidReserved.Length > 0 Then
            sb.AppendLine("RESERVED:" & Me.RfidReserved)
        End If
        If Me.RfidAccessPassword.Length > 0 Then
            ' Passwords are cut to 8 characters, which is also the limit that RfidFromValueString
            ' applies when reading them back.
            sb.AppendLine("PASS:" & Strings.Left(Me.RfidAccessPassword, 8))
        End If
        If Me.RfidKillPassword.Length > 0 Then
            sb.AppendLine("KILL:" & Strings.Left(Me.RfidKillPassword, 8))
        End If
        Return sb.ToString
    End Function
    ''' <summary>
    ''' RFID一括設定
    ''' </summary>
    ''' <param name="value">一括設定文字列</param>
    Public Sub RfidFromValueString(ByVal value As String)
        ' Non-RFID fields ignore the text entirely, so setting RfidText on them has no effect.
        If Type <> enFieldType.Rfid Then Return
        ' Removing CR before splitting on LF means both CRLF and LF line ends work. The empty line
        ' after the final newline matches no prefix.
        Dim val As String = value.Replace(vbCr, "")
        Dim list() As String = Split(val, vbLf)
        For Each s As String In list
            ' Each prefix is matched with Like. The first argument is the message name passed
            ' through clsMessage.Text, so errors show which area was rejected.
            If s Like "EPC:*" Then map_rfid_field("EPC", s.Replace("EPC:", ""), Me.RfidEPC)
            If s Like "TID:*" Then map_rfid_field("タグID", s.Replace("TID:", ""), Me.RfidTID)
            If s Like "USER:*" Then map_rfid_field("ユーザーデータ", s.Replace("USER:", ""), Me.RfidUserData)
            If s Like "RESERVED:*" Then map_rfid_field("リザーブデータ", s.Replace("RESERVED:", ""), Me.RfidReserved)
            ' Truncating to 8 characters before validation keeps the password areas consistent
            ' with RfidToValueString.
            If s Like "PASS:*" Then map_rfid_field("アクセスパスワード", Strings.Left(s.Replace("PASS:", ""), 8), Me.RfidAccessPassword)
            If s Like "KILL:*" Then map_rfid_field("キルパスワード", Strings.Left(s.Replace("KILL:", ""), 8), Me.RfidKillPassword)
        Next
    End Sub
    ''' <summary>
    ''' Copies txt into dst only if it is not Nothing, differs from the current value, and passes
    ''' the silent hex check. When a property is passed ByRef, VB copies its value in and assigns it
    ''' back after the call, so a successful check updates the property itself.
    ''' </summary>
    Private Function map_rfid_field(ByVal nm As String, ByVal txt As String, ByRef dst As String) As Boolean
        ' An unchanged value skips validation, so re-applying the same text produces no duplicate
        ' entries in the error list.
        If txt IsNot Nothing AndAlso dst <> txt Then
            ' Passing False sends a failure to the parent label's error list instead of showing a
            ' dialog, and the previous data is kept.
            If CheckRfidHexString(clsMessage.Text(nm), txt, False) Then
                dst = txt
            End If
        End If
    End Function

    ''' <summary>バーコードの種類  1:GS1-128表示、2:CC-C複合型 </summary>
    <PropertyDisplayName("合成シンボル種別"), Description("合成シンボルの種類を指定します"), Category("種別 合成シンボル"), DefaultValue(GetType(enFieldSyntheticSymbolType), "Type1")>
    <attr(enFieldType.SyntheticSymbol)>
    Public Property SyntheticSymbolType() As enFieldSyntheticSymbolType
    ''' <summary>合成シンボルの内容  1行目がバーコードで2行目が2次元コードの内容</summary>
    <PropertyDisplayName("内容"), Editor(GetType(clsTextEditor), GetType(UITypeEditor)), Description("1行目がバーコード内容、2行目が2次元コード内容")>
    <attr(enFieldType.SyntheticSymbol), Category("種別 合成シンボル")>
    Public Property SyntheticSymbolText() As String
    ''' <summary>二次元コードの誤り訂正 </summary>
    <PropertyDisplayName("セキュリティレベル"), DefaultValue(GetType(Integer), "1"), Description("1～9で指定(CC-C)")>
    <attr(enFieldType.SyntheticSymbol), Category("種別 合成シンボル")>
    Public Property SyntheticSymbolSecurityLevel() As Integer

#End Region

End Class
End Namespace
