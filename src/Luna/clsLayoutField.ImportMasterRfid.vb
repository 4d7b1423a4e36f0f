' Splits grid-image key text into rows and cells and measures the drawing area they need. It also
' packs and unpacks the grid image key string, and exposes a layout field's import, master-lookup,
' RFID and word settings as designer properties. Grid measurement reads the key text and cell
' settings from fields and leaves the split cells in mgrid_keyedit and mgrid_keydisp.
' Master-lookup setters drive two steps in order: master_table_update opens the master file and
' fills the sheet, column and key lists, then master_table_search looks up the current key and
' writes the result into ValueString. Both steps do nothing until MasterTableUse is on and a
' parent label is attached.
Namespace Luna
Partial Public Class clsLayoutField
    Implements IDisposable

    ''' <summary>
    ''' グリッド画像のサイズを求める
    ''' </summary>
    ''' <returns>画像サイズ</returns>
    ''' <remarks>
    ''' クリッピングサイズがセットされている場合はそれをセルサイズとする
    ''' </remarks>
    Private Function measure_image() As SizeF
        ' Splits mgrid_keytext into rows and cells and stores them in mgrid_keyedit, with a
        ' reshaped copy in mgrid_keydisp. It returns a width of cell width times the longest row
        ' plus gaps, and a height of cell height times the row count plus gaps. mgrid_csize is
        ' recomputed on every call and may be shrunk to fit mfield_size.
        Dim size As New SizeF

        'セルサイズを初期化
        mgrid_csize = mgrid_isize
        ' Cell size starts from mgrid_isize. When that is empty, the image list's default size is
        ' used; when only one side is zero, it copies the other, so 12x0 becomes 12x12.
        If mgrid_csize.IsEmpty Then
            mgrid_csize = mgrid_image_list.DefaultSize()
        Else
            If mgrid_csize.Width = 0 Then
                mgrid_csize.Width = mgrid_csize.Height
            ElseIf mgrid_csize.Height = 0 Then
                mgrid_csize.Height = mgrid_csize.Width
            End If
        End If

        Dim redim_row As Integer
        Dim maxrec As Integer

        Dim dcrlf() As String = {""}
        ' All line endings are normalized to a single CR, so later splits only need to look for
        ' one character.
        Dim txdata As String = mgrid_keytext.Replace(vbCrLf, vbCr).Replace(ControlChars.Lf, vbCr)

        Dim delimitor As Char = Nothing '分割文字
        ' With mgrid_keydigit zero, cells are delimited by a character; otherwise they are cut
        ' into fixed-width pieces and delimitor stays Nothing.
        If mgrid_keydigit = 0 Then
            Dim delimitors As String

            ' Candidates are tried in the order tab, comma, semicolon and then CR, unless each
            ' line is its own row. The first one present in the text wins, so "A,B;C" is split on
            ' commas.
            delimitors = vbTab & "," & ";"
            If mgrid_keycrlf = False Then delimitors &= vbCr

            '分割文字探索
            For Each cc As Char In delimitors
                If txdata.IndexOf(cc) >= 0 Then
                    delimitor = cc
                    Exit For
                End If
            Next
            ' If no candidate occurs, tab is used, which leaves a line without separators as a
            ' single cell.
            If delimitor = Nothing Then
                'タブが無ければタブを分割文字にする
                delimitor = vbTab
            End If
        End If

        ' When mgrid_keycrlf is set, each line becomes a grid row; otherwise the whole text is one
        ' row and dcrlf keeps its single element.
        If mgrid_keycrlf Then
            dcrlf = txdata.Split(New Char() {vbCr})  '改行コードを分割文字に
        Else
            ' For fixed-width cutting, line breaks are dropped so the text is cut as one run. With
            ' a character delimiter, each line break becomes that delimiter, so "A,B" CR "C"
            ' becomes "A,B,C".
            If delimitor = Nothing OrElse delimitor = vbCr Then
                dcrlf(0) = txdata.Replace(vbCr, "")  '改行コードを排除
            Else
                dcrlf(0) = txdata.Replace(vbCr, delimitor)  '改行コードを指定文字に置き換え
            End If
        End If

        '縦重ね指定で奇数ならば片側をダミレコードで紐付け
        If mgrid_overlay = enGridOverlay.Down Then
            ' Down overlay pairs rows, so an odd row count gets an empty row appended; the row
            ' count is halved near the end.
            If dcrlf.Length Mod 2 = 1 Then
                ReDim Preserve dcrlf(dcrlf.Length)
                dcrlf(dcrlf.Length - 1) = ""
            End If
        End If
        ' redim_row holds the number of rows. It is replaced after column wrapping and halved for
        ' Down overlay.
        redim_row = dcrlf.Length

        '空データ探し及び使用する配列の確保
        mgrid_keyedit = New List(Of String())
        mgrid_keydisp = New List(Of String())
        Dim cut_text() As String
        For r As Integer = 0 To redim_row - 1
            '分割
            If delimitor <> Nothing Then
                '文字区切り
                cut_text = dcrlf(r).Split(New Char() {delimitor})
            Else
                '指定文字数ごとに区切り
                Dim text As String = dcrlf(r)
                ' Only whole pieces are kept: "ABCDEFG" with mgrid_keydigit 3 gives sz 2 and cells
                ' "ABC" and "DEF"; the trailing "G" is dropped.
                Dim sz As Integer = text.Length \ mgrid_keydigit
                ReDim cut_text(sz - 1)
                Dim pp As Integer = 0
                For r2 As Integer = 0 To sz - 1
                    cut_text(r2) = text.Substring(pp, mgrid_keydigit)
                    pp += mgrid_keydigit
                Next
            End If
            ' Right overlay treats cells as pairs, so an odd cell count gets an empty cell to
            ' complete the last pair.
            If mgrid_overlay = enGridOverlay.Right Then
                If cut_text.Length Mod 2 = 1 Then
                    ReDim Preserve cut_text(cut_text.Length)
                    cut_text(cut_text.Length - 1) = ""
                End If
                ' With mgrid_spacecut, pairs whose two cells are both blank after Trim are removed
                ' and the rest are packed to the front, so A,B,blank,blank,C,D becomes A,B,C,D.
                If mgrid_spacecut AndAlso cut_text.Length > 2 Then
                    Dim dp As Integer = 0
                    For i2 As Integer = 0 To cut_text.Length - 2 Step 2
                        If Trim(cut_text(i2)).Length > 0 OrElse Trim(cut_text(i2 + 1)).Length > 0 Then
                            cut_text(dp) = cut_text(i2)
                            cut_text(dp + 1) = cut_text(i2 + 1)
                            dp += 2
                        End If
                    Next
                    ReDim Preserve cut_text(dp - 1)
                Else
                    ' Without spacecut, only trailing blank pairs are removed, walking back from
                    ' the last pair. The first pair is never removed, and interior blank pairs
                    ' keep their position.
                    For dx As Integer = cut_text.Length - 2 To 1 Step -2
                        If Trim(cut_text(dx)).Length = 0 AndAlso Trim(cut_text(dx + 1)).Length = 0 Then
                            ReDim Preserve cut_text(dx - 1)
                        Else
                            Exit For
                        End If
                    Next
                End If
            Else
                ' In single-cell mode, spacecut removes every blank cell and packs the rest, so
                ' A,blank,B becomes A,B.
                If mgrid_spacecut AndAlso cut_text.Length > 1 Then
                    Dim dp As Integer = 0
                    For i2 As Integer = 0 To cut_text.Length - 1
                        If Trim(cut_text(i2)).Length > 0 Then
                            cut_text(dp) = cut_text(i2)
                            dp += 1
                        End If
                    Next
                    ReDim Preserve cut_text(dp - 1)
                Else
                    ' Otherwise only trailing blank cells go, stopping at the first non-blank and
                    ' never removing the first cell, so A,blank,B,blank,blank becomes A,blank,B.
                    For dx As Integer = cut_text.Length - 1 To 1 Step -1
                        If Trim(cut_text(dx)).Length = 0 Then
                            ReDim Preserve cut_text(dx - 1)
                        Else
                            Exit For
                        End If
                    Next
                End If
            End If
            mgrid_keyedit.Add(cut_text)
            Dim disp_text(cut_text.Length - 1) As String
            Array.Copy(cut_text, disp_text, cut_text.Length)
            mgrid_keydisp.Add(disp_text)
            ' maxrec tracks the longest row, which sets the grid width in cells.
            If maxrec < cut_text.Length Then
                '横レコード数の長い物をキーにする
                maxrec = cut_text.Length
            End If
        Next
        ' With mgrid_undefcut, cells whose text is not an item of mgrid_group in the image list
        ' are removed from the display copy only. Empty cells stay as placeholders, and maxrec is
        ' recomputed from the filtered rows.
        If mgrid_undefcut Then
            'グリッド内の未定義部分を取り除く
            maxrec = 0
            Dim good_disp() As String
            For r As Integer = 0 To mgrid_keydisp.Count - 1
                good_disp = mgrid_keydisp(r)
                Dim dp As Integer = 0
                While dp < good_disp.Count
                    If good_disp(dp).Length = 0 OrElse mgrid_image_list.ItemContains(mgrid_group, good_disp(dp)) Then
                        dp += 1
                    Else
                        ' Removing a cell shifts the later cells left by one and shortens the
                        ' array. dp is not advanced, so the shifted cell is checked next.
                        Dim sp As Integer = dp
                        For p2 As Integer = dp + 1 To good_disp.Length - 1
                            good_disp(sp) = good_disp(p2)
                            sp = sp + 1
                        Next
                        ReDim Preserve good_disp(sp - 1)
                    End If
                End While
                ' Until the first removal, good_disp is the same array as mgrid_keydisp(r). After
                ' ReDim Preserve it is a new array, so the shortened row is copied back here only
                ' when its length changed.
                If mgrid_keydisp(r).Length <> good_disp.Length Then
                    ReDim Preserve mgrid_keydisp(r)(good_disp.Length - 1)
                    Array.Copy(good_disp, mgrid_keydisp(r), good_disp.Length)
                End If
                If maxrec < mgrid_keydisp(r).Length Then
                    '横レコード数の長い物をキーにする
                    maxrec = mgrid_keydisp(r).Length
                End If
            Next
        End If

        ' With mgrid_col set, any display row longer than mgrid_col is wrapped: the excess is
        ' inserted as a new row after it. Because rx is not advanced, the inserted row is wrapped
        ' again, so 7 cells with mgrid_col 3 become rows of 3, 3 and 1.
        If mgrid_col > 0 Then
            Dim rx As Integer = 0
            While rx < mgrid_keydisp.Count
                Dim ll As Integer = mgrid_keydisp(rx).Length
                If ll > mgrid_col Then
                    Dim dds(ll - mgrid_col - 1) As String
                    Array.Copy(mgrid_keydisp(rx), mgrid_col, dds, 0, ll - mgrid_col)
                    ReDim Preserve mgrid_keydisp(rx)(mgrid_col - 1)
                    mgrid_keydisp.Insert(rx + 1, dds)
                    ' maxrec becomes mgrid_col only when a row was wrapped; otherwise the longest
                    ' row width found above stays.
                    maxrec = mgrid_col
                Else
                    rx += 1
                End If
            End While
            ' After wrapping, the height is counted from the display rows rather than the split
            ' lines.
            redim_row = mgrid_keydisp.Count
        End If

        ' Overlay stacks paired cells in one position: Right halves the column count and Down
        ' halves the row count, so 6 cells in Right mode take 3 cell widths. A count of 1 is left
        ' as is.
        Select Case mgrid_overlay
            Case enGridOverlay.Right
                If maxrec > 1 Then maxrec \= 2
            Case enGridOverlay.Down
                If redim_row > 1 Then redim_row \= 2
        End Select

        ' Each dimension is cell count times cell size, plus a gap between neighbouring cells,
        ' plus 0.2. For example, 4 cells of width 10 with gap 2 give 40 + 6 + 0.2 = 46.2.
        size = New SizeF(mgrid_csize.Width * maxrec + mgrid_gap.X * (maxrec - 1) + 0.2F, mgrid_csize.Height * redim_row + mgrid_gap.Y * (redim_row - 1) + 0.2F)
        ' When mgrid_shrink is on and the grid is wider than the field, the cell width is chosen
        ' so cells plus gaps fill the field exactly, and the height scales by the same ratio. For
        ' example, field 30, gap 2 and 4 cells give (30 - 6) / 4 = 6, so a 10x10 cell becomes 6x6
        ' and the width comes back as 30 without the 0.2 margin.
        If mgrid_shrink AndAlso maxrec > 0 AndAlso mfield_size.Width > 0 AndAlso size.Width > mfield_size.Width Then
            'エリアサイズよりはみ出る場合縮小してフィットさせる
            Dim width As Single = (mfield_size.Width - mgrid_gap.X * (maxrec - 1)) / maxrec
            mgrid_csize.Height *= (width / mgrid_csize.Width)
            mgrid_csize.Width = width
            size = New SizeF(mgrid_csize.Width * maxrec + mgrid_gap.X * (maxrec - 1), mgrid_csize.Height * redim_row + mgrid_gap.Y * (redim_row - 1))
        End If

        Return size
    End Function

    ''' <summary>
    ''' 入力されたキー文字列から指定文字以外を排除する
    ''' </summary>
    ''' <param name="orgkey">入力キー文字列</param>
    ''' <returns>フィルター後のキー文字列</returns>
    ''' <remarks>
    ''' グリッド画像指定の場合画像ファイル名、グリッド名、キー文字列の３つが集約されている
    ''' </remarks>
    Private Function grid_key_filter(orgkey As String) As String
        ' Only non-empty keys of grid image fields are filtered; other field types and empty
        ' strings come back unchanged.
        If orgkey.Length > 0 AndAlso mfield_type = enFieldType.GridImage Then
            ' The key is split into lines after CRLF and LF are both normalized to CR.
            Dim crsvdat() As String = orgkey.Replace(vbCrLf, vbCr).Replace(ControlChars.Lf, vbCr).Split(New Char() {vbCr})
            ' A key of three or more lines whose first line names a grid or group image file is
            ' the packed form from grid_key_encode. Line one sets mgrid_fullname, line two sets
            ' mgrid_group, and the remaining lines are returned joined by CRLF as the key text.
            If crsvdat.Length >= 3 AndAlso clsFileName.IsFileType(clsFileName.enFileType.GridOrGroupImage, crsvdat(0)) Then
                mgrid_fullname = crsvdat(0)
                mgrid_group = crsvdat(1)
                Dim t As New Text.StringBuilder
                For i As Integer = 2 To crsvdat.Length - 1
                    If t.Length > 0 Then
                        t.Append(vbCrLf)
                    End If
                    t.Append(crsvdat(i))
                Next
                Return t.ToString
            Else
                ' Any other key keeps all its lines and only has its line endings unified to CRLF.
                Return Join(crsvdat, vbCrLf)
            End If
        End If
        Return orgkey
    End Function

    ''' <summary>
    ''' グリッド画像のパラメータをキー情報に置き換える
    ''' </summary>
    Private Function grid_key_encode() As String
        ' Packs the grid image file name, group name and key text one per line, in the order
        ' grid_key_filter unpacks them. grid_key_filter normalizes CRLF and LF, so the line
        ' terminator AppendLine adds is accepted.
        Dim swr As New Text.StringBuilder
        swr.AppendLine(mgrid_fullname)
        swr.AppendLine(mgrid_group)
        swr.Append(mgrid_keytext)
        Return swr.ToString
    End Function

#Region "差込"
    ''' <summary>
    ''' 差込用フィールド項目名（インポート項目名）の指定
    ''' インポートデータから指定データを取り出し、項目に書き込む
    ''' </summary>
    <System.ComponentModel.Description("差込データの項目名"), System.ComponentModel.Category("E.差込")>
    <System.ComponentModel.Editor(GetType(clsTextEditor), GetType(System.Drawing.Design.UITypeEditor)), PropertyDisplayName("項目名")>
    Public Property ImportItemName As String
        Get
            Return mimp_itemname
        End Get
        Set(value As String)
            mimp_itemname = value
        End Set
    End Property

    ''' <summary>
    ''' ナンバリングカウンタの類別名を指定
    ''' </summary>
    <System.ComponentModel.Category("E.差込")>
    <PropertyDisplayName("ナンバリング名")>
    <System.ComponentModel.TypeConverter(GetType(cls_numbering_list_converter))>
    <System.ComponentModel.Description("ナンバリングカウンタ参照用の名称")>
    Public Property NumberingName As String
        Get
            Return mnum_varname
        End Get
        Set(value As String)
            mnum_varname = value
        End Set
    End Property
#End Region
#Region "マスター参照"
    <System.ComponentModel.TypeConverter(GetType(clsBooleanTextConverter))>
    <PropertyBooleanText("する", "しない")>
    <PropertyDisplayName("使用")>
    <System.ComponentModel.Category("M.マスター参照")>
    <System.ComponentModel.Description("マスター参照機能を使用する")>
    Public Property MasterTableUse As Boolean
        Get
            Return mtable_use
        End Get
        Set(value As Boolean)
            ' Turning the lookup on loads the master file. Turning it off leaves any loaded table
            ' in place, because master_table_update then returns at once.
            mtable_use = value
            master_table_update()
        End Set
    End Property

    <PropertyFileExtention(clsFileName.enFileType.Import)>
    <System.ComponentModel.Category("M.マスター参照")>
    <PropertyDisplayName("マスターファイル名")>
    <System.ComponentModel.Editor(GetType(clsFileNameEditorExt), GetType(System.Drawing.Design.UITypeEditor))>
    <System.ComponentModel.Description("参照するマスターのファイルフルパス")>
    Public Property MasterTableFullName As String
        Get
            Return mtable_fullname
        End Get
        Set(value As String)
            mtable_fullname = value
            ' Each change of path reopens the file and rebuilds the sheet, column and key lists.
            master_table_update()
        End Set
    End Property

    <PropertyDisplayName("マスター名")>
    <System.ComponentModel.Category("M.マスター参照")>
    <System.ComponentModel.Description("参照するマスター名")>
    <System.ComponentModel.Browsable(False)>
    Public Property MasterTableName As String
        Get
            Return mtable_name
        End Get
        Set(value As String)
            mtable_name = value
            ' Clearing mtable_fullname makes the following master_table_update close the current
            ' table and stop, so the lists end up empty.
            mtable_fullname = ""
            master_table_update()
        End Set
    End Property

    <PropertyDisplayName("シート名")>
    <System.ComponentModel.Category("M.マスター参照")>
    <System.ComponentModel.TypeConverter(GetType(cls_table_list_converter))>
    <System.ComponentModel.Description("Excelシート名、データベーステーブル名（オプション）")>
    Public Property MasterTableSheet As String
        Get
            Return mtable_sheet
        End Get
        Set(value As String)
            mtable_sheet = value
            ' A new sheet reloads the lists. If the sheet is empty, master_table_update falls back
            ' to the first table name.
            master_table_update()
        End Set
    End Property

    <PropertyDisplayName("エンコード")>
    <System.ComponentModel.Category("M.マスター参照")>
    <System.ComponentModel.TypeConverter(GetType(clsEncodeNameConverter))>
    <System.Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Description("テキストの文字コード（オプション）")>
    Public Property MasterTableEncode As String
        Get
            Return mtable_encode
        End Get
        Set(value As String)
            ' Empty names are ignored. When the name resolves, mtable_codepage follows it, and
            ' that code page is what master_table_update reads the file with.
            If value.Length > 0 Then
                Try
                    mtable_encode = value
                    mtable_codepage = clsEncode.GetEncodingInfo(value).CodePage
                Catch ex As Exception

                End Try
            End If
            ' Only an already loaded text source is reopened with the new encoding.
            If mtable_data IsNot Nothing AndAlso mtable_data.IsTextFile Then
                master_table_update()
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Category("M.マスター参照")>
    Public Property MasterTableCodePage As Integer
        Get
            Return mtable_codepage
        End Get
        Set(value As Integer)
            ' Setting the code page also sets the encoding's display name but does not reload the
            ' table. MasterTableEncode is excluded from XML, so this code page is the value
            ' written out.
            mtable_codepage = value
            mtable_encode = clsEncode.GetEncodingInfo(value).DisplayName
        End Set
    End Property

    <PropertyDisplayName("キーカラム名")>
    <System.ComponentModel.Category("M.マスター参照")>
    <System.ComponentModel.TypeConverter(GetType(cls_table_list_converter))>
    <System.ComponentModel.Description("検索キーを保持するカラム名")>
    Public Property MasterTableKeyColumn As String
        Get
            Return mtable_key_column
        End Get
        Set(value As String)
            ' The key column is trimmed, and a lookup with the current key runs immediately.
            mtable_key_column = value.Trim
            master_table_search()
        End Set
    End Property

    <PropertyDisplayName("引用カラム名")>
    <System.ComponentModel.Category("M.マスター参照")>
    <System.ComponentModel.TypeConverter(GetType(cls_table_list_converter))>
    <System.ComponentModel.Description("検索結果を引用するカラム名")>
    Public Property MasterTableColumn As String
        Get
            Return mtable_column
        End Get
        Set(value As String)
            ' Changing the quoted column spec reruns the lookup, which rewrites ValueString.
            mtable_column = value
            master_table_search()
        End Set
    End Property

    <PropertyDisplayName("検索キー")>
    <System.ComponentModel.Category("M.マスター参照")>
    <System.ComponentModel.TypeConverter(GetType(cls_table_list_converter))>
    <System.ComponentModel.Description("検索するキー")>
    Public Property MasterTableKey As String
        Get
            Return mtable_key_text
        End Get
        Set(value As String)
            ' The key is trimmed and may hold several keys separated by tabs; master_table_search
            ' looks each one up separately.
            mtable_key_text = value.Trim
            master_table_search()
        End Set
    End Property

    <PropertyDisplayName("検索結果")>
    <System.ComponentModel.Category("M.マスター参照")>
    <System.ComponentModel.ReadOnly(True)>
    <System.Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Description("検索結果の内容")>
    Public Property MasterTableValue As String
        Get
            ' Holds the text of the last search; it is read-only in the grid and excluded from
            ' XML.
            Return mtable_value
        End Get
        Set(value As String)
            mtable_value = value
        End Set
    End Property

    <PropertyDisplayName("検索エラー")>
    <System.Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Category("M.マスター参照")>
    <System.ComponentModel.ReadOnly(True)>
    <System.ComponentModel.Description("検索結果のエラー内容")>
    Public Property MasterTableError As String
        Get
            ' Holds the error text of the last load or search, cleared when that step reported no
            ' errors.
            Return mtable_error
        End Get
        Set(value As String)
            mtable_error = value
        End Set
    End Property

    <System.ComponentModel.Category("M.マスター参照")>
    <System.ComponentModel.Browsable(False)>
    Public Property MasterTableFullNameSave As String
        Get
            ' Reads and writes the same path as MasterTableFullName, but its setter does not call
            ' master_table_update, so assigning it never opens the file.
            Return mtable_fullname
        End Get
        Set(value As String)
            mtable_fullname = value
        End Set
    End Property

    Public Function MasterTableSheets() As String()
        ' The sheet, column and key lists are filled by master_table_update and reset to empty
        ' arrays by master_table_close.
        Return mselect_sheet_names
    End Function

    Public Function MasterTableColumns() As String()
        Return mselect_column_names
    End Function

    Public Function MasterTableKeyList() As String()
        Return mselect_key_values
    End Function

    Private Sub master_table_close()
        ' Disposes the current data source and replaces all three lists with empty arrays, so
        ' callers never get lists from a closed file.
        If mtable_data IsNot Nothing Then
            mtable_data.Dispose()
            mtable_data = Nothing
        End If
        mselect_sheet_names = New String() {}
        mselect_column_names = New String() {}
        mselect_key_values = New String() {}
    End Sub

    Private Sub master_table_update()
        ' Nothing is opened until the lookup is on, the field has a parent label and that label's
        ' MasterTableUpdate allows it.
        If mtable_use = False Then
            Exit Sub
        End If
        If mparent_label Is Nothing Then
            Exit Sub
        End If
        If mparent_label.MasterTableUpdate = False Then
            Exit Sub
        End If

        ' The previous table is always closed first, so an empty path leaves no table and empty
        ' lists.
        master_table_close()
        If mtable_fullname.Length = 0 Then
            Exit Sub
        End If

        Dim errlist As New List(Of String)
        '参照マスターファイルを準備
        mtable_data = New clsImportData
        With mtable_data
            ' ErrorMessageEnable is switched off while loading and back on at the end. Errors
            ' gathered in ErrorList are passed to the parent label's error list instead.
            .ErrorMessageEnable = False
            .Header = True
            .CsvData.Encode = clsEncode.GetEncodingInfo(Me.mtable_codepage)
            .CsvData.DelimitorType = clsCsvFile.enDelimitor.dmAuto  '拡張子に関係なく同じ方法で読み込まれるようになる

            Dim fname As String = mtable_fullname
            Dim ldir As String = If(mparent_label Is Nothing, "", mparent_label.LabelDirectory)
            ' The file is searched by name under the label's directory, including subdirectories.
            ' An empty result means it was not found, and that is reported with the configured
            ' path.
            fname = clsFileName.SearchFile(clsFileName.enFileType.Import, fname, ldir, IO.SearchOption.AllDirectories, False)
            If fname.Length = 0 Then
                mparent_label.ErrorListAdd(False, Me,
                                            clsMessage.Text("参照マスターファイルがありません"),
                                            mtable_fullname)
                Exit Sub
            Else
                If .OpenDataFile(fname) Then
                    If .TableNames.Count > 0 Then
                        ' If no sheet is chosen, the first table is used; a source without tables
                        ' gets an empty sheet name.
                        If mtable_sheet.Length = 0 Then
                            mtable_sheet = .TableNames(0)
                        End If
                    Else
                        mtable_sheet = ""
                    End If
                    ' The cache is keyed by file, sheet and key column. On a miss, the lists are
                    ' read from the file, the key values are sorted and this field is registered
                    ' in the cache. On a hit, the cached lists are reused without reading column
                    ' values again.
                    Dim ff As clsImportDataCache.clsCacheInfo = clsImportDataCache.Search(fname, mtable_sheet, mtable_key_column)
                    If ff Is Nothing Then
                        mselect_sheet_names = .TableNames.ToArray
                        mselect_column_names = .ColumnNames(mtable_sheet, False).ToArray
                        mselect_key_values = .ColumnValues(mtable_sheet, New String() {mtable_key_column})
                        Array.Sort(mselect_key_values)
                        clsImportDataCache.Add(fname, Me)
                    Else
                        With ff
                            mselect_sheet_names = .ImportSheetNames
                            mselect_column_names = .ImportColumnNames
                            mselect_key_values = .ImportKeyValues
                        End With
                    End If
                End If
            End If
            ' Load errors are forwarded to the parent label with a heading and the path, and their
            ' text is kept in mtable_error for the read-only property; with no errors it is
            ' cleared.
            If .ErrorList.Count > 0 Then
                With errlist
                    .Add(clsMessage.Text("参照マスターファイルを読み込めません"))
                    .Add(mtable_fullname)
                    .AddRange(mtable_data.ErrorList)
                End With
                mparent_label.ErrorListAdd(False, Me, errlist.ToArray)
                mtable_error = .ErrorToString
            Else
                mtable_error = ""
            End If
            .ErrorMessageEnable = True
        End With
    End Sub

    ''' <summary>
    ''' マスター情報を引当検索し、検索結果を配列にする
    ''' </summary>
    ''' <returns>True=検索成功</returns>
    ''' <remarks>
    ''' 入力文字列と参照項目を分離
    ''' キーデータをロードする
    ''' 入力文字列分解
    ''' 参照項目分解
    ''' キー検索
    ''' </remarks>
    Private Function master_table_search() As Boolean
        ' mtable_value is cleared up front. Apart from the early return below, ValueString is
        ' always rewritten at the end, so a lookup that finds nothing clears the field's value.
        ' The return value is True when at least one key matched a row.
        Dim flag As Boolean = False

        mtable_value = ""
        If mtable_use = False OrElse mparent_label Is Nothing Then
            Return flag
        End If

        ' Both the key column and the key text must be non-empty; otherwise no lookup is made and
        ' the cleared value is written to ValueString.
        If mtable_key_column.Length AndAlso mtable_key_text.Length Then
            '検索キーが設定されている場合はマスター情報を検索
            If mtable_data Is Nothing Then
                ' The master is loaded lazily when no table is open yet. If that load leaves no
                ' table, the search is skipped.
                master_table_update()
            End If
            If mtable_data IsNot Nothing Then

                With mtable_data
                    Dim key_table As DataTable = Nothing
                    Dim col_key_name As String = ""
                    Dim col_key_fmt() As String = {""}
                    Dim col_key_sep() As String = {""}
                    Dim srcflg As Boolean = False

                    .ErrorMessageEnable = False
                    .ErrorListClear()
                    '参照項目　KEY:item_name(format) .. format-item READ COLUMN NAME,FORMAT,SEPARATOR のリスト
                    '備わっている文字列分解関数を利用
                    If clsImportData.SplitColumnName(mtable_column, col_key_name, col_key_fmt, col_key_sep) > 0 Then
                        Dim result_list As New List(Of String)
                        ' Several keys can be given separated by tabs, and each one is looked up
                        ' on its own, so "A01" tab "A02" yields two results.
                        Dim search_value() As String = Split(mtable_key_text, vbTab)
                        For Each sk As String In search_value
                            ' With several keys, the table is re-read for each key; with a single
                            ' key it is read once.
                            If key_table Is Nothing OrElse search_value.Count > 1 Then
                                key_table = Nothing
                                If .ReadTableRecord(GetType(DataTable), mtable_sheet, mtable_key_column, sk, col_key_fmt) Then
                                    key_table = .GetDataTable
                                    srcflg = True
                                Else
                                    ' A key with no matching row adds an error, which makes the
                                    ' whole search report a failure. Results found for the other
                                    ' keys are still kept.
                                    .ErrorListAdd(False, String.Format(clsMessage.Text("キー<{0}>の行がありません"), sk))
                                End If
                            End If
                            If key_table IsNot Nothing Then
                                ' Each row is written as the prefix name followed by every column
                                ' value and its separator, and several rows for one key are joined
                                ' by CRLF. For example, prefix "P:" with values 1 and 2 and
                                ' separators "-" and "" gives "P:1-2".
                                Dim result_line As New Text.StringBuilder
                                For rx As Integer = 0 To key_table.Rows.Count - 1
                                    Dim dd As DataRow = key_table.Rows(rx)
                                    If rx > 0 Then
                                        result_line.Append(vbCrLf)
                                    End If
                                    result_line.Append(col_key_name)
                                    For cx As Integer = 0 To key_table.Columns.Count - 1
                                        result_line.Append(dd(cx).ToString)
                                        result_line.Append(col_key_sep(cx))
                                    Next
                                Next
                                result_list.Add(result_line.ToString)
                                flag = True
                            End If
                        Next
                        If result_list.Count > 0 Then
                            ' Results for separate keys are joined with tabs, matching the
                            ' tab-separated key list.
                            mtable_value = Join(result_list.ToArray, vbTab)
                        End If
                    End If
                    ' Any error, including a missing key, is reported to the parent label along
                    ' with the file, sheet, key and column spec.
                    If .ErrorList.Count > 0 Then
                        Dim result_list As New List(Of String)
                        With result_list
                            .Add(clsMessage.Text("マスターデータ該当無し"))
                            .Add(mtable_fullname)
                            .Add(String.Format(clsMessage.Text("シート<{0}>"), mtable_sheet))
                            .Add(String.Format(clsMessage.Text("キー<{0}>"), mtable_key_text))
                            .Add(String.Format(clsMessage.Text("引用<{0}>"), mtable_column))
                            .AddRange(mtable_data.ErrorList)
                        End With
                        mparent_label.ErrorListAdd(False, Me, result_list.ToArray)
                        mtable_error = .ErrorToString
                    Else
                        mtable_error = ""
                    End If
                    .ErrorMessageEnable = True
                End With
            End If
        End If
        ' The result, possibly empty, becomes the field's value.
        ValueString = mtable_value
        Return flag
    End Function

#End Region

#Region "種別_RFID"
    ''' <summary>
    ''' フォント名
    ''' </summary>
    <System.ComponentModel.Category("種別 RFID")>
    <PropertyFieldType(enFieldType.Rfid)>
    <System.ComponentModel.TypeConverter(GetType(clsFontNameConverter))>
    <System.ComponentModel.DefaultValue("ＭＳ ゴシック")>
    <PropertyDisplayName("表示フォント名")>
    <System.ComponentModel.Description("画面表示用フォント名")>
    Public Property RfidDisplayFontName As String

    ''' <summary>
    ''' フォントサイズ
    ''' </summary>
    <System.ComponentModel.Category("種別 RFID")>
    <PropertyFieldType(enFieldType.Rfid)>
    <System.ComponentModel.DefaultValue(GetType(Single), "5")>
    <PropertyDisplayName("表示フォントサイズ")>
    <System.ComponentModel.Description("画面表示用フォントのポイント指定サイズ")>
    Public Property RfidDisplayFontPoint As Single

    ''' <summary>
    ''' タグ識別子 EPC/TID指定
    ''' </summary>
    <System.ComponentModel.Category("種別 RFID")>
    <PropertyFieldType(enFieldType.Rfid)>
    <System.ComponentModel.DefaultValue(GetType(enFieldRfIdSelect), "EPC")>
    <PropertyDisplayName("タグ識別子")>
    <System.ComponentModel.Description("タグ識別子EPCまたはTID指定")>
    Public Property RfidSelect As enFieldRfIdSelect

    ''' <summary>
    ''' MCSモード
    ''' </summary>
    <System.ComponentModel.Category("種別_RFID 拡張設定")>
    <PropertyFieldType(enFieldType.Rfid)>
    <System.ComponentModel.TypeConverter(GetType(clsBooleanTextConverter))>
    <System.ComponentModel.DefaultValue(GetType(Boolean), "False")>
    <PropertyBooleanText("有効", "無効")>
    <PropertyDisplayName("MCSで設定")>
    <System.ComponentModel.Description("MCSモードで使用、16進数のチェックを省略")>
    Public Property RfidMcsMode As Boolean

    ''' <summary>
    ''' RFID項目設定 EPC
    ''' </summary>
    <PropertyDisplayName("EPC")>
    <PropertyFieldType(enFieldType.Rfid)>
    <System.ComponentModel.Editor(GetType(clsTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <System.ComponentModel.Category("種別 RFID")>
    <System.ComponentModel.Description("EPCコード(16進16文字)")>
    Public Property RfidEPC() As String
        Get
            Return mrfid_epc
        End Get
        Set(ByVal Value As String)
            ' The value is stored only when CheckRfidHexString accepts it; rejected input leaves
            ' the previous EPC unchanged.
            If CheckRfidHexString(clsMessage.Text("EPC"), Value, True) Then
                mrfid_epc = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' RFID項目設定 ユーザーデータ
    ''' </summary>
    <PropertyFieldType(enFieldType.Rfid)>
    <PropertyDisplayName("ユーザーデータ")>
    <System.ComponentModel.Editor(GetType(clsTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <System.ComponentModel.Description("ユーザーデータ(16進)")>
    <System.ComponentModel.Category("種別 RFID")>
    Public Property RfidUserData() As String
        Get
            Return mrfid_user
        End Get
        Set(ByVal Value As String)
            ' Rejected input keeps the previous user data, as with the EPC.
            If CheckRfidHexString(clsMessage.Text("ユーザーデータ"), Value, True) Then
                mrfid_user = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' RFID項目設定 タグID
    ''' </summary>
    <PropertyDisplayName("タグID")>
    <PropertyFieldType(enFieldType.Rfid)>
    <System.ComponentModel.Editor(GetType(clsTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <System.ComponentModel.Description("タグID(16進16文字)")>
    <System.ComponentModel.Category("種別 RFID")>
    Public Property RfidTID() As String
        Get
            Return mrfid_tid
        End Get
        Set(ByVal Value As String)
            ' Rejected input keeps the previous tag ID.
            If CheckRfidHexString(clsMessage.Text("タグID"), Value, True) Then
                mrfid_tid = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' RFID項目設定 リザーブ
    ''' </summary>
    <PropertyFieldType(enFieldType.Rfid)>
    <PropertyDisplayName("リザーブデータ")>
    <System.ComponentModel.Editor(GetType(clsTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <System.ComponentModel.Description("リザーブデータ(16進)")>
    <System.ComponentModel.Category("種別 RFID")>
    Public Property RfidReserved() As String
        Get
            Return mrfid_reserved
        End Get
        Set(ByVal Value As String)
            ' Rejected input keeps the previous reserved data.
            If CheckRfidHexString(clsMessage.Text("リザーブデータ"), Value, True) Then
                mrfid_reserved = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' RFID項目設定 アクセスパスワード(32ビット)
    ''' </summary>
    <PropertyDisplayName("アクセスパスワード")>
    <PropertyFieldType(enFieldType.Rfid)>
    <System.ComponentModel.DefaultValue("00000000")>
    <System.ComponentModel.Description("アクセスパスワード(16進8文字)")>
    <System.ComponentModel.Category("種別 RFID")>
    Public Property RfidAccessPassword() As String
        Get
            Return mrfid_access_password
        End Get
        Set(ByVal Value As String)
            ' The checked result replaces the password only when it is exactly 8 characters long;
            ' any other result leaves the current password unchanged.
            Dim d As String = check_rfid_hex_value(Value, 8)
            If d.Length = 8 Then
                mrfid_access_password = d
            End If
        End Set
    End Property

    ''' <summary>
    ''' RFID項目設定 キルパスワード(32ビット)
    ''' </summary>
    <PropertyFieldType(enFieldType.Rfid)>
    <PropertyDisplayName("キルパスワード")>
    <System.ComponentModel.Category("種別 RFID")>
    <System.ComponentModel.DefaultValue("00000000")>
    <System.ComponentModel.Description("キルパスワード(16進8文字)")>
    Public Property RfidKillPassword() As String
        Get
            Return mrfid_kill_password
        End Get
        Set(ByVal Value As String)
            ' The same 8-character rule as the access password applies.
            Dim d As String = check_rfid_hex_value(Value, 8)
            If d.Length = 8 Then
                mrfid_kill_password = d
            End If
        End Set
    End Property

    ''' <summary>
    ''' RFID項目設定 EPCワードアドレス(用)
    ''' </summary>
    <PropertyFieldType(enFieldType.Rfid)>
    <PropertyDisplayName("EPC")>
    <System.ComponentModel.DefaultValue("0000")>
    <System.ComponentModel.Category("種別_RFID 書込アドレス")>
    <System.ComponentModel.Description("EPC書込アドレス(16進4文字)")>
    Public Property RfidEPCAddress() As String
        Get
            Return mrfid_epc_address
        End Get
        Set(ByVal Value As String)
            ' Word addresses must come back from check_rfid_hex_value as exactly 4 characters;
            ' otherwise the previous address is kept.
            Dim d As String = check_rfid_hex_value(Value, 4)
            If d.Length = 4 Then
                mrfid_epc_address = d
            End If
        End Set
    End Property

    ''' <summary>
    ''' RFID項目設定 ユーザワードアドレス(用)
    ''' </summary>
    <System.ComponentModel.DefaultValue("0000")>
    <System.ComponentModel.Category("種別_RFID 書込アドレス")>
    <PropertyDisplayName("ユーザーデータ")>
    <PropertyFieldType(enFieldType.Rfid)>
    <System.ComponentModel.Description("ユーザデータ書込アドレス(16進4文字)")>
    Public Property RfidUserAddress() As String
        Get
            Return mrfid_user_address
        End Get
        Set(ByVal Value As String)
            ' The same 4-character rule as the EPC address applies.
            Dim d As String = check_rfid_hex_value(Value, 4)
            If d.Length = 4 Then
                mrfid_user_address = d
            End If
        End Set
    End Property

    ''' <summary>
    ''' RFID項目設定 TIDワードアドレス(用)
    ''' </summary>
    <PropertyFieldType(enFieldType.Rfid)>
    <PropertyDisplayName("タグID")>
    <System.ComponentModel.Category("種別_RFID 書込アドレス")>
    <System.ComponentModel.Description("タグID書込アドレス(16進4文字)")>
    <System.ComponentModel.DefaultValue("0000")>
    Public Property RfidTIDAddress() As String
        Get
            Return mrfid_tid_address
        End Get
        Set(ByVal Value As String)
            ' The same 4-character rule as the EPC address applies.
            Dim d As String = check_rfid_hex_value(Value, 4)
            If d.Length = 4 Then
                mrfid_tid_address = d
            End If
        End Set
    End Property

    ''' <summary>
    ''' RFID項目設定 リザーブワードアドレス(用)
    ''' </summary>
    <PropertyFieldType(enFieldType.Rfid)>
    <PropertyDisplayName("リザーブ")>
    <System.ComponentModel.Category("種別_RFID 書込アドレス")>
    <System.ComponentModel.Description("リザーブデータ書込アドレス(16進4文字)")>
    <System.ComponentModel.DefaultValue("0000")>
    Public Property RfidReservedAddress() As String
        Get
            Return mrfid_reserved_address
        End Get
        Set(ByVal Value As String)
            ' The same 4-character rule as the EPC address applies.
            Dim d As String = check_rfid_hex_value(Value, 4)
            If d.Length = 4 Then
                mrfid_reserved_address = d
            End If
        End Set
    End Property

#End Region
#Region "W.単語"
    ''' <summary>
    ''' Hidden from the property grid, like WordCode; both are plain stored values with no side
    ''' effects.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Category("W.単語")>
    <System.ComponentModel.Description("単語グループ名")>
    <PropertyDisplayName("グループ")>
    Public Property WordName As String
        Get
            Return mword_name
        End Get
        Set(value As String)
            mword_name = value
        End Set
    End Property

    <PropertyDisplayName("コード")>
    <System.ComponentModel.Category("W.単語")>
    <System.ComponentModel.Description("単語コード")>
    <System.ComponentModel.Browsable(False)>
    Public Property WordCode As String
        Get
            Return mword_code
        End Get
        Set(value As String)
            mword_code = value
        End Set
    End Property
#End Region

End Class
End Namespace
