' Opens the import data file named in the print settings, keeps one page per row whose print count
' is not zero, and later fills a label from the current page's row. The constructor finds and
' opens the file, picks a table, takes its DataTable and runs setup_page, which builds mmap_info
' with each row's label name, save name, two face indexes and print count. It throws if any step
' fails or any errors were collected. Callers then set PageIndex and call LabelImport,
' LabelImportFace, LabelImportCount and LabelImportSave, which all read mmap_info(mpage_index).
' The save folder is asked for once and reused, and Dispose releases the table and the import
' reader.
Option Strict On

Imports System.IO
Imports System.Data
Imports System.Data.OleDb

Namespace Luna
Public Class clsLabelMap
    Implements IDisposable
    ''' <summary>
    ''' Per-page values read from one row: the row index in mdata_table, the label file to load, the
    ''' name to save the filled result under, the copy count and the indexes of the two faces.
    ''' </summary>
    Private Structure stLabelInfo
        Dim data_table_index As Integer
        Dim label_name As String
        Dim label_save_name As String
        Dim label_print_count As Integer
        ''' <summary>
        ''' Built with two elements, one for each printer face, by setup_page_style0 and by the
        ''' empty fallback in setup_page.
        ''' </summary>
        Dim label_face() As Integer
    End Structure
    Private Structure stMapInfo
        Dim label_info As stLabelInfo
        Dim map_error As List(Of String)
    End Structure
    Private mimport_data As clsImportData = Nothing
    Private mdata_table As DataTable = Nothing
    Private mprint_info As clsLabelPrint.clsLabelPrintInfo
    ''' <summary>
    ''' Read by ErrorListAdd together with display_msg to decide whether a message box appears.
    ''' </summary>
    Private merror_enable As Boolean = True
    ''' <summary>
    ''' Sum of label_print_count over all pages, rebuilt by setup_page_style0.
    ''' </summary>
    Private mtotal_count As Integer = 0
    Private mpage_count As Integer = 0
    Private mpage_index As Integer = 0
    ''' <summary>
    ''' One entry per page, in the same order as the rows left in mdata_table. When no rows remain
    ''' it holds a single empty entry, so index 0 is still valid.
    ''' </summary>
    Private mmap_info() As stMapInfo = Nothing
    Private merror_list As New List(Of String)
    ''' <summary>
    ''' Stays empty until the first save with a save name, then keeps the folder chosen in the
    ''' dialog for every later page.
    ''' </summary>
    Private mimport_save_folder As String = ""

    ''' <summary>
    ''' Needs labelprint.Info to be filled in. Any error here, including collected row errors, is
    ''' raised as an exception after the table and reader have been released.
    ''' </summary>
    Public Sub New(ByVal labelprint As clsLabelPrint)
        mimport_data = New clsImportData
        mprint_info = labelprint.Info
        With mimport_data
            .Header = mprint_info.ImportFileHeader
            .CsvData.Encode = clsEncode.GetEncodingInfo(mprint_info.ImportFileCodePage)
            '区切設定
            .CsvData.DelimitorType = mprint_info.ImportFileDelimitor
            '区切り文字が空(項目全体:ダブルクォーテーション"で囲まれています)
            .CsvData.Quotes = mprint_info.ImportFileQuotes
            '両端の空白を削除する
            .CsvData.TrimSpace = mprint_info.ImportFileTrimSpace

            ' Cleared first, so it stays empty unless the file is actually opened.
            mprint_info.ImportFileActual = ""
            Dim df As String = mprint_info.ImportFile
            ' Searches for the file under the print Directory and all of its subfolders. An empty
            ' result means it was not found.
            df = clsFileName.SearchFile(clsFileName.enFileType.Import, df, mprint_info.Directory, System.IO.SearchOption.AllDirectories, False)
            If df.Length = 0 Then
                Throw New Exception((String.Format(clsMessage.Text("差込データファイルがありません\n{0}", True), mprint_info.ImportFile)))
            End If
            If .OpenDataFile(df) = True Then
                Try
                    mprint_info.ImportFileActual = df
                    If .TableNames.Count > 0 Then
                        ' A table name already set in the settings is kept. Otherwise the first
                        ' table is used.
                        If mprint_info.ImportTableName.Length = 0 Then
                            mprint_info.ImportTableName = .TableNames(0)
                        End If
                    Else
                        mprint_info.ImportTableName = ""
                    End If
                    mprint_info.SelectTables = .TableNames.ToArray
                    If .ImportStart(mprint_info.ImportTableName) = True Then
                        mdata_table = .GetDataTable
                        setup_page()
                        ' Only the first error is shown, with its tabs turned into line breaks.
                        ' With 3 errors, the message is the first one plus a note that 2 more
                        ' exist.
                        If ErrorList.Count > 0 Then
                            Dim m As String = ErrorList(0).Replace(Chr(9), vbNewLine)
                            If ErrorList.Count > 1 Then
                                m &= vbNewLine & String.Format(clsMessage.Text(" ... ほかに {0} 件のエラーがあります"), ErrorList.Count - 1)
                            End If
                            Throw New Exception(m)
                        End If

                    Else
                        Throw New Exception((String.Format(clsMessage.Text("差込データを読み込めません\n{0}({1})", True), mprint_info.ImportFile, mprint_info.ImportTableName)))
                    End If
                    ' Column names are recorded only after a successful import.
                    mprint_info.SelectFields = .ColumnNames.ToArray
                Catch
                    ' Releases the table and reader before rethrowing, so the caller never gets a
                    ' half-built object holding the file open.
                    Dispose()
                    Throw
                End Try
            Else
                Throw New Exception((String.Format(clsMessage.Text("差込データファイルがありません\n{0}", True), mprint_info.ImportFile)))
            End If
        End With
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Once the flag is set, later calls do nothing.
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

    ' この Visual Basic コードは、破棄可能なパターンを正しく実装するために追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Property DataTable() As DataTable
        Get
            Return mdata_table
        End Get
        Set(ByVal value As DataTable)
            mdata_table = value
        End Set
    End Property
    Public ReadOnly Property PageCount() As Integer
        Get
            Return mpage_count
        End Get
    End Property
    Public Property PageIndex() As Integer
        Get
            Return mpage_index
        End Get
        Set(ByVal value As Integer)
            ' Values outside 0 to UBound are ignored and the current page is kept. With 5 pages,
            ' setting 5 or -1 changes nothing.
            If value >= 0 AndAlso value <= UBound(mmap_info) Then
                mpage_index = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' If the row names a label file, it is loaded first. The search covers the label's folder, the
    ''' import file's folder and the print Directory, joined with ";". loaded becomes True only
    ''' after a successful load. A failed load returns False without mapping. An empty name maps
    ''' onto the label as it already is.
    ''' </summary>
    Public Function LabelImport(ByVal label As clsLabel, ByRef loaded As Boolean) As Boolean
        LabelImport = False
        With mmap_info(mpage_index)
            'ラベルファイルをロードする
            If .label_info.label_name IsNot Nothing AndAlso .label_info.label_name.Length > 0 Then
                Dim path As String '取込時に指定フォルダ名を追加してネット越しに探せるようにする
                With mprint_info
                    Dim folders() As String
                    folders = New String() {clsFileName.GetDirectoryName(.LabelFullName, ""), clsFileName.GetDirectoryName(.ImportFile, ""), .Directory()}
                    path = Join(folders, ";")
                End With
                If label.LoadAll(.label_info.label_name, path, True, mprint_info.ImportSaveNameToWide) Then
                    loaded = True
                Else
                    Exit Function
                End If
            End If
            'ラベルをマッピングする
            If map_label(.label_info, label) Then
                LabelImport = True
            End If
        End With
    End Function
    ''' <summary>
    ''' Returns False with cancel False when the page has no save name. It sets cancel to True only
    ''' when the folder dialog is dismissed.
    ''' </summary>
    Public Function LabelImportSave(ByVal label As clsLabel, ByRef savefile As String, ByRef cancel As Boolean) As Boolean
        LabelImportSave = False
        cancel = False
        With mmap_info(mpage_index)
            If .label_info.label_save_name IsNot Nothing AndAlso .label_info.label_save_name.Length > 0 Then
                If mimport_save_folder.Length = 0 Then
                    Using bf As New Windows.Forms.FolderBrowserDialog
                        With bf
                            .Description = clsMessage.Text("差込結果のパターンを保存するフォルダ")
                            .SelectedPath = mprint_info.Directory()
                            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                                mimport_save_folder = .SelectedPath
                            Else
                                cancel = True
                                Exit Function
                            End If
                        End With
                    End Using
                End If
                Dim nm As String = .label_info.label_save_name
                ' Characters not allowed in file names are either replaced with wide forms or
                ' rejected with a label error, depending on the settings.
                If mprint_info.ImportSaveNameToWide Then
                    nm = clsFileName.ReplaceInvalidCharToWide(nm)
                Else
                    If clsFileName.ContainInvalidChar(nm) Then
                        label.ErrorListAdd(True, clsMessage.Text("差込結果ファイルを保存できません"), String.Format(clsMessage.Text("ファイル名に使えない文字が使用されています{0}{1}"), vbNewLine, nm))
                        Exit Function
                    End If
                End If
                ' The save path is the chosen folder plus the page's name plus the pattern file
                ' extension.
                Dim fn As String = Path.Combine(mimport_save_folder, nm & clsFileName.DefaultDotExt(clsFileName.enFileType.Pattern, True))
                If label.SaveAll(fn) Then
                    savefile = fn
                    LabelImportSave = True
                End If
            End If
        End With
    End Function
    Public Function LabelImportFace() As Integer()
        LabelImportFace = New Integer() {-1, -1}
        With mmap_info(mpage_index)
            ' Returns the page's own array object, so changes made by the caller change the stored
            ' faces.
            LabelImportFace = .label_info.label_face
        End With
    End Function
    Public Function LabelImportCount() As Integer
        LabelImportCount = 0
        With mmap_info(mpage_index)
            LabelImportCount = .label_info.label_print_count
        End With
    End Function
    ''' <summary>
    ''' Returns 0 for a page outside the range instead of failing.
    ''' </summary>
    Public Function LabelImportCount(ByVal page As Integer) As Integer
        LabelImportCount = 0
        If page >= 0 AndAlso page <= UBound(mmap_info) Then
            LabelImportCount = mmap_info(page).label_info.label_print_count
        End If
    End Function
    Public Function TotalPrintCount() As Integer
        Return mtotal_count
    End Function
    Public Function ErrorList() As List(Of String)
        Return merror_list
    End Function
    Public Sub ErrorListClear()
        merror_list.Clear()
    End Sub
    ''' <summary>
    ''' Rows are shown 1-based, so row 0 appears as 1. Message parts are joined with tabs, and a
    ''' text identical to one already stored is not added twice. The message box shows the parts on
    ''' separate lines.
    ''' </summary>
    Public Sub ErrorListAdd(ByVal display_msg As Boolean, ByVal row As Integer, ByVal ParamArray msg() As String)
        Dim s As String = String.Format(clsMessage.Text("差込エラー 行:{0}{1}{2}"), row + 1, Chr(9), Join(msg, Chr(9)))
        With merror_list
            Dim idx As Integer = .IndexOf(s)
            If idx < 0 Then
                .Add(s)
            End If
        End With
        'ダイアログ表示無効のエラーの場合は表示しない
        If display_msg AndAlso merror_enable Then
            MsgBox(Join(msg, Chr(13) & Chr(10)), vbCritical, String.Format(clsMessage.Text("差込エラー 行:{0}"), row + 1))
        End If
    End Sub
    ''' <summary>
    ''' Walks the rows backwards so that RemoveAt does not shift rows not yet visited. With no
    ''' print-count field set, the default is 1 and every row stays. With one set, an empty or
    ''' non-numeric value gives 0 and the row is dropped.
    ''' </summary>
    Public Sub setup_page()
        Dim c As Integer
        With mprint_info
            '発行量が 0 の行を削除する
            Try
                For r As Integer = mdata_table.Rows.Count - 1 To 0 Step -1
                    c = get_record_item_integer(r, .ImportFieldPrintCount, If(.ImportFieldPrintCount = "", 1, 0))
                    If c = 0 Then
                        mdata_table.Rows.RemoveAt(r)
                    End If
                Next
            Catch ex As Exception
            End Try
        End With
        setup_page_style0()
        ' The fallback page has no label name, a print count of 0 and faces {0, 0}, so LabelImport
        ' maps onto the current label.
        If mpage_count <= 0 Then
            ReDim mmap_info(0)
            ReDim mmap_info(0).label_info.label_face(1)
        End If
    End Sub
    ''' <summary>
    ''' Makes one page per remaining row, with the page index equal to the row index.
    ''' </summary>
    Private Sub setup_page_style0()
        mpage_count = mdata_table.Rows.Count
        'ページ数の取り出し
        mtotal_count = 0
        If mpage_count <= 0 Then Exit Sub
        ReDim mmap_info(0 To mpage_count - 1)
        Dim dt_idx As Integer = 0
        For i As Integer = 0 To mpage_count - 1
            mmap_info(i).map_error = New List(Of String)
            If dt_idx < mdata_table.Rows.Count Then
                mmap_info(i).label_info.data_table_index = dt_idx
                With mprint_info
                    ' Each face starts from the printer's default and may be overridden by the
                    ' row.
                    Dim face() As Integer = New Integer() {.PrinterInfo.LabelFace1, .PrinterInfo.LabelFace2}
                    Dim names() As String = .Label.LabelFaceNames()
                    For j As Integer = 0 To face.Length - 1
                        Dim cn As Integer = get_record_item_integer(dt_idx, .ImportFieldFaceIndex(j), face(j))
                        Dim cs As String = get_record_item_string(dt_idx, .ImportFieldFaceName(j))
                        ' A face name in the row wins over the index. If the name is not found, an
                        ' error is logged and the index value is kept.
                        If cs IsNot Nothing AndAlso cs.Length > 0 Then
                            Dim idx As Integer = Array.IndexOf(names, cs)
                            If idx >= 0 Then
                                cn = idx
                            Else
                                ' Errors are logged only for faces the label actually has. For a
                                ' label with one face, the second face (j = 1) is never reported.
                                If j < .Label.LabelFaceCount Then
                                    ErrorListAdd(False, dt_idx, .ImportFileActual, String.Format(clsMessage.Text("指定の面がありません 項目名<{0}> / 面の名前<{1}>"), .ImportFieldFaceName(j), cs))
                                End If
                            End If
                        ElseIf cn < 0 OrElse cn >= .Label.LabelFaceCount Then
                            If j < .Label.LabelFaceCount Then
                                ' A bad index is reported only when an index field is configured,
                                ' so an out-of-range printer default passes silently.
                                If .ImportFieldFaceIndex(j).Length > 0 Then
                                    ErrorListAdd(False, dt_idx, .ImportFileActual, String.Format(clsMessage.Text("指定の面がありません 項目名<{0}> / 面のインデックス<{1}>"), .ImportFieldFaceIndex(j), cn))
                                End If
                            End If
                        End If
                        face(j) = cn
                    Next
                    mmap_info(i).label_info.label_name = get_record_item_string(dt_idx, mprint_info.ImportFieldLabelName, "")
                    mmap_info(i).label_info.label_save_name = get_record_item_string(dt_idx, mprint_info.ImportFieldLabelSaveName, "")
                    mmap_info(i).label_info.label_face = face
                    mmap_info(i).label_info.label_print_count = get_record_item_integer(dt_idx, mprint_info.ImportFieldPrintCount, If(mprint_info.ImportFieldPrintCount = "", 1, 0))
                    mtotal_count += mmap_info(i).label_info.label_print_count
                End With
                dt_idx += 1
            Else
                mmap_info(i).label_info.data_table_index = -1
            End If
        Next
    End Sub
    ''' <summary>
    ''' The exon flag is passed through for extended items. The lookup itself is done by
    ''' ParseImportField.
    ''' </summary>
    Private Function get_record_item_string(ByVal row As Integer, ByVal fname As String, Optional ByVal defvalue As String = Nothing, Optional ByVal exon As Boolean = False) As String
        '拡張項目対応
        Return mimport_data.ParseImportField(row, fname, defvalue, exon)
    End Function
    ''' <summary>
    ''' Returns defvalue for an empty or missing value. Text such as "12.6" passes IsNumeric, but
    ''' Convert.ToInt32 rejects it, so an error is logged and defvalue is kept.
    ''' </summary>
    Private Function get_record_item_integer(ByVal row As Integer, ByVal fname As String, Optional ByVal defvalue As Integer = 0) As Integer
        get_record_item_integer = defvalue
        Dim s As String = get_record_item_string(row, fname)
        If s IsNot Nothing AndAlso s.Length > 0 Then
            Try
                If IsNumeric(s) Then
                    get_record_item_integer = Convert.ToInt32(s)
                End If
            Catch ex As Exception
                '数値に変換できない場合は、初期設定を引き継ぐ
                ErrorListAdd(False, row, String.Format(clsMessage.Text("項目名<{0}> 差込"), fname), ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Walks every field of every layer of every face. A field with an import item name gets the
    ''' row value as its master key or as its value string, then skips RFID mapping. On an
    ''' exception, both values are cleared and a label error is logged. Returns True once the walk
    ''' finishes.
    ''' </summary>
    Private Function map_label(ByRef info As stLabelInfo, ByVal label As clsLabel) As Boolean
        map_label = False
        Dim cnt As Integer = 0
        With label
            For Each fc As clsLabel.clsLabelFace In label.LabelFaces()
                For Each lr As clsLayout In fc.Layers()
                    For Each fld As clsLayoutField In lr.Fields
                        With fld
                            'マスターのマッピング
                            If .ImportItemName.Trim.Length > 0 Then
                                Dim s As String
                                Try
                                    s = get_record_item_string(info.data_table_index, .ImportItemName, "", True)
                                    If .MasterTableUse Then
                                        .MasterTableKey = s
                                    Else
                                        .ValueString = s
                                    End If
                                    .UpdateFlag = True
                                    Continue For
                                Catch ex As Exception
                                    .MasterTableKey = ""
                                    .ValueString = ""
                                    label.ErrorListAdd(False, fld, ex.Message)
                                    Continue For
                                End Try
                            End If
                            'EPCのマッピング
                            If .Type = clsLayoutField.enFieldType.Rfid Then
                                ' An exception in one memory area skips the remaining areas for
                                ' that field.
                                Try
                                    map_rfid_field(info.data_table_index, .RfidImportEPCItemName, fld, "EPC", .RfidEPC)
                                    map_rfid_field(info.data_table_index, .RfidImportUserDataItemName, fld, "ユーザーデータ", .RfidUserData)
                                    map_rfid_field(info.data_table_index, .RfidImportTIDItemName, fld, "タグID", .RfidTID)
                                    map_rfid_field(info.data_table_index, .RfidImportReservedItemName, fld, "リザーブデータ", .RfidReserved)
                                    map_rfid_field(info.data_table_index, .RfidImportAccessPasswordItemName, fld, "アクセスパスワード", .RfidAccessPassword)
                                    map_rfid_field(info.data_table_index, .RfidImportKillPasswordItemName, fld, "キルパスワード", .RfidKillPassword)
                                Catch ex As Exception
                                    label.ErrorListAdd(False, fld, ex.Message)
                                End Try
                            End If
                        End With
                    Next
                Next
            Next
            Return True
        End With
    End Function
    ''' <summary>
    ''' dst is passed ByRef from a property, so the new value is written back to the field's
    ''' property after the call. Nothing means no value is available. A value is applied only when
    ''' it differs from the current one and passes the hex check, which also sets UpdateFlag.
    ''' </summary>
    Private Function map_rfid_field(ByVal index As Integer, ByVal item As String, ByVal fld As clsLayoutField, ByVal nm As String, ByRef dst As String) As Boolean
        Dim s As String = get_record_item_string(index, item, , True)
        If s IsNot Nothing Then
            If dst <> s Then
                If fld.CheckRfidHexString(clsMessage.Text(nm), s, False) Then
                    dst = s
                    fld.UpdateFlag = True
                End If
            End If
        End If
    End Function

End Class
End Namespace
