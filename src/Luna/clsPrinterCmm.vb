' Builds a label printer command stream and sends it to an output device. The constructor looks up
' the printer definition for the configured printer name and opens the device. PrintLabel then
' writes a header of setup commands specific to the printer type, one or more commands for each
' printable field on each selected face, and finally commands that set the copy count or trigger
' each copy. Every command goes through a sender that frames Shift_JIS bytes between STX and ETX,
' and each sender does nothing once the stop flag is set. Callers set Label, Layouts and Faces
' before PrintLabel and should check IsValid first. The shared members cache printer names and
' definitions across instances.
Option Explicit On
Option Strict On
Option Infer Off

Namespace Luna
Public Class clsPrinterCmm
    Implements IDisposable

    ''' <summary>
    ''' Definition for mprinter_name. It is created even when the name is unknown. Its PrtTypeId
    ''' picks the command dialect, and its options limit copy counts, extension images and field
    ''' numbering.
    ''' </summary>
    Private prt_def As clsPrinterCmmDef = Nothing
    ''' <summary>
    ''' Created only when the definition is recognised. It stays Nothing otherwise, which is why
    ''' Dispose tests it before closing.
    ''' </summary>
    Private out_dev As clsPrinterCmmDevice = Nothing
    Private mlabel_print As clsLabelPrint = Nothing

    Private mprinter_name As String = ""
    Private mdevice_name As String = ""
    ''' <summary>
    ''' Grayscale cutoff from 0 to 255. In get_line, a pixel whose luminance is at or below this
    ''' value becomes a black dot.
    ''' </summary>
    Private mbwthresh As Integer = 0

    ''' <summary>
    ''' True only when the definition is recognised and the device opened.
    ''' </summary>
    Private mvalid As Boolean = False
    ''' <summary>
    ''' Counts images refused by get_image_mode because every extension image slot was taken.
    ''' PrintLabel reports the count and lets the user cancel.
    ''' </summary>
    Private mimage_over_count As Integer = 0
    Private mlast_error As String = ""

    ''' <summary>
    ''' Reads the printer and device names from the label's printer info, then resolves the
    ''' threshold, the definition and the device, in that order.
    ''' </summary>
    Public Sub New(labelprint As clsLabelPrint)
        Dim lab_info As clsPrinterInfo
        Dim lab_bw_thresh As Single

        mlabel_print = labelprint

        lab_info = labelprint.Info.PrinterInfo
        With lab_info
            mprinter_name = .CmmPrinterName
            mdevice_name = .CmmDeviceName

            ' A per-label threshold from 0 to 1 takes priority. For example, 0.5 gives CInt(127.5)
            ' = 128. Any value outside that range, such as -1, falls back to the shared
            ' "prBwThrshold" setting, which is scaled the same way. CSng throws if that setting
            ' cannot be converted to a number.
            If .CmmBwThreshold >= 0 AndAlso .CmmBwThreshold <= 1 Then
                mbwthresh = CInt(.CmmBwThreshold * 255)     '個別設定を優先
            Else
                lab_bw_thresh = CSng(clsShared.ParentSettingItem("prBwThrshold")) '出力設定の標準
                mbwthresh = CInt(lab_bw_thresh * 255)
            End If
        End With

        prt_def = New clsPrinterCmmDef(mprinter_name)
        ' The device is opened only for a recognised definition. On either failure, mlast_error
        ' takes that object's message and mvalid stays False.
        If prt_def.PrtTypeId <> clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_INVALID Then
            out_dev = New clsPrinterCmmDevice(mprinter_name, mdevice_name)
            If out_dev.Open = True Then
                mvalid = True
            Else
                mlast_error = out_dev.GetLastError
            End If
        Else
            mlast_error = prt_def.GetLastError
        End If

    End Sub

    Public Function IsValid() As Boolean
        Return mvalid
    End Function

    ''' <summary>
    ''' Returns an empty string when construction succeeded.
    ''' </summary>
    Public Function GetLastError() As String
        Return mlast_error
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Managed cleanup runs at most once. The device is closed before it is disposed, and the
        ' definition reference is only dropped.
        If Not Me.disposedValue Then
            If disposing Then
                If prt_def IsNot Nothing Then
                    prt_def = Nothing
                End If
                If out_dev IsNot Nothing Then
                    out_dev.Close()
                    out_dev.Dispose()
                    out_dev = Nothing
                End If
            End If
        End If
        ' Set on every call, including calls with disposing False, so any later call does nothing.
        Me.disposedValue = True
    End Sub

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "クラス変数"
    ''' <summary>
    ''' Lazily built caches shared by all instances. Once filled, they are not reread from the
    ''' definitions.
    ''' </summary>
    Private Shared mcmm_printers As List(Of String) = Nothing
    Private Shared mcmm_prtdrfs As Dictionary(Of String, clsPrinterCmmDef) = Nothing


    '自分自身からアクセスできるようにしておく
    Public Shared Function CmmPrinterNames() As List(Of String)
        ' The first call fills the list through ReadPrtDefNames. Later calls return the same list
        ' object, so a caller that modifies it also changes the cache.
        If mcmm_printers Is Nothing Then
            mcmm_printers = New List(Of String)
            clsPrinterCmmDef.ReadPrtDefNames(mcmm_printers)
        End If
        Return mcmm_printers
    End Function

    Public Shared Function CmmPrinterDef(ByVal pname As String) As clsPrinterCmmDef
        ' Built once, with one definition per cached name. Dictionary.Add throws ArgumentException
        ' if two names are equal.
        If mcmm_prtdrfs Is Nothing Then
            mcmm_prtdrfs = New Dictionary(Of String, clsPrinterCmmDef)
            For Each strx As String In CmmPrinterNames()
                mcmm_prtdrfs.Add(strx, New clsPrinterCmmDef(strx))
            Next
        End If
        ' An unknown name returns Nothing rather than throwing.
        If mcmm_prtdrfs.ContainsKey(pname) Then
            Return mcmm_prtdrfs.Item(pname)
        End If
        Return Nothing
    End Function


#End Region

    ''' <summary>
    ''' The label being printed. PrintLabel reads it directly, so it must be set before printing.
    ''' </summary>
    Private mlabel As clsLabel = Nothing
    ''' <summary>
    ''' Face numbers to print, in order. With the default empty array, PrintLabel sends only the
    ''' header and the copy commands.
    ''' </summary>
    Private mfaces() As Integer = {}
    ''' <summary>
    ''' Indexed by face number in print_fields, so it needs an element at every index listed in
    ''' Faces.
    ''' </summary>
    Private mlayout() As ctlLayout = Nothing

    Public Property Label() As clsLabel
        Set(ByVal value As clsLabel)
            mlabel = value
        End Set
        Get
            Return mlabel
        End Get
    End Property

    Public Property Layouts() As ctlLayout()
        Set(ByVal value() As ctlLayout)
            mlayout = value
        End Set
        Get
            Return mlayout
        End Get
    End Property

    Public Property Faces() As Integer()
        Set(ByVal value() As Integer)
            mfaces = value
        End Set
        Get
            Return mfaces
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the definition's PrtDpi, so it needs the definition created by the constructor.
    ''' </summary>
    Public Function Resolution() As Single
        Return prt_def.PrtDpi()
    End Function

#Region "印刷"

    Private Const OPTION_MAX_FIELD As Short = 256            'WP300 の最大フィールド数

    ''' <summary>
    ''' Status codes passed to print_callback as printing progresses.
    ''' </summary>
    Public Const PSTS_START As Integer = 1                  '印刷状況通知メッセージ
    Public Const PSTS_STOP As Integer = 2
    Public Const PSTS_PAUSE As Integer = 3
    Public Const PSTS_RESUME As Integer = 4
    Public Const PSTS_UPDATE As Integer = 5
    Public Const PSTS_END As Integer = 6
    Public Const PSTS_MSG As Integer = 7
    Public Const PSTS_ERROR As Integer = 8

    ''' <summary>
    ''' Commands accepted by PrintAction. Their values match PSTS_STOP, PSTS_PAUSE and PSTS_ERROR.
    ''' </summary>
    Public Const PCMD_STOP As Integer = 2                   '印刷状況操作メッセージ
    Public Const PCMD_PAUSE As Integer = 3
    Public Const PCMD_ERROR As Integer = 8

    ''' <summary>
    ''' Image modes. get_image_mode returns only BLP_NO_IMAGE or BLP_NEW_IMAGE, and send_image_buf
    ''' sends data only for BLP_NEW_IMAGE.
    ''' </summary>
    Private Const BLP_NO_IMAGE As Integer = 0
    Private Const BLP_NEW_IMAGE As Integer = 1
    Private Const BLP_OLD_IMAGE As Integer = 2
    Private Const BLP_JP_IMAGE As Integer = 3

    ''' <summary>
    ''' Frame delimiters that every sender places around a command.
    ''' </summary>
    Private Const STX As Integer = 2
    Private Const ETX As Integer = 3

    ''' <summary>
    ''' px and py are positions times 10, the scale every command coordinate uses. dw and dh are the
    ''' bitmap's pixel size. bw is the locked bitmap's stride in bytes.
    ''' </summary>
    Private Structure T_IMAGE_PARAM
        Dim exmode As Integer
        Dim imgno As Integer
        Dim px As Integer
        Dim py As Integer
        Dim dw As Integer
        Dim dh As Integer
        Dim bw As Integer
    End Structure


    ''' <summary>
    ''' Run state. PrintAction can change these flags while PrintLabel is yielding through DoEvents,
    ''' and every sender checks print_stop.
    ''' </summary>
    Private print_end As Boolean
    Private print_stop As Boolean
    Private print_pause As Boolean
    Private print_error As Boolean
    Private print_err_msg As String
    Private print_req_cnt As Integer
    Private print_done_cnt As Integer

    Private field_over As Integer
    ''' <summary>
    ''' Last field number used. print_fields continues numbering from here, so numbers keep rising
    ''' across faces within one PrintLabel call.
    ''' </summary>
    Private field_idx As Integer
    ''' <summary>
    ''' Extension image slots used so far in this print. get_image_mode compares it with the
    ''' definition's limit.
    ''' </summary>
    Private eximg_idx As Integer
    Private reverse_idx As Integer
    ''' <summary>
    ''' These two counters cap DataMatrix and synthetic symbols at 5 each per print. They also give
    ''' those commands their own 01 to 05 numbering.
    ''' </summary>
    Private data_matrix_idx As Integer
    Private synthetic_symbol_idx As Integer

    Private fld_cnv() As Integer

    ''' <summary>
    ''' A field together with an extra offset. The offset stays (0, 0) except for children of a
    ''' block that is split up, where it is the block's location. That turns child coordinates
    ''' relative to the block into label coordinates.
    ''' </summary>
    Private Class cls_print_field
        Public Property Offset As PointF = New PointF(0, 0)
        Public Property Field As clsLayoutField

        Public Sub New(fld As clsLayoutField)
            Field = fld
        End Sub
    End Class


    Private rem_text As String

    ''' <summary>
    ''' Printable label area. print_labinfo sets Y to 0, sets the size from the label and, for
    ''' centred printers, shifts X. send_image_buf clips images against it.
    ''' </summary>
    Private label_rect As RectangleF

    ''' <summary>
    ''' 0 returns the requested count and 1 the count printed so far. Any other selector returns 0.
    ''' </summary>
    Public Function PrintCountGet(sel As Integer) As Integer
        Dim cnt As Integer
        Select Case sel
            Case 0
                cnt = print_req_cnt
            Case 1
                cnt = print_done_cnt
        End Select
        Return cnt
    End Function

    ''' <summary>
    ''' Pause toggles on each call. arg is converted with CStr only for PCMD_ERROR, so it should
    ''' then be the message text.
    ''' </summary>
    Public Sub PrintAction(cmd As Integer, arg As Object)
        Select Case cmd
            Case PCMD_STOP
                print_stop = True
            Case PCMD_PAUSE
                print_pause = Not print_pause
            Case PCMD_ERROR
                print_error = True
                print_err_msg = CStr(arg)
        End Select
    End Sub

    ''' <summary>
    ''' Returns True only when every requested copy finished without an error, stop or cancel. unit
    ''' is the batch size for printers that accept counts, and 0 means all copies at once. For
    ''' example, cnt 10 with unit 4 runs batches of 4, 4 and 2, pausing for confirmation between
    ''' them.
    ''' </summary>
    Public Function PrintLabel(frm As Form, cnt As Integer, unit As Integer) As Boolean
        Dim ret As Boolean = False
        Dim dix As Integer
        Dim face As Integer
        Dim dmsg As String
        Dim capt As String

        print_end = False                                   '終了フラグのクリア
        print_stop = False                                  '中止フラグのクリア
        print_pause = False                                 '一時停止フラグのクリア
        print_error = False                                 'エラーフラグのクリア
        print_req_cnt = cnt                                 '要求枚数の設定
        print_done_cnt = 0                                  '出力済み枚数のクリア
        field_over = 0                                      'フィールドオーバー数のクリア
        field_idx = 0                                       'フィールド番号のクリア
        eximg_idx = 0                                       '拡張フィールド番号のクリア
        reverse_idx = 0                                     '反転フィールド番号のクリア
        data_matrix_idx = 0                                 'DataMatrix 個数のクリア
        synthetic_symbol_idx = 0                            '合成シンボル 個数のクリア

        mimage_over_count = 0                               '画像使用数オーバーカウントのクリア

        ReDim fld_cnv(256)
        ' Dialog title built from the printer's display name, used by the overflow prompts below.
        capt = prt_def.PrtNameE & clsMessage.Text("印刷")   'ダイアログのタイトル

        ' The header and all field commands are sent before any copy is triggered. The overflow
        ' prompts below therefore run after that data has reached the device.
        print_callback(frm, PSTS_START, 0)                                  'スーパーバイザーへ通知
        '印刷データの作成
        print_labinfo(mlabel)                               'ヘッダーデータの作成
        For Each face In Faces
            print_fields(mlabel, face)                      '各面フィールドデータの作成
        Next
        print_fields_flush()                                '最後にバッファにある文字列を処理する

        ' Cancelling either prompt returns False without sending any copy-count command.
        If field_over > 0 Then
            dmsg = String.Format(clsMessage.Text("出力フィールド数がプリンターの最大フィールド数を {0} 件超えました\n\n印刷を続けますか", True), field_over)
            If MsgBox(dmsg, MsgBoxStyle.OkCancel, capt) <> MsgBoxResult.Ok Then
                print_callback(frm, PSTS_ERROR, clsMessage.Text("フィールド数超過"))
                Return ret
            End If
        End If
        If mimage_over_count > 0 Then
            dmsg = String.Format(clsMessage.Text("プリンター出力イメージ数を {0} 件超過しました\n\n一部のフィールドは印刷されません", True), mimage_over_count)
            If MsgBox(dmsg, MsgBoxStyle.OkCancel, capt) <> MsgBoxResult.Ok Then
                print_callback(frm, PSTS_ERROR, clsMessage.Text("イメージ数超過"))
                Return ret
            End If
        End If
        'プリンターによる出力ステータス
        If prt_def.PrtOption1(clsPrinterCmmDef.enPrtDefOption1.PRTDEF_OPT_PRTCNT) > 0 Then
            ' Single-shot path: one print_execute call for the whole count. print_done_cnt jumps
            ' to the requested count only after it returns without an error.
            If unit = 0 Then
                If print_stop = True Then
                    print_callback(frm, PCMD_STOP, 0)
                Else
                    print_callback(frm, PSTS_UPDATE, print_done_cnt)
                    print_execute(print_req_cnt)
                    If print_error = True Then
                        print_callback(frm, PSTS_ERROR, print_err_msg)
                    Else
                        print_done_cnt = print_req_cnt
                        print_callback(frm, PSTS_UPDATE, print_done_cnt)
                        print_callback(frm, PSTS_END, print_done_cnt)
                        ret = True
                    End If
                End If
            Else
                ' Batch path. m is the smaller of what remains and unit. Each batch is followed by
                ' EndDoc, and StartDoc reopens the document only when more copies remain.
                Dim n As Integer
                n = print_req_cnt
                Do While n > 0
                    If print_stop = True Then
                        print_callback(frm, PCMD_STOP, 0)
                        Exit Do
                    End If
                    print_callback(frm, PSTS_UPDATE, print_done_cnt)

                    Dim m As Integer
                    If n < unit Then
                        m = n
                    Else
                        m = unit
                    End If
                    print_execute(m)                        '印刷の実行
                    out_dev.EndDoc()                        'DocCloseのタイミングを持たせる

                    If print_error = True Then
                        print_callback(frm, PSTS_ERROR, print_err_msg)
                        Exit Do
                    Else
                        print_done_cnt += m
                        print_callback(frm, PSTS_UPDATE, print_done_cnt)
                    End If
                    ' n drops by unit rather than m, so the final batch always takes n to zero or
                    ' below. That leads to the completion message.
                    n -= unit
                    If n > 0 Then
                        dmsg = String.Format(clsMessage.Text("{0}/{1}枚 出力済みで停止中..."), print_done_cnt, print_req_cnt)
                        dmsg = dmsg & vbCrLf & clsMessage.Text("OK で出力を継続／キャンセルで中止")
                        If MsgBox(dmsg, MsgBoxStyle.OkCancel Or MsgBoxStyle.Information, clsMessage.Text("Luna 印刷～一時停止")) = MsgBoxResult.Cancel Then
                            print_callback(frm, PCMD_STOP, "")
                            Exit Do
                        End If
                    Else
                        dmsg = String.Format(clsMessage.Text("{0}枚 出力を完了しました"), print_req_cnt)
                        MsgBox(dmsg, MsgBoxStyle.Information, clsMessage.Text("Luna 印刷"))

                        print_callback(frm, PSTS_END, print_done_cnt)
                        ret = True
                    End If
                    If n > 0 Then
                        out_dev.StartDoc()
                    End If
                Loop
            End If
        Else
            ' Printers without a copy count get one print_execute(1) per copy. Each pass checks,
            ' in order: error, completion (dix beyond the requested count), pause and stop. dix is
            ' the 1-based number of the next copy.
            dix = 1
            Do
                print_callback(frm, PSTS_UPDATE, print_done_cnt)
                If print_error = True Then
                    print_callback(frm, PSTS_ERROR, print_err_msg)
                    Exit Do
                End If
                If dix > print_req_cnt Then                 '印刷が終わったらループを
                    print_callback(frm, PSTS_END, print_done_cnt)
                    ret = True
                    Exit Do
                End If

                If print_pause = True Then                  '印刷の一時停止をチェック
                    print_callback(frm, PSTS_PAUSE, dix)
                    '印刷の再開を待つ
                    Do While print_pause = True
                        Application.DoEvents()
                        If print_stop = True Then Exit Do
                    Loop
                    print_callback(frm, PSTS_RESUME, dix)
                End If

                If print_stop = True Then                   '印刷の中止をチェック
                    print_callback(frm, PSTS_STOP, dix)
                    Exit Do
                End If
                print_execute(1)                            '印刷の実行
                dix += 1
                print_done_cnt += 1
                ' Lets the UI process PrintAction calls between copies.
                System.Windows.Forms.Application.DoEvents()
            Loop
        End If
        ' When SepareteWhite is set, one form feed is sent after printing. print_feed sends
        ' nothing if printing was stopped.
        If mlabel.PrinterInfo.SepareteWhite > 0 Then
            print_feed(1)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Last head sent with an "h" command. print_labinfo resets it to 0, so the first field of a
    ''' print always selects its head explicitly.
    ''' </summary>
    Private head_no As Integer = 0

    ''' <summary>
    ''' Sends the setup commands for the printer type and prepares label_rect for clipping and
    ''' centring. A type not listed here sends no header, but the centring and head reset still
    ''' apply.
    ''' </summary>
    Private Sub print_labinfo(lab As clsLabel)
        Dim value As Integer
        Dim dix As Integer
        Dim lab_info As clsPrinterInfo        'ラベルサイズやプリンターのパラメーターを取得するため
        Dim dstr As String

        lab_info = lab.PrinterInfo

        With lab_info
            ' The label area always starts at (0, 0). Only X may move, below.
            label_rect.Location = New PointF(0, 0)
            label_rect.Size = lab.LabelInfo.Size

            Select Case prt_def.PrtTypeId
                Case clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_WP300
                    'FコマンドからXコマンドの直前までがシーケンシャルな関係
                    '前のコマンドは後に出現するコマンドのために有効で無ければならない

                    'フィールドデフォルト(メモリークリア)　★WP300の場合常にクリア
                    dstr = String.Format("F00{0:000}{1:000}{2:000}{3}", CInt(label_rect.Width), CInt(label_rect.Height), .Gap, prt_def.GetFieldIndex(prt_def.PrtFieldMax))
                    ' Field default: width and height are each padded to at least 3 digits, then
                    ' the gap and the field index of the printer's maximum field number. A 100 x
                    ' 50 label with gap 3 gives "F00100050003" followed by that index.
                    send_string(dstr)

                    'Wヘッド調整
                    dstr = "W"
                    ' Each head adjustment times 10 becomes a signed 4-character value. 2.0 gives
                    ' "0020" and -1.5 gives "-015".
                    For dix = 0 To 2
                        dstr = dstr & make_num_str(CInt(.HeadInfo(dix).HeadAdjust * 10), 4)
                    Next
                    'カット調整
                    dstr = String.Format("{0}{1}{2:00}", dstr, make_num_str(CInt(.CutAdjust * 10), 4), .CutCount)
                    ' Cut adjustment, in the same signed 4-character form, followed by a 2-digit
                    ' cut count.
                    send_string(dstr)

                    'ヘッドエネルギーレベル
                    If .HeadCountFront + .HeadCountBack = 4 Then
                        '印字履歴
                        dstr = "w" & make_num_str(CInt(.HeadInfo(3).HeadAdjust * 10), 4)
                        ' Sent only with four heads. The fourth head's energy and print history
                        ' are sent as 29 minus the value. Under the ELIMIT option, energy is
                        ' capped at 6 and history is limited to 10 to 16. For example, history 20
                        ' is clamped to 16 and sent as "13".
                        value = .HeadInfo(3).HeadEnergy
                        If prt_def.PrtOption1(clsPrinterCmmDef.enPrtDefOption1.PRTDEF_OPT_ELIMIT) <> 0 Then
                            value = If(value > 6, 6, value)
                        End If
                        dstr = String.Format("{0}{1:00}", dstr, 29 - value)
                        value = .HeadInfo(3).HeadHistory
                        If prt_def.PrtOption1(clsPrinterCmmDef.enPrtDefOption1.PRTDEF_OPT_ELIMIT) <> 0 Then
                            value = If(value > 16, 16, If(value < 10, 10, value))
                        End If
                        dstr = String.Format("{0}{1:00}", dstr, 29 - value)
                        dstr = dstr & If(.HeadInfo(3).HeadUpDown = True, "1", "0")
                        send_string(dstr)
                    End If

                    'ベルトスピード、駆動タイプ、逆転時間
                    dstr = String.Format("X{0:000}{1:0}{2:0}", .PrtSpeed, CInt(.StopMode), If(.SepareteWhite = 0, 0, .SepareteWhite - 1))

                    ' Energy for heads 1 to 3, each as 2 digits of 29 minus the value. For
                    ' example, energy 4 is sent as "25".
                    For dix = 0 To 2	' メインヘッドエネルギーレベル
                        value = .HeadInfo(dix).HeadEnergy
                        If prt_def.PrtOption1(clsPrinterCmmDef.enPrtDefOption1.PRTDEF_OPT_ELIMIT) <> 0 Then
                            value = If(value > 6, 6, value)
                        End If
                        dstr = String.Format("{0}{1:00}", dstr, 29 - value)
                    Next

                    ' History for heads 1 to 3, with the same 29-minus encoding and ELIMIT range
                    ' as the fourth head.
                    For dix = 0 To 2	' メインヘッド印字履歴タイプ
                        value = .HeadInfo(dix).HeadHistory
                        If prt_def.PrtOption1(clsPrinterCmmDef.enPrtDefOption1.PRTDEF_OPT_ELIMIT) <> 0 Then
                            value = If(value > 16, 16, If(value < 10, 10, value))
                        End If
                        dstr = String.Format("{0}{1:00}", dstr, 29 - value)
                    Next
                    dstr = String.Format("{0}{1:000}", dstr, .HeadTestCount)

                    ' Only heads 2 and 3 get an up/down flag here. The fourth head's flag was sent
                    ' in the "w" command.
                    For dix = 1 To 2	' メインヘッドアップダウンチェック
                        dstr = dstr & If(.HeadInfo(dix).HeadUpDown = True, "1", "0")
                    Next
                    send_string(dstr)

                    'マーク印字 on/off, 横幅, 高さ指定(幅×高さのバーコードすべて)
                    If .MarkPrint AndAlso .MarkWidth > 0 AndAlso .MarkHeight > 0 Then
                        ' Y1 only when mark printing is on and both width and height are positive.
                        ' The position and size are still sent with Y0, each times 10, so MarkPos
                        ' 12.5 becomes "0125".
                        dstr = "Y1"
                    Else
                        dstr = "Y0"
                    End If
                    dstr = String.Format("{0}{1:0000}{2:000}{3:000}", dstr, CInt(.MarkPos * 10), CInt(.MarkWidth * 10), CInt(.MarkHeight * 10))
                    send_string(dstr)
                Case clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_JP300
                    ' Strobe timing is sent as 29 minus the value, with no limit applied.
                    value = .PrtStrobe                      '印刷パルスタイミング
                    dstr = String.Format("s{0:00}", 29 - value)
                    send_string(dstr)

                    ' Latch width is capped at 10 under ELIMIT, then sent as 29 minus the value.
                    value = .PrtLatch                       'ラッチパルス幅
                    If prt_def.PrtOption1(clsPrinterCmmDef.enPrtDefOption1.PRTDEF_OPT_ELIMIT) <> 0 Then
                        value = If(value > 10, 10, value)
                    End If
                    dstr = String.Format("l{0:00}", 29 - value)
                    send_string(dstr)

                    dstr = String.Format("t{0:0}{1:0}", CInt(.TagType), .TagEject)     'タグ設定
                    send_string(dstr)

                    'fコマンドは常にクリア(メモリーが32KBしかないらしい)
                    dstr = String.Format("f00{0:000}{1:000}{2}", CInt(label_rect.Width), CInt(label_rect.Height), prt_def.GetFieldIndex(prt_def.PrtFieldMax))
                    ' Field default without a gap. Here it is sent after the strobe, latch and tag
                    ' settings.
                    send_string(dstr)
                Case clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_BLP777
                    'フィールドデフォルト(メモリークリア)
                    dstr = String.Format("F00{0:000}{1:000}{2:000}{3}", CInt(label_rect.Width), CInt(label_rect.Height), CInt(.GapBLP * 10), prt_def.GetFieldIndex(prt_def.PrtFieldMax))
                    send_string(dstr)
                    ' Label and cut adjustments times 10 as signed 4-character values, then a
                    ' 2-digit cut count and a 2-digit cut feed.
                    dstr = String.Format("W{0}{1}{2:00}{3:00}", make_num_str(CInt(.LabelAdjustBLP * 10), 4), make_num_str(CInt(.CutAdjustBLP * 10), 4), .CutCountBLP, .CutFeedBLP)
                    send_string(dstr)
                    'スピード、ストローブタイミング、レベル
                    dstr = String.Format("A{0:00}{1:00}{2:00}", .PrtSpeedBLP, .PrtStrobeBLP, .PrtLevelBLP)
                    send_string(dstr)
            End Select

            ' Centres the label in the printable width. An area of 104 and a label of 80 give X =
            ' 12. print_fields adds the same shift to its field offsets.
            If prt_def.PrtFlagCenter = True Then
                label_rect.X = (prt_def.PrtAreaX(1) - label_rect.Width) / 2
            End If
            head_no = 0 'ヘッドバンクリセット

        End With
    End Sub

    ''' <summary>
    ''' Emits the fields of one face. Faces 0 and 2 use the label's X/Y offsets and map heads as
    ''' face 0. Face 1 uses no offset and maps heads as face 1. Any other number is ignored. Layers
    ''' go from Layout to Layout4, each collected then emitted. Field numbers start after field_idx
    ''' and are advanced by the output functions.
    ''' </summary>
    Private Sub print_fields(lab As clsLabel, fidx As Integer)
        Dim lab_info As clsPrinterInfo = lab.PrinterInfo
        Dim sv_offset As PointF
        Dim label_face As clsPrinterCmmDef.enFaceNumber
        Dim lab_field As clsLayoutField
        Dim dix As Integer = field_idx + 1
        Dim dp As PointF
        Dim head_cur As Integer
        Dim head_name As Integer
        Dim prt_flag As Boolean
        Dim adj_x As Single

        Dim prt_flist As List(Of cls_print_field)
        Dim prt_field As cls_print_field

        Dim label_size As SizeF
        Dim offset As SizeF

        Select Case fidx
            Case 0, 2
                sv_offset = New PointF(lab_info.OffsetX, lab_info.OffsetY)
                label_face = clsPrinterCmmDef.enFaceNumber.FLD_FACE_0
            Case 1
                sv_offset = New PointF(0, 0)
                label_face = clsPrinterCmmDef.enFaceNumber.FLD_FACE_1
            Case Else
                Exit Sub
        End Select

        ' Repeats the centring shift from print_labinfo, because field positions are built from
        ' this offset rather than from label_rect.X.
        If prt_def.PrtFlagCenter = True Then
            sv_offset.X = sv_offset.X + (prt_def.PrtAreaX(1) - label_rect.Width) / 2
        End If

        For laynum As clsLabel.enLayer = clsLabel.enLayer.Layout To clsLabel.enLayer.Layout4
            prt_flist = New List(Of cls_print_field)
            ' Uses the layout at index fidx, so face 2 has its own layout while taking face-0
            ' offsets and head mapping.
            For Each lab_field In mlayout(fidx).ActiveFace()(laynum).Fields

                With lab_field
                    If .Print = False Then Continue For
                    prt_field = New cls_print_field(lab_field)
                    prt_flag = True

                    ' A block whose printable children all use the block's head is emitted as one
                    ' field. If any printable child uses a different head, each printable child is
                    ' emitted on its own, offset by the block's location, and the block itself is
                    ' dropped.
                    If .Type = clsLayoutField.enFieldType.Block Then
                        '全てのフィールドが同じヘッドカラーなら、ブロック自体を出力
                        '異なるヘッドカラーを含んでいるなら、デザインされたまま出力
                        For Each chg_block As clsLayoutField In .Block.Fields
                            With chg_block
                                If .Print = False Then Continue For
                                If .PrintHead <> lab_field.PrintHead Then
                                    prt_flag = False
                                    Exit For
                                End If
                            End With
                        Next
                        If prt_flag = False Then
                            For Each chg_block As clsLayoutField In .Block.Fields
                                With chg_block
                                    If .Print = False Then Continue For
                                    Dim prt_rec As New cls_print_field(chg_block)
                                    prt_rec.Offset = lab_field.Location
                                    prt_flist.Add(prt_rec)
                                End With
                            Next
                        End If
                    End If
                    If prt_flag = True Then
                        prt_flist.Add(prt_field)
                    End If
                End With
            Next
            For Each prt_rec As cls_print_field In prt_flist
                ' Stop ends only this layer's loop. The remaining layers still run, but their
                ' senders send nothing.
                If print_stop = True Then Exit For
                With prt_rec.Field

                    ' head_select may send an "h" command before this field's own commands, so
                    ' head changes follow field order.
                    head_cur = head_select(lab, label_face, .PrintHead)

                    adj_x = 0
                    ' Heads 2 to 4 take their X adjustment from HeadInfo(head - 1), so head 3 uses
                    ' HeadInfo(2). Head 1 and unmapped heads get no adjustment.
                    If head_cur >= 2 And head_cur <= 4 Then
                        adj_x = lab_info.HeadInfo(head_cur - 1).HeadXadjust
                    End If
                    ' label_size only matters for rotations other than Dir0. Every call below
                    ' passes Dir0.
                    label_size = New SizeF(lab_info.PaperWidth, lab_info.PaperHeight)
                    offset = New SizeF(prt_rec.Offset.X + sv_offset.X + adj_x, prt_rec.Offset.Y + sv_offset.Y)

                    ' prt_flag True means no printer command covered the field, so the field's
                    ' Bitmap is sent as an image at the end.
                    prt_flag = True
                    Select Case .Type
                        Case clsLayoutField.enFieldType.Barcode
                            dp = rotate_field(prt_rec.Field.Location, clsPrinterInfo.enPrinterDirection.Dir0, label_size, offset)
                            If output_barcode(dix, prt_rec.Field, dp) = True Then
                                prt_flag = False
                            End If
                        Case clsLayoutField.enFieldType.Shape
                            If output_shape(dix, prt_rec.Field, offset) = True Then
                                prt_flag = False
                            End If
                        Case clsLayoutField.enFieldType.GridImage
                            ' With an overlay, both layered bitmaps are sent at the field's outer
                            ' area. The second is sent after selecting Head2, with that head's own
                            ' X adjustment. Without either bitmap, the field falls through to its
                            ' single Bitmap.
                            If prt_rec.Field.GridOverlayStyle <> clsLayoutField.enGridOverlay.No Then
                                If prt_rec.Field(0) IsNot Nothing AndAlso prt_rec.Field(1) IsNot Nothing Then
                                    dp = rotate_field(prt_rec.Field.AreaOutsideMM.Location, clsPrinterInfo.enPrinterDirection.Dir0, label_size, offset)
                                    output_bitmap(prt_rec.Field(0), dp)
                                    head_name = head_select(lab, label_face, clsPrinterInfo.enPrinterHead.Head2)

                                    adj_x = 0
                                    If head_name >= 2 And head_name <= 4 Then
                                        adj_x = lab_info.HeadInfo(head_name - 1).HeadXadjust
                                    End If

                                    offset = New SizeF(prt_rec.Offset.X + sv_offset.X + adj_x, prt_rec.Offset.Y + sv_offset.Y)
                                    dp = rotate_field(prt_rec.Field.AreaOutsideMM.Location, clsPrinterInfo.enPrinterDirection.Dir0, label_size, offset)
                                    output_bitmap(prt_rec.Field(1), dp)
                                    prt_flag = False
                                End If
                            End If
                        Case clsLayoutField.enFieldType.Rfid
                            dp = rotate_field(prt_rec.Field.Location, clsPrinterInfo.enPrinterDirection.Dir0, label_size, offset)
                            If output_rfid(dix, prt_rec.Field, dp) = True Then
                                prt_flag = False
                            End If
                        Case clsLayoutField.enFieldType.SyntheticSymbol
                            dp = rotate_field(prt_rec.Field.Location, clsPrinterInfo.enPrinterDirection.Dir0, label_size, offset)
                            If output_synthetic_symbol(dix, prt_rec.Field, dp) = True Then
                                prt_flag = False
                            End If
                    End Select
                    ' The fallback image uses the outer area location and takes an extension image
                    ' slot. It is skipped if no slot is left.
                    If prt_flag = True AndAlso prt_rec.Field.Bitmap IsNot Nothing Then
                        dp = rotate_field(prt_rec.Field.AreaOutsideMM.Location, clsPrinterInfo.enPrinterDirection.Dir0, label_size, offset)
                        output_bitmap(prt_rec.Field.Bitmap, dp)
                    End If

                End With
            Next
        Next
        ' Keeps the last used number so the next face continues from it.
        field_idx = dix - 1
    End Sub


    ''' <summary>
    ''' Maps a label position to the printer direction, then adds the offset. With a label width of
    ''' 100, Dir1 turns (10, 20) into (20, 90), and Dir2 turns it into (90, height - 20).
    ''' </summary>
    Private Function rotate_field(pos As PointF, dir As clsPrinterInfo.enPrinterDirection, labsize As SizeF, offset As SizeF) As PointF
        Dim ptx As PointF

        Select Case dir
            Case clsPrinterInfo.enPrinterDirection.Dir0
                ptx = pos
            Case clsPrinterInfo.enPrinterDirection.Dir1
                ptx = New PointF(pos.Y, labsize.Width - pos.X)
            Case clsPrinterInfo.enPrinterDirection.Dir2
                ptx = New PointF(labsize.Width - pos.X, labsize.Height - pos.Y)
            Case clsPrinterInfo.enPrinterDirection.Dir3
                ptx = New PointF(labsize.Height - pos.Y, pos.X)
        End Select
        Return PointF.Add(ptx, offset)
    End Function

    ''' <summary>
    ''' Hands out extension image slots 1, 2 and so on up to the definition's IMGEXT limit. With a
    ''' limit of 3, the fourth request returns BLP_NO_IMAGE and increments mimage_over_count. imgno
    ''' is assigned only when a slot is granted.
    ''' </summary>
    Private Function get_image_mode(ByRef imgno As Integer) As Integer
        Dim ret As Integer

        If eximg_idx < prt_def.PrtOption1(clsPrinterCmmDef.enPrtDefOption1.PRTDEF_OPT_IMGEXT) Then
            eximg_idx += 1
            imgno = eximg_idx
            ret = BLP_NEW_IMAGE
        Else
            mimage_over_count += 1
            ret = BLP_NO_IMAGE
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Maps a colour head to a printer head number through the definition. An "h" command is sent
    ''' only when the number is positive and differs from the last one sent, so consecutive fields
    ''' on one head share a single selection.
    ''' </summary>
    Private Function head_select(label As clsLabel, face As clsPrinterCmmDef.enFaceNumber, phead As clsPrinterInfo.enPrinterHead) As Integer
        Dim hno As Integer

        hno = prt_def.ColorToHead(label, face, phead)

        If hno > 0 Then
            If head_no <> hno Then
                head_no = hno
                Dim dstr As String
                ' With an empty format, the number is written as plain digits, so head 2 gives
                ' "h2".
                dstr = "h" & Format(hno, "")
                send_string(dstr)
            End If
        End If
        Return hno
    End Function

    ''' <summary>
    ''' 印刷関連イベントの通知
    ''' </summary>
    Private Sub print_callback(frm As Form, sts As Integer, arg As Object)

    End Sub

    Private Sub print_fields_flush()

    End Sub

    ''' <summary>
    ''' Returns True when a printer barcode command was sent and fno advanced. It returns False, so
    ''' the caller prints the field's bitmap, when BarcodeCmm is empty or when no size or
    ''' readable-text code was chosen for the type and printer, for example Code93 on BLP777.
    ''' </summary>
    Private Function output_barcode(ByRef fno As Integer, fld As clsLayoutField, pt As PointF) As Boolean
        Dim ret As Boolean = False
        With fld
            Dim lp_size As Char = Nothing
            Dim lp_human As Char = Nothing
            Dim data_sep As Integer = 0

            If .BarcodeCmm.Length = 0 Then Return ret

            Select Case .BarcodeType
                Case clsLayoutField.enFieldBarcodeType.JAN
                    Select Case .BarcodeJanSize
                        Case clsLayoutField.enFieldBarcodeJanSize.Normal
                            ' Text longer than 8 characters selects one code pair, and shorter
                            ' text the other.
                            lp_size = If(.BarcodeText.Length > 8, "6"c, "7"c)
                        Case clsLayoutField.enFieldBarcodeJanSize.Reduction
                            lp_size = If(.BarcodeText.Length > 8, "4"c, "5"c)
                        Case clsLayoutField.enFieldBarcodeJanSize.Auto
                            ' Auto: a set width below 28 forces the reduced size. Otherwise a zoom
                            ' above 80 selects normal through the GoTo. Anything else falls to
                            ' reduced, so width 0 with zoom 100 gives normal, and width 20 gives
                            ' reduced.
                            If .BarcodeWidth > 0 AndAlso .BarcodeWidth < 28 Then
                            ElseIf .BarcodeZoom > 80 Then
                                lp_size = If(.BarcodeText.Length > 8, "6"c, "7"c)
                                GoTo jan_size
                            End If
                            lp_size = If(.BarcodeText.Length > 8, "4"c, "5"c)
jan_size:
                    End Select
                    ' The readable-text code depends on both the Hige flag and whether
                    ' human-readable text is shown.
                    If .BarcodeHige = True Then
                        lp_human = If(.BarcodeHuman = True, "3"c, "1"c)
                    Else
                        lp_human = If(.BarcodeHuman = True, "4"c, "2"c)
                    End If

                    ' When enabled, the field's text and its length are passed to the JAN check
                    ' digit routine.
                    If .BarcodeCheckDigit = True Then
                        Wings.CheckDigit.CheckDigitJan(.BarcodeText, .BarcodeText.Length)
                    End If
                Case clsLayoutField.enFieldBarcodeType.UPC
                    Select Case prt_def.PrtTypeId
                        ' On this printer the size code is fixed at "0", and the size setting
                        ' picks the readable-text code instead, with the same Auto rule as JAN.
                        Case clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_BLP777
                            lp_size = "0"c
                            Select Case .BarcodeJanSize
                                Case clsLayoutField.enFieldBarcodeJanSize.Normal
                                    lp_human = If(.BarcodeHuman = True, "3"c, "1"c)
                                Case clsLayoutField.enFieldBarcodeJanSize.Reduction
                                    lp_human = If(.BarcodeHuman = True, "4"c, "2"c)
                                Case clsLayoutField.enFieldBarcodeJanSize.Auto
                                    If .BarcodeWidth > 0 AndAlso .BarcodeWidth < 28 Then
                                    ElseIf .BarcodeZoom > 80 Then
                                        lp_human = If(.BarcodeHuman = True, "3"c, "1"c)
                                        Exit Select
                                    End If
                                    lp_human = If(.BarcodeHuman = True, "4"c, "2"c)
                            End Select
                        Case Else
                            Select Case .BarcodeJanSize
                                Case clsLayoutField.enFieldBarcodeJanSize.Normal
                                    lp_size = If(.BarcodeText.Length > 8, "D"c, "E"c)
                                Case clsLayoutField.enFieldBarcodeJanSize.Reduction
                                    lp_size = If(.BarcodeText.Length > 8, "B"c, "C"c)
                                Case clsLayoutField.enFieldBarcodeJanSize.Auto
                                    If .BarcodeWidth > 0 AndAlso .BarcodeWidth < 28 Then
                                    ElseIf .BarcodeZoom > 80 Then
                                        lp_size = "D"c
                                        Exit Select
                                    End If
                                    lp_size = "B"c
                            End Select
                            If .BarcodeHige = True Then
                                lp_human = If(.BarcodeHuman = True, "3"c, "1"c)
                            Else
                                lp_human = If(.BarcodeHuman = True, "4"c, "2"c)
                            End If
                    End Select
                    If .BarcodeCheckDigit = True Then
                        Wings.CheckDigit.CheckDigitUpc(.BarcodeText, .BarcodeText.Length)
                    End If
                Case clsLayoutField.enFieldBarcodeType.Code39
                    'CodeBarの2バイト目に ':', '4'～'9' を指定するとチェックディジットが自動的に追加されて印刷される
                    lp_size = "9"c
                    ' For these types, the second command parameter is the first character of
                    ' BarcodeCmm, so that field carries a per-type option rather than a
                    ' readable-text flag.
                    lp_human = .BarcodeCmm.Chars(0)
                Case clsLayoutField.enFieldBarcodeType.CodeBar
                    lp_size = "8"c
                    lp_human = .BarcodeCmm.Chars(0)
                Case clsLayoutField.enFieldBarcodeType.Code128
                    Select Case .BarcodeCodeSet
                        Case clsLayoutField.enFieldBarcodeCodeSets.CodeSetA
                            lp_size = ";"c
                        Case clsLayoutField.enFieldBarcodeCodeSets.CodeSetB
                            lp_size = ":"c
                        Case clsLayoutField.enFieldBarcodeCodeSets.CodeSetC
                            lp_size = "<"c
                        Case Else
                            lp_size = "S"c
                    End Select
                    lp_human = .BarcodeCmm.Chars(0)
                Case clsLayoutField.enFieldBarcodeType.ITF
                    '以下は "印字"ではなく、"ITF"の2バイト目入力値
                    lp_size = "3"c
                    lp_human = .BarcodeCmm.Chars(0)
                Case clsLayoutField.enFieldBarcodeType.Code93
                    Select Case prt_def.PrtTypeId
                        Case clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_BLP777
                        Case Else
                            lp_size = "="c
                            lp_human = .BarcodeCmm.Chars(0)
                            ' Rewrites the field's own BarcodeText into the printer's form. The
                            ' converted text stays in the field after printing.
                            .BarcodeText = clsBarCode93.MakeCmmText(.BarcodeText)
                    End Select
                Case clsLayoutField.enFieldBarcodeType.DataBar
                    Select Case prt_def.PrtTypeId
                        Case clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_BLP777
                            ' BLP777 takes its type code from BarcodeDataBarTypeBLP. Other
                            ' printers use the character whose code is the DataBar type value.
                            lp_size = .BarcodeDataBarTypeBLP
                        Case Else
                            lp_size = Chr(.BarcodeDataBarType)
                    End Select
                    lp_human = .BarcodeCmm.Chars(0)
                    data_sep = .BarcodeDataBarSeparator
                    ' Only plain DataBar, Stacked Omni and Limited are checked. Stacked and any
                    ' other type skip the checks. A failed check is recorded in the label's error
                    ' list and copied to the print info, but the command is still sent.
                    Select Case .BarcodeDataBarType
                        Case clsLayoutField.enFieldBarcodeDataBarType.DataBar
                        Case clsLayoutField.enFieldBarcodeDataBarType.DataBarStacked
                            GoTo bar_end
                        Case clsLayoutField.enFieldBarcodeDataBarType.DataBarStackedOmni
                        Case clsLayoutField.enFieldBarcodeDataBarType.DataBarLimited
                        Case Else
                            GoTo bar_end
                    End Select
                    ' An 18-character text such as "(01)" followed by 14 digits passes both
                    ' checks.
                    If .BarcodeText.Length <> 18 Then
                        Label.ErrorListAdd(True, String.Format(clsMessage.Text("{0} の内容は18桁固定です"), .BarcodeDataBarType), .BarcodeText)
                        ' Copies the entry just added to the label's error list into the print
                        ' info's list at index 0.
                        mlabel_print.Info.ErrorListAdd(0, Label.ErrorList.GetRange(Label.ErrorList.Count - 1, 1))
                    End If
                    If .BarcodeText.Length < 4 OrElse .BarcodeText.Substring(0, 4) <> "(01)" Then
                        Label.ErrorListAdd(True, String.Format(clsMessage.Text("{0} のアプリケーション識別子は(01)のみ使用できます"), .BarcodeDataBarType), .BarcodeText)
                        mlabel_print.Info.ErrorListAdd(0, Label.ErrorList.GetRange(Label.ErrorList.Count - 1, 1))
                    End If
bar_end:
                Case clsLayoutField.enFieldBarcodeType.DataMatrix
                    ' Delegates without using fno, because DataMatrix commands carry their own 01
                    ' to 05 numbering.
                    Return output_data_matrix(fld, pt)
                Case clsLayoutField.enFieldBarcodeType.TwoOfFive
                    'CodeBarの2バイト目に ':'を指定するとチェックディジットが自動的に追加されて印刷される
                    lp_size = Chr(.Barcode2of5Type)
                    lp_human = .BarcodeCmm.Chars(0)
            End Select

            Dim dstr As String
            ' Char Nothing is character code 0, so both codes must have been assigned by the cases
            ' above.
            If lp_size <> Nothing AndAlso lp_human <> Nothing Then
                ' Uses the text with start and stop characters. Its length goes into the 2-digit
                ' length field, and the whole text is sent in the data command.
                Dim dtext As String = fld.BarCodeTextWithStartStopChar
                Dim dix As String = prt_def.GetFieldIndex(fno)
                Dim dlen As Integer = dtext.Length
                Dim dirr As Integer = prt_def.PrtAngleToDir(.Angle)
                Dim bheight As Integer = CInt(.BarcodeHeight)

                ' Positions are times 10 and rounded, so 12.34 becomes 123. The field command
                ' holds the index, X, Y, length, type code, readable-text code, direction digit, a
                ' 3-digit DataBar separator (0 for other types) and a 2-digit height.
                Dim dpos As Point = New Point(CInt(pt.X * 10), CInt(pt.Y * 10))
                dstr = String.Format("F{0}{1:0000}{2:0000}{3:00}B{4}{5}{6:0}{7:000}{8:00}", dix, dpos.X, dpos.Y, dlen, lp_size, lp_human, dirr, data_sep, bheight)
                send_string(dstr)
                dstr = String.Format("D{0}{1}", dix, dtext.Substring(0, dlen))
                send_string(dstr)
                ' Only a sent barcode consumes a field number.
                fno += 1
                ret = True
            End If
        End With
        Return ret
    End Function

    ''' <summary>
    ''' RFID
    ''' </summary>
    Private Function output_rfid(ByRef fno As Integer, fld As clsLayoutField, pt As PointF) As Boolean
        ' Sends an RFID setup command, then one data command that joins bank writes, an optional
        ' lock and an optional kill. fno_text is always 1 and fno is not advanced, so every RFID
        ' field uses slot 01 and no field number.
        Dim ret As Boolean = False

        With fld
            Dim kill_pw As UInteger
            Dim lock_pw As UInteger

            ' Position and size are times 10, the same scale as the printed fields.
            Dim pos As Point = New Point(CInt(pt.X * 10), CInt(pt.Y * 10))
            Dim size As Size = New Size(CInt(.Width * 10), CInt(.Height * 10))

            Dim fno_text As Integer = 1

            lock_pw = 0
            kill_pw = 0

            Dim dtext As String

            'フィールド設定
            dtext = String.Format("c{0:00}{1:0000}{2:0000}{3:0000}{4:0000}", fno_text, pos.X, pos.Y, size.Width, size.Height)

            'UHF設定
            dtext = dtext & String.Format("{0:00}{1:0}{2:0}{3:X4}{4:X4}{5:X4}{6:X4}{7:0000}40", .RfidChannel, If(.RfidFHSS, 1, 0), If(.RfidLBT, 1, 0),
                                          .RfidRT, .RfidIT, .RfidCST, .RfidRFL, .RfidTxPower)
            ' Adds the hopping mode, hopping enable flag, modulation, select mode and a 2-digit
            ' retry count to the settings already built.
            dtext = dtext & String.Format("{0:0}{1:0}{2:0}{3:0}{4:00}00",
                                      CInt(.RfidHopping), If(.RfidHoppingEnable, 1, 0), CInt(.RfidModulation), CInt(.RfidSelect), .RfidRetryCount)
            ' RFID commands are sent with a checksum byte.
            send_string_cd(dtext)

            '書き込みデータ生成

            UInteger.TryParse(.RfidKillPassword, Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.CurrentCulture, kill_pw)
            ' Passwords are parsed as hex. Text that does not parse leaves the value at 0.
            UInteger.TryParse(.RfidAccessPassword, Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.CurrentCulture, lock_pw)

            dtext = ""
            ' Banks are written in the order EPC (1), user (3), TID (2) and reserved (0), each
            ' with the access password. A bank whose packet builder returns an empty string adds
            ' nothing.
            dtext = dtext & make_rfid_write_packet(lock_pw, 1, .RfidEPCAddress, .RfidEPCLength, .RfidEPC, .RfidMcsMode)
            dtext = dtext & make_rfid_write_packet(lock_pw, 3, .RfidUserAddress, .RfidUserLength, .RfidUserData, .RfidMcsMode)
            dtext = dtext & make_rfid_write_packet(lock_pw, 2, .RfidTIDAddress, .RfidTIDLength, .RfidTID, .RfidMcsMode)
            dtext = dtext & make_rfid_write_packet(lock_pw, 0, .RfidReservedAddress, .RfidReservedLength, .RfidReserved, .RfidMcsMode)

            ' Lock settings are sent only with an 8-character access password and only if at least
            ' one lock is set. Each area gets a 2-bit action at its bit position plus a mask 10
            ' bits higher.
            If .RfidAccessPassword.Length = 8 Then
                Dim st_bit As UInteger
                st_bit = 0
                st_bit = st_bit Or make_rfid_payload_bit(.RfidKillPasswordLock, 8)
                st_bit = st_bit Or make_rfid_payload_bit(.RfidAccessPasswordLock, 6)
                st_bit = st_bit Or make_rfid_payload_bit(.RfidEPCLock, 4)
                st_bit = st_bit Or make_rfid_payload_bit(.RfidTIDLock, 2)
                st_bit = st_bit Or make_rfid_payload_bit(.RfidUserDataLock, 0)
                If st_bit <> 0 Then
                    dtext = dtext & String.Format(":LOCK:{0:X8}:{1:X5}", lock_pw, st_bit)
                End If
            End If
            ' A kill is sent only for an 8-character kill password that parsed to a non-zero
            ' value.
            If .RfidKillPassword.Length = 8 Then
                If kill_pw <> 0 Then
                    dtext = dtext & String.Format(":KILL:{0:X8}", kill_pw)
                End If
            End If

            If dtext.Length > 0 Then
                ' The payload length is written as 4 hex digits, so a 30-character payload is
                ' framed as "d01:001E" followed by the payload and a closing colon.
                Dim send_text As String = String.Format("d{0:00}:{1:X4}{2}:", fno_text, dtext.Length, dtext)
                send_string_cd(send_text)
                ret = True
            End If

        End With
        Return ret
    End Function

    ''' <summary>
    ''' Returns the low two bits of the lock value at bit, plus a mask at bit + 10. The mask is 2
    ''' for Unlocked and Locked and 3 for the permanent states. For bit 4 with mask 2, the mask part
    ''' is 2 &lt;&lt; 14 = &amp;H8000. None returns 0.
    ''' </summary>
    Private Function make_rfid_payload_bit(flag As clsLayoutField.enFieldRfIdLock, bit As Integer) As UInteger
        Dim ret As UInteger = 0
        If flag <> clsLayoutField.enFieldRfIdLock.None Then
            Dim mask As UInteger = 0
            Select Case flag
                Case clsLayoutField.enFieldRfIdLock.UnLocked, clsLayoutField.enFieldRfIdLock.Locked
                    mask = 2
                Case clsLayoutField.enFieldRfIdLock.PermaUnLocked, clsLayoutField.enFieldRfIdLock.PermaLocked
                    mask = 3
            End Select
            ret = (mask << (bit + 10)) Or (CUInt(flag And 3) << bit)
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Builds one write packet, or an empty string when there is nothing to write. adr is a string,
    ''' so the X4 format does not apply and the address is inserted as given.
    ''' </summary>
    Private Function make_rfid_write_packet(apw As UInteger, bank As Integer, adr As String, len As Integer, txt As String, mcs As Boolean) As String
        Dim ret As String = ""
        Dim mtxt As String = txt
        ' In MCS mode the text is sent unchanged with the given length, and only when that length
        ' is positive.
        If mcs = True Then
            If len > 0 Then
                ret = String.Format(":WRITE:{0:X8}:{1:X1}:{2:X4}:{3:X4}:{4}", apw, bank, adr, len, mtxt)
            End If
        Else
            Dim mlen As Integer
            ' Otherwise the text is cut to an even length. A negative len means half that length,
            ' and the text is then padded with "0" or cut to exactly len * 2 characters. "ABCDE"
            ' gives "ABCD" with length 2 when len is -1, "ABCD00" when len is 3, "AB" when len is
            ' 1, and nothing when len is 0.
            If mtxt.Length Mod 2 <> 0 Then
                mtxt = mtxt.Substring(0, mtxt.Length - 1)
            End If
            If len < 0 Then
                mlen = mtxt.Length \ 2
            Else
                mlen = len
            End If
            If mlen > 0 Then
                Dim ds As Integer = mlen * 2 - mtxt.Length
                If ds < 0 Then
                    mtxt = mtxt.Substring(0, mlen * 2)
                ElseIf ds > 0 Then
                    mtxt = mtxt & New String("0"c, ds)
                End If
                ret = String.Format(":WRITE:{0:X8}:{1:X1}:{2:X4}:{3:X4}:{4}", apw, bank, adr, mlen, mtxt)
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns False only when five DataMatrix symbols have already been sent, after recording an
    ''' error. output_barcode passes that False back, so the field's bitmap is printed instead. Text
    ''' that resolves to length 0 returns True with nothing sent.
    ''' </summary>
    Private Function output_data_matrix(fld As clsLayoutField, pt As PointF) As Boolean
        Dim ret As Boolean = False
        With fld
            Dim dblock As Integer
            Dim dirx As Integer
            Dim dstr As String
            Dim dpos As Point
            Dim bheight As Integer

            If data_matrix_idx >= 5 Then
                Label.ErrorListAdd(True, clsMessage.Text("DataMatrixが5件を超えています"))
                mlabel_print.Info.ErrorListAdd(0, Label.ErrorList.GetRange(Label.ErrorList.Count - 1, 1))
                Return ret
            End If
            dblock = .BarcodeDataMatrixLength
            ' A length of 0, or one longer than the text, means the full text.
            If dblock = 0 OrElse dblock > .BarcodeText.Length Then
                dblock = .BarcodeText.Length
            End If

            If dblock > 0 Then
                dirx = prt_def.PrtAngleToDir(.Angle)
                bheight = CInt(.BarcodeHeight)

                dpos = New Point(CInt(pt.X * 10), CInt(pt.Y * 10))

                ' Numbered 01 to 05 per print, separately from field numbers.
                data_matrix_idx += 1

                ' Sends the position, error level, 3-digit width and height, dot size, direction
                ' digit and a 4-digit data length, all with a checksum byte.
                dstr = String.Format("J{0:00}{1:0000}{2:0000}{3:0}{4:000}{5:000}{6:000}{7:0}{8:0000}", data_matrix_idx,
                                     dpos.X, dpos.Y, .BarcodeDataMatrixErrorLevel, .BarcodeDataMatrixSizeW, .BarcodeDataMatrixSizeH, .BarcodeDataMatrixDot, dirx, dblock)
                send_string_cd(dstr)
                ' The data command carries the first dblock characters of the text.
                dstr = String.Format("O{0:00}{1}", data_matrix_idx, .BarcodeText.Substring(0, dblock))
                send_string_cd(dstr)
            End If
            ret = True
        End With
        Return ret
    End Function

    ''' <summary>
    ''' Follows the same pattern as DataMatrix, with its own limit of five. A length of 0 means the
    ''' whole text.
    ''' </summary>
    Private Function output_synthetic_symbol(ByRef fno As Integer, fld As clsLayoutField, pt As PointF) As Boolean
        Dim ret As Boolean = False
        With fld
            Dim dblock As Integer
            Dim dstr As String
            Dim dirx As Integer
            Dim dpos As Point
            Dim bheight As Integer
            Dim udkey As Integer
            Dim udletter As String
            Dim dletter As String

            If synthetic_symbol_idx >= 5 Then
                Label.ErrorListAdd(True, clsMessage.Text("合成シンボルが5件を超えています"))
                mlabel_print.Info.ErrorListAdd(0, Label.ErrorList.GetRange(Label.ErrorList.Count - 1, 1))
                Return ret
            End If
            dblock = .SyntheticSymbolLength
            If dblock = 0 Then
                dblock = .SyntheticSymbolText.Length
            End If

            If dblock > 0 Then
                dirx = prt_def.PrtAngleToDir(.Angle)
                bheight = CInt(.BarcodeHeight)

                dpos = New Point(CInt(pt.X * 10), CInt(pt.Y * 10))

                synthetic_symbol_idx += 1

                ' Other printers use "U" and "V" commands with the symbol type value. BLP777 uses
                ' "x" and "y" with its own type code.
                udkey = 1
                udletter = "U"
                dletter = "V"
                Select Case prt_def.PrtTypeId
                    Case clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_BLP777
                        udkey = .SyntheticSymbolTypeBLP
                        udletter = "x"
                        dletter = "y"
                    Case Else
                        udkey = CInt(.SyntheticSymbolType)
                End Select

                ' The command letter comes first through argument 12. The type goes in as one hex
                ' digit, then the position, security level, columns, direction, height, dot width
                ' and height, separator height and data length.
                dstr = String.Format("{12}{0:00}{1:X1}{2:0000}{3:0000}{4:0}{5:00}{6:0}{7:00}{8:00}{9:00}{10:0}{11:0000}", synthetic_symbol_idx,
                                     udkey, dpos.X, dpos.Y, .SyntheticSymbolSecurityLevel, .SyntheticSymbolColumn, dirx,
                                     .SyntheticSymbolHeight, .SyntheticSymbolDotW, .SyntheticSymbolDotH, .SyntheticSymbolSeparatorH,
                                     dblock, udletter)
                send_string_cd(dstr)
                dstr = String.Format("{2}{0:00}{1}", synthetic_symbol_idx, .SyntheticSymbolText.Substring(0, dblock), dletter)
                send_string_cd(dstr)
            End If
            ret = True
        End With
        Return ret
    End Function

    ''' <summary>
    ''' Builds printer shape commands, each a field command at the shape's origin followed by a data
    ''' command. Positions and sizes are times 10. A LineBold of 0 is drawn 1 dot wide; otherwise
    ''' the width is converted with PrtMmToDot.
    ''' </summary>
    Private Function output_shape_cmd(ByRef fno As Integer, fld As clsLayoutField, pt As PointF) As Boolean
        Dim ret As Boolean = False
        With fld
            Dim lw As Integer
            Dim dstr As String
            Dim dir As String
            Dim pos As Point
            Dim bsize As Size
            Dim x_dir As Integer

            dir = prt_def.GetFieldIndex(fno)
            x_dir = prt_def.PrtAngleToDir(.Angle)

            pos = New Point(CInt(pt.X * 10), CInt(pt.Y * 10))
            bsize = New Size(CInt(.Size.Width * 10), CInt(.Size.Height * 10))
            lw = If((.LineBold = 0), 1, prt_def.PrtMmToDot(.LineBold))

            '図形開始指定
            Select Case .ShapeType
                Case clsLayoutField.enFieldShapeType.Box
                    dstr = String.Format("F{0}{1:0000}{2:0000}00X00000000", dir, pos.X, pos.Y)
                    send_string(dstr)
                    dstr = String.Format("D{0}{1:0000}{2:0000}{3:000}", dir, pos.X + bsize.Width, pos.Y + bsize.Height, lw)
                    send_string(dstr)
                    fno += 1
                    ret = True
                Case clsLayoutField.enFieldShapeType.BoxFill, clsLayoutField.enFieldShapeType.Fill
                    ' A fill matching the label background sends nothing but still returns True,
                    ' so no bitmap is printed for it.
                    If mlabel.LabelInfo.BackColor <> fld.FillColor Then
                        Dim lx As Integer
                        dstr = String.Format("F{0}{1:0000}{2:0000}00X00000000", dir, pos.X, pos.Y)
                        send_string(dstr)
                        lx = 99
                        dstr = String.Format("D{0}{1:0000}{2:0000}{3:000}", dir, pos.X + bsize.Width, pos.Y + bsize.Height, lx)
                        send_string(dstr)
                        fno += 1
                    End If
                    ret = True
                Case clsLayoutField.enFieldShapeType.Line
                    ' Lines are limited to 9 dots. Width 0 sends a vertical line of the field's
                    ' height, and height 0 a horizontal line of its width. A line with both
                    ' dimensions set returns False.
                    If lw > 9 Then
                        lw = 9
                    End If
                    If bsize.Width = 0 Then
                        Dim lmode As Integer = 3
                        dstr = String.Format("F{0}{1:0000}{2:0000}01L{3:0}{4:0}{5:0}{6:000}00", dir, pos.X, pos.Y, 0, 1, lw, x_dir, lmode)
                        send_string(dstr)
                        dstr = String.Format("D{0}{1:0000}", dir, bsize.Height)
                        send_string(dstr)
                        fno += 1
                        ret = True
                    ElseIf bsize.Height = 0 Then
                        Dim lmode As Integer = 3
                        dstr = String.Format("F{0}{1:0000}{2:0000}01L{3:0}{4:0}{5:0}{6:000}00", dir, pos.X, pos.Y, 0, 1, lw, x_dir, lmode)
                        send_string(dstr)
                        dstr = String.Format("D{0}{1:0000}", dir, bsize.Width)
                        send_string(dstr)
                        fno += 1
                        ret = True
                    End If
                Case clsLayoutField.enFieldShapeType.Circle, clsLayoutField.enFieldShapeType.CircleFill
                    ' Circles are placed by their centre, the origin plus half the size using
                    ' integer division, and sized by the field's width.
                    dstr = String.Format("F{0}{1:0000}{2:0000}00C00000000", dir, pos.X + bsize.Width \ 2, pos.Y + bsize.Height \ 2)
                    send_string(dstr)
                    dstr = String.Format("D{0}{1:0000}{2:999}", dir, bsize.Width, lw)
                    send_string(dstr)
                    fno += 1
                    ret = True
            End Select
        End With
        Return ret
    End Function

    Private Function output_shape(ByRef fno As Integer, fld As clsLayoutField, offset As SizeF) As Boolean
        Dim ret As Boolean = False
        With fld
            Dim bitm As System.Drawing.Bitmap
            Dim ptx As PointF

            ' Renders the shape to a temporary bitmap, sends it at the outer area plus the offset,
            ' and always disposes it. It returns True whenever a bitmap was produced, so
            ' print_fields does not also send the field's stored Bitmap.
            bitm = .DrawShapeBitmap()
            Try
                If bitm IsNot Nothing Then

                    ptx = PointF.Add(.AreaOutsideMM.Location, offset)
                    output_bitmap(bitm, ptx)
                    ret = True

                End If
            Finally
                If bitm IsNot Nothing Then bitm.Dispose()
            End Try
        End With
        Return ret
    End Function

    ''' <summary>
    ''' フレームバッファの内容をイメージに出力
    ''' </summary>
    Private Function output_bitmap(bmp As Bitmap, pt As PointF) As Boolean
        Dim ret As Boolean
        Dim pdef As T_IMAGE_PARAM = Nothing
        Dim bdatas As Integer
        Dim bimage() As Byte
        Dim bwidth As Integer
        Dim flg As Boolean = False

        ' An image slot is claimed first. With none left, the bitmap is not read and the method
        ' returns False.
        pdef.exmode = get_image_mode(pdef.imgno)
        If pdef.exmode <> BLP_NO_IMAGE Then
            '出力画像のポインターとサイズを取得
            Dim width As Integer
            Dim height As Integer
            Dim bmp_data As System.Drawing.Imaging.BitmapData
            Dim scan0 As IntPtr

            With bmp
                width = .Width
                height = .Height
                Dim rec As New System.Drawing.Rectangle(0, 0, width, height)
                ' Locking as 24-bit RGB gives 3 bytes per pixel in blue, green, red order, with
                ' rows padded to the stride. A width of 10 gives 30 bytes per row and a stride of
                ' 32.
                bmp_data = .LockBits(rec, Drawing.Imaging.ImageLockMode.ReadOnly, Drawing.Imaging.PixelFormat.Format24bppRgb)
                scan0 = bmp_data.Scan0

                bdatas = bmp_data.Stride * bmp_data.Height
                ReDim bimage(bdatas)
                ' Copies the whole locked buffer so the bitmap can be unlocked before any data is
                ' sent.
                System.Runtime.InteropServices.Marshal.Copy(scan0, bimage, 0, bdatas)

                bwidth = bmp_data.Stride
                .UnlockBits(bmp_data)
            End With

            pdef.dw = width
            pdef.dh = height
            ' Converts the position to the same times-10 scale as label_rect and the field
            ' commands.
            pdef.px = CInt(pt.X * 10)
            pdef.py = CInt(pt.Y * 10)
            pdef.bw = bwidth

            send_image_buf(pdef, bimage)
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Clips the image to label_rect, sends an "M" header, then one "I" command per row. Overlaps
    ''' are converted between layout and dot units with the definition's PrtMmToDot and PrtDotToMm.
    ''' </summary>
    Private Sub send_image_buf(ByRef def As T_IMAGE_PARAM, bimage() As Byte)
        Dim skip_x As Integer
        Dim skip_y As Integer
        Dim dw As Integer
        Dim dh As Integer
        Dim dx As Integer
        Dim dy As Integer
        Dim dr As Integer
        Dim dl As Integer
        Dim rerc As Integer
        Dim dcmd As String
        Dim bmem() As Byte

        ' An image starting right of the label or below its height is dropped entirely, without
        ' giving back its slot.
        If def.px > CInt(label_rect.Right * 10) Then Exit Sub
        If def.py > CInt(label_rect.Height * 10) Then Exit Sub

        ' Only BLP_NEW_IMAGE passes. Every other mode returns without sending.
        Select Case def.exmode
            Case BLP_OLD_IMAGE
                Exit Sub
            Case BLP_NEW_IMAGE
            Case BLP_JP_IMAGE
                Exit Sub
            Case Else
                Exit Sub
        End Select

        Dim label_x As Integer = CInt(label_rect.X * 10)

        ' Left clipping: the part before the label's left edge becomes skip_x dots to skip in
        ' every row.
        If def.px < label_x Then
            dx = label_x
            skip_x = prt_def.PrtMmToDot(label_x - def.px)
        Else
            dx = def.px
            skip_x = 0
        End If

        Dim label_r As Integer = CInt(label_rect.Right * 10)
        Dim dx2 As Integer = def.px + prt_def.PrtDotToMm(def.dw)
        ' Right clipping: dr is the first dot column past the label's right edge, or the full
        ' width when the image fits.
        If dx2 > label_r Then
            dr = def.dw - prt_def.PrtMmToDot(dx2 - label_r)
        Else
            dr = def.dw
        End If

        dw = dr - skip_x
        If dw <= 0 Then Exit Sub

        ' Bytes per packed row, rounded up. 10 dots need 2 bytes.
        dl = (dw + 7) \ 8

        ' Top clipping is against 0, which is label_rect's Y.
        If def.py < 0 Then
            dy = 0
            skip_y = prt_def.PrtMmToDot(Math.Abs(def.py))
        Else
            dy = def.py
            skip_y = 0
        End If
        Dim label_b As Integer = CInt(label_rect.Bottom * 10)
        Dim dy2 As Integer = def.py + prt_def.PrtDotToMm(def.dh)
        If dy2 > label_b Then
            rerc = def.dh - prt_def.PrtMmToDot(dy2 - label_b)
        Else
            rerc = def.dh
        End If
        ' Bottom clipping gives rerc, the row bound, and dh is the number of rows actually sent.
        dh = rerc - skip_y

        Dim dno As String
        dno = String.Format("{0:X2}", def.imgno)
        ' The image number is 2 hex digits, so slot 10 becomes "0A". It is followed by X, Y, rows
        ' and dots per row, each as 4 digits.
        dcmd = String.Format("M{0}{1:0000}{2:0000}{3:0000}{4:0000}0", dno, dx, dy, dh, dw)
        send_string(dcmd)

        ReDim bmem(dl - 1)

        For dy0 As Integer = skip_y To rerc - 1
            ' Rows that get_line rejects are not sent, so the row count in the header can exceed
            ' the rows actually sent.
            If get_line(def, bmem, bimage, dy0, skip_x, dr) = True Then
                send_string_byte("I" & dno, bmem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Packs one bitmap row into 1-bit dots, MSB first, for columns x0 to x1 - 1. Rows at or beyond
    ''' the bitmap's height return False. The start offset is the stride times the row plus 3 bytes
    ''' per skipped pixel.
    ''' </summary>
    Private Function get_line(def As T_IMAGE_PARAM, ByRef bmem() As Byte, bimage() As Byte, y0 As Integer, x0 As Integer, x1 As Integer) As Boolean
        Dim ret As Boolean = False
        If y0 < def.dh Then
            Dim dp1 As Integer = (def.bw * y0) + (x0 * 3)
            Dim pos As Byte = &H80
            Dim val1 As Byte = 0
            Dim idx1 As Integer = 0

            Dim data As Integer
            Array.Clear(bmem, 0, bmem.Length)
            For dx0 As Integer = x0 To x1 - 1
                ' Weighted luminance using red (byte 2), green (byte 1) and blue (byte 0). A pixel
                ' of 200, 200, 200 scores about 200, which stays white with a threshold of 128.
                data = CInt(bimage(dp1 + 2) * 0.298912F + bimage(dp1 + 1) * 0.586611F + bimage(dp1 + 0) * 0.114478F)       '24ビットデータの変換
                If data <= mbwthresh Then
                    val1 = val1 Or pos
                End If
                ' After the eighth dot, the byte is stored and the bit position resets to &H80.
                ' For example, black, white, black, ... gives &HAA.
                If (pos And 1) <> 0 Then
                    bmem(idx1) = val1
                    val1 = 0
                    pos = &H80
                    idx1 += 1
                    ' Stops when the buffer is full, so columns beyond its size are ignored.
                    If idx1 >= bmem.Length Then Exit For
                Else
                    pos >>= 1
                End If
                dp1 += 3
            Next
            ' Stores the last partial byte, whose unused low bits stay 0.
            If pos <> &H80 Then
                bmem(idx1) = val1
            End If
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' One copy or fewer sends a bare carriage return. Larger counts send "S" commands of at most
    ''' the printer's maximum each. With a maximum of 999, 2500 copies send S999, S999 and S502. A
    ''' maximum of 1000 or more switches to 4 digits.
    ''' </summary>
    Private Sub print_execute(cnt As Integer)
        If print_stop = True Then Return
        Dim dstr As String
        Dim dfmt As String
        Dim dix As Integer
        Dim pmax As Integer
        If cnt <= 1 Then
            dstr = vbCr
            send_string(dstr)
        Else
            pmax = prt_def.PrtOption1(clsPrinterCmmDef.enPrtDefOption1.PRTDEF_OPT_PRTCNT)
            If pmax < 1000 Then
                dfmt = "000"
            Else
                dfmt = "0000"
            End If
            dix = cnt
            Do While dix > 0
                Dim xcnt As Integer
                If dix > pmax Then
                    xcnt = pmax
                Else
                    xcnt = dix
                End If
                ' The three known types share the same command. Any other type sends nothing here.
                Select Case prt_def.PrtTypeId()
                    Case clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_WP300
                        dstr = "S" & Format(xcnt, dfmt)
                        send_string(dstr)
                    Case clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_JP300
                        dstr = "S" & Format(xcnt, dfmt)
                        send_string(dstr)
                    Case clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_BLP777
                        dstr = "S" & Format(xcnt, dfmt)
                        send_string(dstr)
                End Select
                dix = dix - pmax
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Sends one form feed per count unless printing was stopped.
    ''' </summary>
    Private Sub print_feed(cnt As Integer)

        If print_stop = True Then Return
        Do While cnt > 0
            Dim dstr As String
            dstr = vbFormFeed
            send_string(dstr)
            cnt -= 1
        Loop
    End Sub

    ''' <summary>
    ''' Pads to dig characters, with a minus sign taking one of them. 15 with dig 4 gives "0015",
    ''' and -15 gives "-015". A value with more digits than that is not truncated.
    ''' </summary>
    Private Function make_num_str(ByRef num As Integer, ByRef dig As Integer) As String
        Dim ret As String = ""

        If num < 0 Then
            ret = String.Format("-{0:D" & (dig - 1).ToString & "}", Math.Abs(num))
        Else
            ret = String.Format("{0:D" & dig.ToString & "}", num)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Frames a command as STX, its Shift_JIS bytes and ETX. "h2" becomes 4 bytes.
    ''' </summary>
    Private Sub send_string(txt As String)
        If print_stop = True Then Return
        Dim bstx As Byte = Convert.ToByte(STX)
        Dim betx As Byte = Convert.ToByte(ETX)
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim lbyte As Byte() = enc.GetBytes(txt)
        Dim bstr(1 + lbyte.Length + 1 - 1) As Byte

        bstr(0) = bstx
        System.Array.Copy(lbyte, 0, bstr, 1, lbyte.Length)
        bstr(bstr.Length - 1) = betx

        out_dev.Send(bstr, 0, -1)
    End Sub

    ''' <summary>
    ''' Frames a text header followed by raw bytes from sindex onward. The data is not escaped, so
    ''' bytes equal to STX or ETX are sent as they are.
    ''' </summary>
    Private Sub send_string_byte(txt As String, bdata() As Byte, Optional sindex As Integer = 0)
        If print_stop = True Then Return
        Dim bstx As Byte = Convert.ToByte(STX)
        Dim betx As Byte = Convert.ToByte(ETX)
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim lbyte As Byte() = enc.GetBytes(txt)
        Dim ldata As Integer = bdata.Length - sindex
        Dim bstr(1 + lbyte.Length + ldata + 1 - 1) As Byte

        bstr(0) = bstx
        System.Array.Copy(lbyte, 0, bstr, 1, lbyte.Length)
        System.Array.Copy(bdata, sindex, bstr, lbyte.Length + 1, ldata)
        bstr(bstr.Length - 1) = betx

        out_dev.Send(bstr, 0, -1)
    End Sub

    ''' <summary>
    ''' コマンドデータを送信(チェクサム付加)
    ''' </summary>
    ''' <param name="txt"></param>
    Private Sub send_string_cd(txt As String)
        If print_stop = True Then Return
        Dim bstx As Byte = Convert.ToByte(STX)
        Dim betx As Byte = Convert.ToByte(ETX)
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim lbyte As Byte() = enc.GetBytes(txt)
        ' Room for STX, the text, one checksum byte and ETX.
        Dim bstr(1 + lbyte.Length + 2 - 1) As Byte

        bstr(0) = bstx
        Array.Copy(lbyte, 0, bstr, 1, lbyte.Length)
        Dim bsum As UInteger = 0
        ' The checksum sums the text bytes from the second one onward, skipping the first
        ' character, and keeps the low 8 bits. For "J01", only "0" and "1" are added, giving &H61.
        For dix As Integer = 2 To bstr.Length - 3
            bsum += bstr(dix)
        Next
        bstr(bstr.Length - 2) = CByte(bsum And &HFF)
        bstr(bstr.Length - 1) = betx

        out_dev.Send(bstr, 0, -1)
    End Sub

#End Region

End Class
End Namespace
