' Builds a placement map that lays the records of an imported data file onto the label slots of
' printed pages, then applies each slot's record to a label. The constructor opens the file, loads
' the chosen table and calls setup_page, which drops zero-count rows if set up to, totals the
' faces and picks one of four layouts by han style. Each layout fills mmap_info with one entry per
' page, holding one stHanLabelInfo per slot plus the page's sheet and face counts. Callers set
' PageIndex, then ItemIndex, and call LabelImport and LabelImportSave for that slot. MapPages and
' UpdatePage pass the page counts out and back by position.
Imports System.IO
Imports System.Data
Imports System.Text
Imports C1.Win.C1Command
Imports System.Windows.Forms

Namespace Luna
#Region "差込マップ"
Public Class clsHanMap
    Implements IDisposable

#Region "クラス定義"

    Private mimport_data As clsImportData = Nothing         '差込データ
    Private mdata_table As DataTable = Nothing      '差込データテーブル
    ''' <summary>
    ''' Number of label slots on one page; every layout sizes each page's label_info from this
    ''' value.
    ''' </summary>
    Private mlabel_count As Integer = 0             '1ページの最大面数

    ''' <summary>
    ''' Settings and file choices are read from this object, and the constructor writes the actual
    ''' file, table name, table list and column list back onto it.
    ''' </summary>
    Private mhan_info As clsHanSheet.clsHanSheetInfo    '版情報へのシャロウコピー

    ''' <summary>
    ''' Set once here; ErrorListAdd shows a message box only while this is True.
    ''' </summary>
    Private merror_enable As Boolean = True         'エラーメッセージ表示

    '紙面サイズ
    Private mpage_face_name As String = ""
    Private mface_index As Integer = 0
    '処理中の紙面とアイテム
    Private mpage_index As Integer = 0
    Private mitem_index As Integer = 0
    '紙面数と出力枚数
    Private mpage_count As Integer = 0
    ''' <summary>
    ''' Sum of the faces over all kept records, set by setup_page; only setup_page_style20 uses it
    ''' to size the page count.
    ''' </summary>
    Private mtotal_count As Integer = 0

    'ラベルの使用状況
    Private Structure stHanLabelInfo    '行差込データが使えない場合、インデックスの位置が-1になる
        ''' <summary>
        ''' Row in mdata_table, or -1 when setup_label_map found no row for this slot.
        ''' </summary>
        Public data_table_index As Integer          '差込データテーブルのインデックス
        Public label_name As String                 '使用するラベル
        Public label_save_name As String            '差込結果を保存するパターン名
        Public label_print_count As Integer         'アイテムの個数(面未定)
        ''' <summary>
        ''' Two face indexes, one per print face, resolved by setup_label_map from the record's
        ''' face-name or face-index fields.
        ''' </summary>
        Public label_face As Integer()              '差込ラベルの面
        ''' <summary>
        ''' Number of consecutive slots this record fills in setup_page_style20: HanFixCount when it
        ''' is above zero, else label_print_count.
        ''' </summary>
        Public label_map_count As Integer           'ラベルマップに使う数 n面2枚かきならfix_countの倍数
    End Structure
    '紙面の使用状況
    Private Structure stHanMapInfo      'ラベルマップ面の状況
        Public page_mark As Boolean                 '紙面に印刷マーク
        ''' <summary>
        ''' Number of sheets to print for this page.
        ''' </summary>
        Public page_print_count As Integer          '刷る枚数
        ''' <summary>
        ''' Total faces the page produces; each layout derives it differently.
        ''' </summary>
        Public page_finish_count As Integer         '出力された面数
        ''' <summary>
        ''' Only setup_page_style40 sets this, from the automatic mapper.
        ''' </summary>
        Public page_loss_count As Integer           'ロス数
        Public label_info As stHanLabelInfo()       '面毎のラベル情報
        Public map_error As List(Of String)         '差込エラー
    End Structure
    ''' <summary>
    ''' One entry per page, indexed by PageIndex; setup_page always leaves at least one entry.
    ''' </summary>
    Private mmap_info As stHanMapInfo() = Nothing

    'エラーリスト
    Private merror_list As New List(Of String)
    ''' <summary>
    ''' Empty until LabelImportSave asks for a folder; after that it is reused for every later save.
    ''' </summary>
    Private mimport_save_folder As String = ""      '差込結果の保存フォルダ

#End Region

#Region "初期処理"

    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ''' <summary>
    ''' 版情報から差込データを読み込み、マップを作成する
    ''' </summary>
    ''' <param name="hansheet">版</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal hansheet As clsHanSheet)
        ' Steps run in a fixed order: check the slot count, set the CSV options, find and open the
        ' file, pick the table, import it, then build the map.
        mimport_data = New clsImportData
        Dim filename As String
        With hansheet
            mlabel_count = .HanLabelCount
            mhan_info = .HanInfo
        End With
        ' A slot count of zero or less would make every page-count division below fail, so
        ' construction stops here.
        If mlabel_count <= 0 Then
            Throw New Exception(clsMessage.Text("パターンを割り付けられません\n有効なパターンが無いか、現在の版サイズに収まりません", True))
        End If

        With mimport_data
            .Header = mhan_info.ImportFileHeader
            .CsvData.Encode = clsEncode.GetEncodingInfo(mhan_info.ImportFileCodePage)
            .CsvData.DelimitorType = mhan_info.ImportFileDelimitor
            .CsvData.Quotes = mhan_info.ImportFileQuotes
            .CsvData.TrimSpace = mhan_info.ImportFileTrimSpace

            ' Cleared first so it only holds a path once the file has really been opened.
            mhan_info.ImportFileActual = ""
            filename = mhan_info.ImportFile
            ' The stored name is searched for under the han directory and all its subdirectories;
            ' an empty result means no file was found.
            filename = clsFileName.SearchFile(clsFileName.enFileType.Import, filename, mhan_info.HanDirectory, SearchOption.AllDirectories, False)
            If filename.Length = 0 Then
                Throw New Exception(String.Format(clsMessage.Text("差込データファイルがありません\n{0}", True), mhan_info.ImportFile))
            End If

            If .OpenDataFile(filename) Then
                mhan_info.ImportFileActual = filename
                ' With no table chosen yet, the first table in the file is used; a file that
                ' reports no tables leaves the name empty.
                If .TableNames.Count > 0 Then
                    If mhan_info.ImportTableName.Length = 0 Then
                        mhan_info.ImportTableName = .TableNames(0)
                    End If
                Else
                    mhan_info.ImportTableName = ""
                End If
                ' Copied out so the caller can offer the table list for selection.
                mhan_info.SelectTables = .TableNames.ToArray
                Try
                    If .ImportStart(mhan_info.ImportTableName) Then
                        mdata_table = .GetDataTable
                        setup_page()
                    Else
                        Throw New Exception(String.Format(clsMessage.Text("差込データを読み込めません\n{0}({1})", True), mhan_info.ImportFile, mhan_info.ImportTableName))
                    End If
                    ' Also runs when import fails and the exception is thrown, because it comes
                    ' after the Throw only in the success branch.
                    mhan_info.SelectFields = .ColumnNames.ToArray
                Catch
                    ' Any failure during import or map building releases the data table and import
                    ' data before the exception goes on to the caller.
                    Dispose()
                    Throw
                End Try
            Else
                Throw New Exception(String.Format(clsMessage.Text("差込データファイルがありません\n{0}", True), mhan_info.ImportFile))
            End If
        End With
    End Sub

    '  Dispose メソッドは Disposeなし リソースを解放するために実行します。
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposedValue flag makes repeated Dispose calls do nothing after the first.
        If Not Me.disposedValue Then
            If disposing Then
                If mdata_table IsNot Nothing Then
                    mdata_table.Dispose()
                    mdata_table = Nothing
                End If
                If mimport_data IsNot Nothing Then
                    mimport_data.Dispose()
                    mimport_data = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

#Region "プロパティ"

    ''' <summary>
    ''' Setting this replaces the table but does not rebuild the map, so existing data_table_index
    ''' values keep pointing at rows of whatever table is now set.
    ''' </summary>
    Public Property DataTable As DataTable
        Get
            Return mdata_table
        End Get
        Set(ByVal value As DataTable)
            mdata_table = value
        End Set
    End Property

    ''' <summary>
    ''' Changing this after construction does not resize mmap_info; only setup_page uses it.
    ''' </summary>
    Public Property LabelCount As Integer
        Get
            Return mlabel_count
        End Get
        Set(ByVal value As Integer)
            mlabel_count = value
        End Set
    End Property
    Public ReadOnly Property PageCount As Integer
        Get
            Return mpage_count
        End Get
    End Property

    Public Property PageIndex As Integer
        Get
            Return mpage_index
        End Get
        Set(value As Integer)
            ' Values outside the page array are ignored without error, and ItemIndex is not reset,
            ' so set PageIndex first and ItemIndex after it.
            If value >= 0 AndAlso value <= UBound(mmap_info) Then
                mpage_index = value
            End If
        End Set
    End Property
    Public Property ItemIndex As Integer
        Get
            Return mitem_index
        End Get
        Set(value As Integer)
            ' The bound is checked against the page current at the time of the call; a style10
            ' page has a single slot, so only 0 is accepted there.
            If value >= 0 AndAlso value <= UBound(mmap_info(mpage_index).label_info) Then
                mitem_index = value
            End If
        End Set
    End Property

    Public Property PageFaceName As String
        Get
            Return mpage_face_name
        End Get
        Set(ByVal value As String)
            mpage_face_name = value
        End Set
    End Property

    ''' <summary>
    ''' 処理中のアイテムにパターンをインポートする
    ''' </summary>
    ''' <param name="label">インポート先のパターン</param>
    ''' <param name="face">編集対象の面</param>
    ''' <returns>インポートしたかどうか</returns>
    ''' <remarks></remarks>
    Public Function LabelImport(ByVal label As clsLabel, ByVal face As Integer) As Boolean
        Dim ret As Boolean = False

        ' A slot with no label name, such as one left at its defaults by setup_page_style40,
        ' returns False without loading anything.
        With mmap_info(mpage_index).label_info(mitem_index)
            If .label_name IsNot Nothing AndAlso .label_name.Length > 0 Then
                ' The label file is searched for in this order: the han label's folder, the import
                ' file's folder, the han directory, then the current path.
                Dim pathinfo As String = String.Join(";", _
                        {clsFileName.GetDirectoryName(mhan_info.LabelFullName), _
                         clsFileName.GetDirectoryName(mhan_info.ImportFile), _
                         mhan_info.HanDirectory, _
                         clsFileName.CurrentPath _
                         })
                ' The label is loaded first, then the current slot's record values are written
                ' into its fields for the given face.
                If label.LoadAll(.label_name, pathinfo, True, mhan_info.ImportSaveNameToWide) Then
                    If map_label(mmap_info(mpage_index).label_info(mitem_index), label, face) Then
                        ret = True
                    End If
                End If
            End If
        End With

        Return ret
    End Function

    ''' <summary>
    ''' 処理中のアイテムのパターンを保存
    ''' </summary>
    ''' <param name="label">保存するラベル</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LabelImportSave(ByVal label As clsLabel, ByRef savefile As String, ByRef cancel As Boolean) As Boolean
        ' The result is True only when the label was written; cancel tells a dialog dismissal
        ' apart from a failed save.
        LabelImportSave = False
        cancel = False
        With mmap_info(mpage_index).label_info(mitem_index)
            Dim savename As String = ""
            If .label_save_name IsNot Nothing AndAlso .label_save_name.Length > 0 Then
                savename = .label_save_name
            End If

            ' The folder is asked for only once, and only when the record gives its own save name;
            ' later calls reuse the folder.
            If mimport_save_folder.Length = 0 AndAlso savename.Length > 0 Then
                Using fbd As New FolderBrowserDialog
                    With fbd
                        .Description = clsMessage.Text("差込結果のパターンを保存するフォルダ")
                        .SelectedPath = mhan_info.HanDirectory
                        If .ShowDialog <> Windows.Forms.DialogResult.OK Then
                            cancel = True
                            Exit Function
                        End If
                        mimport_save_folder = .SelectedPath
                    End With
                End Using
            End If

            ' With no save name from the record, a file dialog opens on every call, and its folder
            ' becomes the folder for later saves.
            If savename.Length = 0 Then
                Using sfd As New SaveFileDialog()
                    With sfd
                        .Title = clsMessage.Text("差込結果を保存するパターン名")
                        .InitialDirectory = mimport_save_folder
                        .FileName = ""
                        Dim dialoginfo = New clsFileName.clsFileDialogInfo(clsFileName.enFileType.Pattern, True)
                        .DefaultExt = dialoginfo.DefaultExt
                        .Filter = dialoginfo.Filter
                        .FilterIndex = dialoginfo.FilterIndex

                        If .ShowDialog <> Windows.Forms.DialogResult.OK Then
                            cancel = True
                            Exit Function
                        End If
                        ' Only the folder and the bare name are kept; the pattern extension is
                        ' added again when the path is built below.
                        mimport_save_folder = clsFileName.GetDirectoryName(.FileName)
                        savename = clsFileName.GetFileNameWithoutExtension(.FileName)
                    End With
                End Using
            Else
                ' Depending on the han setting, characters not allowed in file names are either
                ' converted to their wide forms or the save is refused and logged on the label.
                If mhan_info.ImportSaveNameToWide Then
                    savename = clsFileName.ReplaceInvalidCharToWide(savename)
                Else
                    If clsFileName.ContainInvalidChar(savename) Then
                        label.ErrorListAdd(True, clsMessage.Text("差込結果ファイルを保存できません"), _
                            String.Format(clsMessage.Text("ファイル名に使えない文字が使用されています{0}{1}"), vbCrLf, savename))
                        Exit Function
                    End If
                End If
            End If

            ' For example, folder C:\out and name A12 give C:\out\A12 followed by the pattern file
            ' type's default extension.
            Dim savepath As String = Path.Combine(mimport_save_folder, savename & clsFileName.DefaultDotExt(clsFileName.enFileType.Pattern, True))
            ' savefile is only assigned when SaveAll succeeds; on failure the caller's value is
            ' left unchanged.
            If label.SaveAll(savepath) Then
                savefile = savepath
                LabelImportSave = True
            End If
        End With
    End Function

    Public Function LabelImportFace() As Integer()
        LabelImportFace = {-1, -1}

        With mmap_info(mpage_index).label_info(mitem_index)
            ' Returns the slot's two-element face array as it is, not a copy.
            Return .label_face
        End With
    End Function

    Public Function LabelImportCount() As Integer
        LabelImportCount = 0

        With mmap_info(mpage_index).label_info(mitem_index)
            Return .label_print_count
        End With
    End Function
    Public Function LabelMapCount() As Integer
        LabelMapCount = 0
        With mmap_info(mpage_index).label_info(mitem_index)
            Return .label_map_count
        End With
    End Function
    Public Function PagePrintCount() As Integer
        PagePrintCount = 0
        With mmap_info(mpage_index)
            Return .page_print_count
        End With
    End Function
    Public Function PagePrintCount(ByVal idx As Integer) As Integer
        PagePrintCount = 0
        ' An index outside the page array gives 0 instead of throwing.
        Try
            With mmap_info(idx)
                Return .page_print_count
            End With
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' 処理中の紙面の先頭アイテムのデータ行
    ''' </summary>
    Public Function PageImportRow() As Integer
        ' Reads slot 0 of the current page, so it is -1 when that slot got no data row.
        Return mmap_info(mpage_index).label_info(0).data_table_index
    End Function
    Public Function PageFinishedCount() As Integer
        PageFinishedCount = 0
        With mmap_info(mpage_index)
            Return .page_finish_count
        End With
    End Function
    Public Function ReplaceImportItem(ByVal row As Integer, ByVal src As String) As String
        ReplaceImportItem = src
        ' Blank input, or input from which no column names are parsed, comes back unchanged.
        If Trim(src).Length = 0 Then Exit Function
        Dim colname() As String = {""}
        Dim sepchar() As String = {""}
        Dim source As String = ""
        ' The parser splits src into a leading text, column names and the separators that follow
        ' each name, and the result is rebuilt in that order.
        If clsImportData.SplitColumnNamePar(src, source, colname, sepchar) > 0 Then
            Dim sb As New StringBuilder
            sb.Append(source)

            Dim idx As Integer
            For i As Integer = 0 To colname.Length - 1
                ' Column names are matched against the import's column list; an unknown name stays
                ' in the output as [name].
                idx = mimport_data.ColumnNames.IndexOf(colname(i))
                If idx >= 0 Then
                    sb.Append(mdata_table.Rows(row).Item(idx).ToString)
                Else
                    sb.Append("[" & colname(i) & "]")
                End If
                sb.Append(sepchar(i))
            Next
            ReplaceImportItem = sb.ToString
        End If
    End Function
    ''' <summary>
    ''' 処理中だったマップを包括型クラスにして返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MapPages() As List(Of clsHanMapAuto.clsMapPage)
        ' Each page becomes a clsMapPage with its mark and counts, and one item per slot holding
        ' its data row and print count.
        Dim retlist As New List(Of clsHanMapAuto.clsMapPage)
        For Each mi In mmap_info
            Dim mp As New clsHanMapAuto.clsMapPage
            With mi
                mp.Mark = .page_mark
                mp.PrintCount = .page_print_count
                mp.FinishCount = .page_finish_count
                mp.LossCount = .page_loss_count
                For n As Integer = 0 To .label_info.Count - 1
                    With .label_info(n)
                        mp.AddItem(.data_table_index, .label_print_count)
                    End With
                Next
            End With
            retlist.Add(mp)
        Next
        Return retlist
    End Function
    ''' <summary>
    ''' Mapの情報を更新
    ''' </summary>
    ''' <param name="mappage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdatePage(ByVal mappage As List(Of clsHanMapAuto.clsMapPage)) As Integer
        ' Pages are matched by position; only the mark, print count and finish count are copied
        ' back, and mappage must not have more entries than mmap_info.
        For n As Integer = 0 To mappage.Count - 1
            With mmap_info(n)
                .page_mark = mappage(n).Mark
                .page_print_count = mappage(n).PrintCount
                .page_finish_count = mappage(n).FinishCount
            End With
        Next

    End Function
#End Region

#Region "FUNCTION"

    ''' <summary>
    ''' 差込処理のエラーリスト
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ErrorList() As List(Of String)
        Return merror_list
    End Function

    ''' <summary>
    ''' エラーメッセージをリストを消去
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ErrorListClear()
        merror_list.Clear()
    End Sub

    ''' <summary>
    ''' エラーリストにメッセージを追加
    ''' </summary>
    ''' <param name="display_msg">MeaageBox を表示するか？</param>
    ''' <param name="row">データの行インデックス</param>
    ''' <param name="msg">表示するメッセージ</param>
    ''' <remarks></remarks>
    Public Sub ErrorListAdd(ByVal display_msg As Boolean, ByVal row As Integer, ByVal ParamArray msg() As String)
        'まずここにエラーを追加する
        Dim key_msg As String = (row + 1).ToString & vbTab & Join(msg, vbTab)       '番号を除く全てのメッセージで同一判定
        ' The key is the one-based row number, a tab, then the messages joined by tabs; it is
        ' added only if the same key is not already listed. For example, row 4 gives a key
        ' starting with 5 and a tab, so the same message for another row is still added.
        With merror_list
            Dim fi As Integer = .IndexOf(key_msg)
            If fi < 0 Then .Add(key_msg)
        End With

        ' The box title shows the zero-based row, while the list entry above uses row + 1.
        If display_msg AndAlso merror_enable Then
            MsgBox(Join(msg, vbCrLf), vbCritical, String.Format(clsMessage.Text("差込エラー 行:{0}"), row))
        End If
    End Sub

    ''' <summary>
    ''' エラーリストに、エラーリストを追加
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <remarks></remarks>
    Public Sub ErrorListAddRange(ByVal msg As List(Of String))
        ' Entries already in the list are skipped, and so are repeats within msg.
        With merror_list
            For Each src As String In msg
                Dim fi As Integer = .IndexOf(src)
                If fi < 0 Then .Add(src)
            Next
        End With
    End Sub

    Public Sub setup_page()
        ' Local alias for the han settings, used while the count totals are worked out.
        Dim hansheet = mhan_info

        '差込データを操作する
        Dim print_count As Integer

        'データのアイテムの数
        Dim row As Integer
        mtotal_count = 0
        Try
            ' Rows are visited from last to first so that removing one does not shift the rows
            ' still to be visited.
            For row = mdata_table.Rows.Count - 1 To 0 Step -1
                print_count = get_record_item_integer(row, hansheet.ImportFieldPrintCount, 0)
                ' A missing or non-numeric count reads as 0, so with HanPurgeCount0 set such rows
                ' are removed as well.
                If print_count = 0 AndAlso hansheet.HanPurgeCount0 Then
                    mdata_table.Rows.RemoveAt(row)
                Else
                    ' A fixed count replaces each record's own count in the total. E.g. counts 3
                    ' and 5 with add count 1 give 4+6=10, while fix count 2 gives 2+2=4. Every
                    ' kept record takes at least one face.
                    If hansheet.HanFixCount > 0 Then
                        mtotal_count += hansheet.HanFixCount
                    Else
                        mtotal_count += Math.Max(print_count + hansheet.HanAddCount, 1)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        ' Pattern30 and Pattern40 share one routine, which passes the style on to the automatic
        ' mapper; any other style leaves mpage_count unchanged.
        Select Case mhan_info.HanStyle
            Case clsHanSheet.clsHanSheetInfo.enHanStyle.Pattern0
                setup_page_style0()
            Case clsHanSheet.clsHanSheetInfo.enHanStyle.Pattern10
                setup_page_style10()
            Case clsHanSheet.clsHanSheetInfo.enHanStyle.Pattern20
                setup_page_style20()
            Case clsHanSheet.clsHanSheetInfo.enHanStyle.Pattern30, clsHanSheet.clsHanSheetInfo.enHanStyle.Pattern40
                setup_page_style40()
        End Select

        ' When no pages were built, one empty page with one slot and a two-element face array is
        ' made, so the accessors for page 0, item 0 do not fail.
        If mpage_count <= 0 Then
            ReDim mmap_info(0)
            ReDim mmap_info(0).label_info(0)
            ReDim mmap_info(0).label_info(0).label_face(1)
        End If
    End Sub

    ''' <summary>
    ''' ArticleMap
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setup_page_style0()
        '紙面の数
        mpage_count = (mdata_table.Rows.Count + (mlabel_count - 1)) \ mlabel_count  'データの行数
        ' Each record fills one slot and pages round up: for example, 10 rows on 4 slots give
        ' (10+3)\4 = 3 pages, and the last 2 slots of page 3 get index -1.
        If mpage_count <= 0 Then Exit Sub
        '各ページのラベル
        ReDim mmap_info(mpage_count - 1)

        Dim data_index As Integer = 0
        '各ページのラベル
        For n As Integer = 0 To mpage_count - 1
            Dim page_map_count As Integer = 0       '面の合計
            Dim print_count As Integer = 0          '印刷数

            With mmap_info(n)
                ReDim .label_info(mlabel_count - 1)
                .map_error = New List(Of String)
                For m As Integer = 0 To mlabel_count - 1
                    ' data_index moves only when a slot received a row, so records fill slots in
                    ' order with no gaps.
                    If setup_label_map(.label_info(m), data_index) Then
                        With .label_info(m)
                            'ラベルの印刷部数
                            If print_count < .label_map_count Then print_count = .label_map_count
                            page_map_count += .label_map_count
                        End With
                        data_index += 1
                    End If
                Next
                ' Sheets are the largest label_map_count on the page, because one sheet carries
                ' one of each slot; faces are the sum of the slots' counts.
                .page_mark = True
                .page_print_count = print_count
                .page_finish_count = page_map_count
            End With
        Next
    End Sub

    ''' <summary>
    ''' ArticleAllPage
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setup_page_style10()
        '紙面の数
        mpage_count = mdata_table.Rows.Count  'データの行数
        ' Each record gets a page of its own holding one slot, so the page count equals the row
        ' count.
        If mpage_count <= 0 Then Exit Sub
        '各ページのラベル
        ReDim mmap_info(mpage_count - 1)

        Dim data_index As Integer = 0
        '各ページのラベル
        For n As Integer = 0 To mpage_count - 1
            Dim page_map_count As Integer = 0       '面の合計

            With mmap_info(n)
                ReDim .label_info(0)
                .map_error = New List(Of String)
                If setup_label_map(.label_info(0), data_index) Then
                    page_map_count = .label_info(0).label_map_count
                    data_index += 1
                End If
                .page_mark = True
                .page_finish_count = page_map_count
                ' Sheets are the record's faces divided over the page's slots, rounded up: 7 faces
                ' on 4 slots give (7+3)\4 = 2 sheets.
                .page_print_count = (page_map_count + (mlabel_count - 1)) \ mlabel_count
            End With
        Next
    End Sub

    ''' <summary>
    ''' 1レコードの面数で所定の部数を出力する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setup_page_style20()
        '紙面の数
        mpage_count = (mtotal_count + (mlabel_count - 1)) \ mlabel_count  'タック数
        ' Pages come from the face total rounded up: for example, counts 3 and 5 with no fixed or
        ' added count give a total of 8, which on 4 slots is 2 pages.
        If mpage_count <= 0 Then Exit Sub
        '各ページのラベル
        ReDim mmap_info(mpage_count - 1)

        Dim data_index As Integer = 0
        ' Counts how many slots the current record has filled so far; it carries across page
        ' breaks, so one record can run from one page onto the next.
        Dim slice_index As Integer = 0
        '各ページのラベル
        For n As Integer = 0 To mpage_count - 1
            Dim page_map_count As Integer = 0       '面の合計
            Dim print_count As Integer = 0          '印刷数
            Dim slice_face_count As Integer = 0     'ラベルの合計
            With mmap_info(n)
                ReDim .label_info(mlabel_count - 1)
                .map_error = New List(Of String)
                For m As Integer = 0 To mlabel_count - 1
                    If setup_label_map(.label_info(m), data_index) Then
                        With .label_info(m)
                            'ラベルの印刷部数
                            If print_count < .label_print_count Then print_count = .label_print_count
                            page_map_count += 1
                            slice_face_count += .label_print_count
                            'データの内の面数
                            slice_index += 1        '1個表示された
                            'テンプレートの数を表示した
                            If slice_index >= .label_map_count Then
                                ' A record whose map count is 0 or negative still takes one slot,
                                ' because the counter is already 1 when it is compared, which
                                ' matches the minimum of 1 used in setup_page.
                                slice_index = 0
                                data_index += 1
                            End If
                        End With
                    End If
                Next
                With mhan_info
                    If .HanFixCount > 0 Then
                        ' With a fixed count, sheets are the largest count divided by it, rounded
                        ' up. For example, fix 2 with counts 5 and 3 on 4 slots gives 3 sheets,
                        ' and faces become (5+5+3+3)/2 = 8. With no fixed count, or counts within
                        ' it, one sheet is printed.
                        If print_count > .HanFixCount Then          'ラベルは所定面数以上に印刷できない
                            print_count = CInt(Math.Ceiling(print_count / .HanFixCount))
                            page_map_count = CInt(Math.Ceiling(slice_face_count / .HanFixCount))
                        Else
                            print_count = 1
                        End If
                    Else                'ラベル面数は制限なし
                        print_count = 1
                    End If
                End With
                .page_mark = True
                .page_print_count = print_count
                .page_finish_count = page_map_count
            End With
        Next
    End Sub

    ''' <summary>
    ''' 自動/ダイレクト面付け
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setup_page_style40()
        '列番号を得る
        Dim count_column As Integer = Me.GetColumnIndex(mhan_info.ImportFieldPrintCount)
        ' Without a print-count column the automatic mapper is not run, mpage_count stays 0, and
        ' setup_page builds the single empty page.
        If count_column < 0 Then Exit Sub

        ' The mapper works on the data table using the count column and HanAddCount, and is
        ' disposed once its results have been copied out.
        Using auto As New clsHanMapAuto(mdata_table, count_column, mhan_info.HanAddCount)
            With auto
                .MapThreshold = mhan_info.HanAutoThreshold
                .MapEven = mlabel_count
                Select Case mhan_info.HanStyle
                    Case clsHanSheet.clsHanSheetInfo.enHanStyle.Pattern30
                        .MapExecuteStyle30()
                    Case clsHanSheet.clsHanSheetInfo.enHanStyle.Pattern40
                        .MapExecuteStyle40()
                End Select

                ' MapRecord and MapPage are read inside the Using block below, before the mapper
                ' is disposed.
                mpage_count = .MapPageCount
            End With

            ' mmap_info is only sized after the mapper reports a page count above zero.
            If mpage_count <= 0 Then Exit Sub

            '各ページのラベル
            ReDim mmap_info(mpage_count - 1)

            For n As Integer = 0 To mpage_count - 1
                With mmap_info(n)
                    Dim data As Boolean = False
                    ReDim .label_info(mlabel_count - 1)
                    .map_error = New List(Of String)
                    For m As Integer = 0 To mlabel_count - 1
                        ' A slot with no record keeps its default values, including a label_name
                        ' of Nothing, so LabelImport does nothing for it.
                        Dim rec As clsHanMapAuto.clsMapRecord = auto.MapRecord(n, m)
                        If rec IsNot Nothing Then
                            If setup_label_map(.label_info(m), rec.Index) Then
                                data = True
                            End If
                        End If
                    Next
                    ' A page with no placed record keeps page_mark False and all counts at 0.
                    If data Then
                        .page_mark = True
                        .page_print_count = auto.MapPage(n).PrintCount
                        .page_finish_count = auto.MapPage(n).FinishCount
                        .page_loss_count = auto.MapPage(n).LossCount        'ロス
                    End If
                End With
            Next
        End Using
    End Sub

    Private Function setup_label_map(ByRef linfo As stHanLabelInfo, ByVal rindex As Integer) As Boolean
        setup_label_map = True

        ' A row index past the end of the table marks the slot as empty with -1 and returns False,
        ' which the callers use to stop advancing their data index.
        If rindex < mdata_table.Rows.Count Then
            linfo.data_table_index = rindex
            '有効なデータがある
            Dim map_decho() As Integer
            Dim map_face_name() As String
            With mhan_info
                '各面のデータインポート
                map_decho = { _
                    .LabelPrintFace1, _
                    .LabelPrintFace2}
                ' Face names of the han label, used to turn a face name from the data into a face
                ' position.
                map_face_name = .Label.LabelFaceNames
                '面名称から得る面番号
                Dim face_idx As Integer
                Dim face_name As String
                Dim face_pos As Integer
                For n As Integer = 0 To map_decho.Length - 1
                    ' Each of the two faces starts from the han setting and can be overridden by
                    ' the record's face-index field, then by its face-name field.
                    face_idx = get_record_item_integer(rindex, .ImportFieldFaceIndexArray(n), map_decho(n))
                    face_name = get_record_item_string(rindex, .ImportFieldFaceNameArray(n))
                    If face_name IsNot Nothing AndAlso face_name.Length > 0 Then
                        'この名前の面に
                        face_pos = Array.IndexOf(map_face_name, face_name)
                        ' A name found among the label's faces wins over any index. An unknown
                        ' name keeps the index and is logged only for faces the label actually
                        ' has.
                        If face_pos >= 0 Then
                            'この位置に割り当てる
                            face_idx = face_pos
                        Else
                            If n < .Label.LabelFaceCount Then       '個別指定の時
                                ErrorListAdd(False, rindex, .ImportFileActual, _
                                    String.Format(clsMessage.Text("指定の面がありません 項目名<{0}> / 面の名前<{1}>"), .ImportFieldFaceNameArray(n), face_name))
                            End If
                        End If
                    Else
                        ' An index out of the label's face range is kept as it is, and is logged
                        ' only when an index field is set and this face exists on the label.
                        If face_idx < 0 OrElse face_idx >= .Label.LabelFaceCount Then
                            'エラー 置き換え対象外の面
                            If n < .Label.LabelFaceCount AndAlso .ImportFieldFaceIndexArray(n).Length > 0 Then
                                ErrorListAdd(False, rindex, .ImportFileActual, _
                                    String.Format(clsMessage.Text("指定の面がありません 項目名<{0}> / 面のインデックス<{1}>"), .ImportFieldFaceIndexArray(n), face_idx))
                            End If
                        End If
                    End If
                    ' The resolved index is stored even if it was invalid; map_label compares it
                    ' with each face number and skips faces that do not match.
                    map_decho(n) = face_idx
                Next
            End With

            ' The record can name its own label file; otherwise the han label is used. A save name
            ' can also come from the data, with an empty string meaning none.
            linfo.label_name = get_record_item_string(rindex, mhan_info.ImportFieldLabelName, mhan_info.LabelFullName)
            linfo.label_save_name = get_record_item_string(rindex, mhan_info.ImportFieldLabelSaveName, "")
            linfo.label_face = map_decho
            ' The print count is the record's count plus HanAddCount: a count of 3 with an add
            ' count of 1 gives 4.
            linfo.label_print_count = get_record_item_integer(rindex, mhan_info.ImportFieldPrintCount, 0) + mhan_info.HanAddCount
            If mhan_info.HanFixCount > 0 Then
                linfo.label_map_count = mhan_info.HanFixCount
            Else
                linfo.label_map_count = linfo.label_print_count
            End If
        Else
            ' Marks the slot as having no data for PageImportRow and for the callers' checks.
            linfo.data_table_index = -1
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 項目名の示す列のインデックスを取る
    ''' </summary>
    ''' <param name="fname">項目名称</param>
    ''' <returns>列インデックス</returns>
    ''' <remarks></remarks>
    Public Function GetColumnIndex(ByVal fname As String) As Integer
        GetColumnIndex = -1
        ' Blank names return -1 without a lookup; otherwise the position in the import's column
        ' list, or -1 when absent.
        If Trim(fname).Length > 0 Then
            GetColumnIndex = mimport_data.ColumnNames.IndexOf(fname)
        End If
    End Function

    ''' <summary>
    ''' インポートデータの行/列の項目を得る
    ''' </summary>
    ''' <param name="row">行インデックス</param>
    ''' <param name="fname">列項目</param>
    ''' <param name="defvalue">データがない時の値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function get_record_item_string(ByVal row As Integer, ByVal fname As String, Optional ByVal defvalue As String = Nothing, Optional ByVal exon As Boolean = False) As String
        ' Lookup by field name is left to clsImportData.ParseImportField; exon is passed through
        ' unchanged.
        Return mimport_data.ParseImportField(row, fname, defvalue, exon)
    End Function
    ''' <summary>
    ''' 行データの文字列項目を数値に変換する
    ''' </summary>
    ''' <param name="row">行インデックス</param>
    ''' <param name="fname">列項目</param>
    ''' <param name="defvalue">文字列に数値を含まない場合にかえす数値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function get_record_item_integer(ByVal row As Integer, ByVal fname As String, _
                                       Optional ByVal defvalue As Integer = 0) As Integer
        'データの印刷部数
        Dim ret As Integer = defvalue
        ' An empty or missing value, or one IsNumeric rejects, returns defvalue.
        Dim tmp As String = get_record_item_string(row, fname)
        If tmp IsNot Nothing AndAlso tmp.Length > 0 Then
            Try
                ' IsNumeric accepts strings such as 1.5 or values beyond the Int32 range, which
                ' Convert.ToInt32 then rejects with an exception.
                If IsNumeric(tmp) Then
                    ret = Convert.ToInt32(tmp)
                End If
            Catch ex As Exception
                ' A failed conversion is logged for that row, but not shown, and defvalue is
                ' returned.
                ErrorListAdd(False, row, String.Format(clsMessage.Text("項目名<{0}> 差込"), fname), ex.Message)
            End Try
        End If

        Return ret
    End Function
    ''' <summary>
    ''' マップ情報に従って差込パターンデータを生成する
    ''' </summary>
    ''' <param name="info">差込マップ情報</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function map_label(ByRef info As stHanLabelInfo, ByVal label As clsLabel, ByVal face As Integer) As Boolean
        Dim ret As Boolean = False
        Dim buffer As String

        Dim field_count As Integer = 0
        With label
            For n As Integer = 0 To .LabelFaceCount - 1
                '編集対象の内容で無ければなにもしない
                If face < 0 OrElse face = n Then
                    ' A face value below zero means all faces; otherwise only the face with the
                    ' same number is filled.
                    For Each lay As clsLayout In .Label(n).Layers
                        For Each fld As clsLayoutField In lay.Fields
                            With fld
                                ' Only fields bound to an import item name take data; all other
                                ' fields keep what LoadAll loaded.
                                If .ImportItemName.Trim.Length > 0 Then
                                    Try
                                        ' The value is read from the slot's row with an empty
                                        ' default, and exon is set to True.
                                        buffer = get_record_item_string(info.data_table_index, .ImportItemName, "", True)
                                        '＃差込データに履歴を含む対応
                                        If .MasterTableUse Then
                                            ' For fields that use a master table, the data value
                                            ' becomes the lookup key instead of the shown text.
                                            .MasterTableKey = buffer
                                        Else
                                            .ValueString = buffer
                                        End If
                                    Catch ex As Exception
                                        ' On error both the key and the text are cleared, so no
                                        ' stale value is left, and the error is logged on the
                                        ' label rather than in this map.
                                        .MasterTableKey = ""
                                        .ValueString = ""
                                        label.ErrorListAdd(False, fld, ex.Message)
                                    End Try
                                End If
                            End With
                        Next
                    Next
                    ' True as soon as one face matches, even when that face has no bound fields; a
                    ' face number outside the label gives False.
                    ret = True
                End If
            Next
        End With
        Return ret
    End Function

#End Region

End Class
#End Region
End Namespace
