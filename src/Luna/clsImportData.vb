' Imports tabular data from spreadsheet, database and CSV/TXT files into a DataTable, optionally
' binding it to a DataGridView or C1FlexGrid. OpenDataFile classifies the file by extension. For
' database and spreadsheet types it builds an OLE DB connection string and lists their tables; for
' text files it hands the file to csv_data. ReadTable, ReadTableRecord, ColumnValues and
' ColumnNames then query a chosen table, and nearly every public member branches on the file type:
' text files are delegated to csv_data, while the others go through get_data_table and get_record,
' which retry with quoted table names and fall back to in-memory filtering. ParseImportField
' builds field values from the last read table using column patterns parsed by SplitColumnName.
' OpenDataFile must be called first, because the file type and connection are set only there.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Text
Imports C1.Win.C1FlexGrid
Imports System.Windows.Forms

Namespace Luna
''' <summary>
''' Owns data_table and csv_data, which Dispose releases, so an instance must not be used after
''' Dispose.
''' </summary>
Public Class clsImportData
    Implements IDisposable
    ''' <summary>
    ''' The names match upper-cased file extensions, because ImportFileTypeExt maps an extension by
    ''' comparing it with these names; UNDEFINE marks an unrecognised extension.
    ''' </summary>
    Public Enum enDataFileType
        UNDEFINE = -1
        MDB = 1
        [ACCDB] = 2
        XLS = 10
        XLSX = 11
        XLSM = 12
        XLSB = 13
        CSV = 100
        TXT = 110
        SQL = 200
        ODBC = 300
    End Enum

    ''' <summary>
    ''' Last table read for a non-text file. ReadTable, ReadTableRecord and ImportStart replace it,
    ''' and ParseImportField reads rows from it.
    ''' </summary>
    Private data_table As DataTable = Nothing
    ''' <summary>
    ''' Column names of the last table read, or of the table given to ColumnNames(tbl);
    ''' ParseImportField uses their positions as indexes into data_table.
    ''' </summary>
    Private data_field As New List(Of String)
    ''' <summary>
    ''' Written into the HDR setting of the connection string, so for spreadsheets it must be set
    ''' before OpenDataFile; ReadTable's LoadExcel path also reads it.
    ''' </summary>
    Private use_header As Boolean = True
    ''' <summary>
    ''' When True, ReadTable loads a spreadsheet straight into a C1FlexGrid with LoadExcel instead
    ''' of through OLE DB.
    ''' </summary>
    Private use_excel_grid As Boolean = False
    Private file_name As String
    Private file_type As enDataFileType = enDataFileType.UNDEFINE
    ''' <summary>
    ''' Created by OpenDataFile only for non-text types, so it stays Nothing while a text file is
    ''' open.
    ''' </summary>
    Private db_connection As OleDbConnectionStringBuilder = Nothing
    ''' <summary>
    ''' Reset by every OpenDataFile and filled by get_table_list; Nothing before the first open.
    ''' </summary>
    Private db_tables As List(Of String)
    Private db_sql_where As String = ""
    ''' <summary>
    ''' Enables the in-memory fallback get_data_table_custom when SQL queries fail; nothing in this
    ''' class changes it.
    ''' </summary>
    Private db_use_custom As Boolean = True
    ''' <summary>
    ''' Makes get_record drop rows with no content and return Nothing for a table that ends up
    ''' empty.
    ''' </summary>
    Private db_purge_line As Boolean = True
    ''' <summary>
    ''' Does all the work for CSV and TXT files; the error members below switch to its own list and
    ''' flag while a text file is open.
    ''' </summary>
    Private csv_data As New clsCsvFile
    ''' <summary>
    ''' Used only while the open file is not a text file; controls whether ErrorListAdd may show a
    ''' message box.
    ''' </summary>
    Private error_enable As Boolean = True
    Private error_list As New List(Of String)

#Region "Dispose"
    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Releases both owned objects once. Afterwards csv_data is Nothing, so the Header setter
        ' and every text-file branch would fail.
        If Not Me.disposedValue Then
            If disposing Then
                If Me.data_table IsNot Nothing Then
                    Me.data_table.Dispose()
                    Me.data_table = Nothing
                End If
                If Me.csv_data IsNot Nothing Then
                    Me.csv_data.Dispose()
                    Me.csv_data = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' このコードは、Visual Basic によるポリモーフィックな実装を提供するために追加されます。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

#Region "ステータス"
    ''' <summary>
    ''' Exposes the text-file helper directly, for settings that this class does not forward.
    ''' </summary>
    Public Function CsvData() As clsCsvFile
        Return Me.csv_data
    End Function

    ''' <summary>
    ''' For spreadsheets the names come without the trailing $ and without surrounding quotes, so
    ''' they can be passed straight back as tbl.
    ''' </summary>
    Public Function TableNames() As List(Of String)
        Return Me.db_tables
    End Function
    Public Property SqlWhere As String
        Get
            Return Me.db_sql_where
        End Get
        Set(ByVal sql_where As String)
            Me.db_sql_where = sql_where
        End Set
    End Property

    ''' <summary>
    ''' Upper-cases the extension and looks for an enum name equal to it. For example, "Book1.xlsx"
    ''' becomes "XLSX" and maps to XLSX, while "data.dat" finds no name and stays UNDEFINE.
    ''' </summary>
    Public Shared Function ImportFileTypeExt(ByVal fn As String) As enDataFileType
        Dim ft As enDataFileType = enDataFileType.UNDEFINE
        Dim ext As String
        ext = clsFileName.GetExtension(fn, "").ToUpper
        ' Accepts the extension with or without a leading dot.
        If ext.IndexOf("."c) = 0 Then
            ext = ext.Substring(1)
        End If
        For Each aft As String In [Enum].GetNames(GetType(enDataFileType))
            If ext = aft Then
                ' Enum.Parse returns Object; Option Strict Off allows the implicit conversion to
                ' the enum.
                ft = [Enum].Parse(GetType(enDataFileType), aft)
                Exit For
            End If
        Next
        Return ft
    End Function
    ''' <summary>
    ''' Checks the extension only. SQL and ODBC count as importable here, although OpenDataFile
    ''' opens neither of them.
    ''' </summary>
    Public Shared Function IsImportFile(ByVal fn As String, Optional ByVal rd As Boolean = False) As Boolean
        Return (Not ImportFileTypeExt(fn) = enDataFileType.UNDEFINE)
    End Function
    ''' <summary>
    ''' Depends on file_type, which only OpenDataFile sets, so this and the two checks below return
    ''' False before a file is opened.
    ''' </summary>
    Public Function IsExcelFile() As Boolean
        Dim fl As Boolean = False
        Select Case file_type
            Case enDataFileType.XLS, enDataFileType.XLSX,
                 enDataFileType.XLSM, enDataFileType.XLSB
                fl = True
        End Select
        Return fl
    End Function
    Public Function IsAccessFile() As Boolean
        Dim fl As Boolean = False
        Select Case file_type
            Case enDataFileType.MDB, enDataFileType.ACCDB
                fl = True
        End Select
        Return fl
    End Function
    Public Function IsTextFile() As Boolean
        Dim fl As Boolean = False
        Select Case Me.file_type
            Case enDataFileType.CSV, enDataFileType.TXT
                fl = True
        End Select
        Return fl
    End Function
    ''' <summary>
    ''' The setter also forwards the value to csv_data so that both paths agree. A spreadsheet
    ''' connection keeps the HDR value it was opened with until the next OpenDataFile.
    ''' </summary>
    Public Property Header As Boolean
        Get
            Return Me.use_header
        End Get
        Set(ByVal hx As Boolean)
            Me.use_header = hx
            Me.csv_data.Header = hx
        End Set
    End Property
    Public Property ExcelGrid As Boolean
        Get
            Return Me.use_excel_grid
        End Get
        Set(ByVal fx As Boolean)
            Me.use_excel_grid = fx
        End Set
    End Property
#End Region

    Public Function OpenFileName() As String
        Return file_name
    End Function
    ''' <summary>
    ''' Routes by the current file type, so a value set before OpenDataFile goes to error_enable,
    ''' not to csv_data.
    ''' </summary>
    Public Property ErrorMessageEnable As Boolean
        Get
            If Me.IsTextFile Then
                Return csv_data.ErrorMessageEnable
            Else
                Return Me.error_enable
            End If
        End Get
        Set(ByVal mx As Boolean)
            If Me.IsTextFile Then
                csv_data.ErrorMessageEnable = mx
            Else
                Me.error_enable = mx
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the live list, not a copy, while a non-text file is open.
    ''' </summary>
    Public Function ErrorList() As List(Of String)
        If Me.IsTextFile Then
            Return csv_data.ErrorList
        Else
            Return Me.error_list
        End If
    End Function
    ''' <summary>
    ''' Joins entries with CRLF; each entry written by ErrorListAdd is itself a tab-joined set of
    ''' message parts.
    ''' </summary>
    Public Function ErrorToString() As String
        Dim el As List(Of String)
        If Me.IsTextFile Then
            el = csv_data.ErrorList
        Else
            el = Me.error_list
        End If
        Return Strings.Join(el.ToArray, vbCrLf)
    End Function
    Public Sub ErrorListClear()
        If Me.IsTextFile Then
            csv_data.ErrorListClear()
        Else
            Me.error_list.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Stores the message parts joined with tabs as one entry and skips exact duplicates. The
    ''' message box shows the same parts on separate lines, and only when display_msg and
    ''' error_enable are both True.
    ''' </summary>
    Public Sub ErrorListAdd(ByVal display_msg As Boolean, ByVal ParamArray msg() As String)
        If Me.IsTextFile Then
            csv_data.ErrorListAdd(display_msg, msg)
        Else
            Dim ems As String = Strings.Join(msg, vbTab)
            Dim i As Integer
            With Me.error_list
                i = .IndexOf(ems)
                If i < 0 Then
                    .Add(ems)
                End If
            End With
            If display_msg AndAlso Me.error_enable Then
                MsgBox(Strings.Join(msg, vbCrLf), MsgBoxStyle.Critical, clsMessage.Text("データベースエラー"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records the name, resets the table list, sets file_type and the connection, then reads the
    ''' table list or opens the text file. Returns True when that step succeeds, and False for
    ''' UNDEFINE, SQL and ODBC files, which match no branch.
    ''' </summary>
    Public Function OpenDataFile(ByVal fn As String) As Boolean
        Dim fl As Boolean = False
        Me.file_name = fn
        Me.db_tables = New List(Of String)
        Me.file_type = ImportFileTypeExt(Me.file_name)
        ' Text files need no OLE DB, which Mono does not have.
        If Not IsTextFile() Then Me.db_connection = New OleDbConnectionStringBuilder
        Select Case Me.file_type
            Case enDataFileType.XLS ' Microsoft Excel 97-2003
                ' A 64-bit process (IntPtr.Size = 8) cannot load the Jet 4.0 provider, so ACE 12.0
                ' is used there.
                If IntPtr.Size() = 8 Then
                    Me.db_connection.Provider = "Microsoft.ACE.OLEDB.12.0"
                Else
                    Me.db_connection.Provider = "Microsoft.Jet.OLEDB.4.0"
                End If
                If use_header Then
                    ' HDR controls whether the first sheet row supplies column names. IMEX=1 makes
                    ' the provider read mixed-type columns as text.
                    Me.db_connection("Extended Properties") = "Excel 8.0;HDR=YES;IMEX=1"
                Else
                    Me.db_connection("Extended Properties") = "Excel 8.0;HDR=NO;IMEX=1"
                End If
                Me.db_connection.DataSource = Me.file_name
            Case enDataFileType.XLSX, enDataFileType.XLSM, enDataFileType.XLSB
                Me.db_connection.Provider = "Microsoft.ACE.OLEDB.12.0" ' xlsm, xlsb
                Me.db_connection.DataSource = Me.file_name
                If use_header Then
                    ' The newer workbook formats share the ACE provider and the "Excel 12.0 Xml"
                    ' setting; no IMEX option is set here, unlike the XLS branch.
                    Me.db_connection("Extended Properties") = "Excel 12.0 Xml;HDR=YES" ' xlsm, xlsb
                Else
                    Me.db_connection("Extended Properties") = "Excel 12.0 Xml;HDR=NO" ' xlsm, xlsb
                End If
            Case enDataFileType.MDB
                If IntPtr.Size() = 8 Then
                    Me.db_connection.Provider = "Microsoft.ACE.OLEDB.12.0" ' 64bitOS ACE.OLEDB.12.0
                Else
                    Me.db_connection.Provider = "Microsoft.Jet.OLEDB.4.0" ' 32bitOS Jet.OLEDB.4.0
                End If
                Me.db_connection.DataSource = Me.file_name
                ' Database files take no extended properties, so any value left from a previous
                ' spreadsheet open is cleared.
                Me.db_connection("Extended Properties") = Nothing
            Case enDataFileType.ACCDB
                Me.db_connection.Provider = "Microsoft.ACE.OLEDB.12.0" ' 2007-
                Me.db_connection.DataSource = Me.file_name
                Me.db_connection("Extended Properties") = Nothing
            Case enDataFileType.CSV
                ' Tells the helper whether the file is CSV or TXT before OpenFile runs.
                Me.csv_data.Type = Me.file_type
            Case enDataFileType.TXT
                Me.csv_data.Type = Me.file_type
        End Select
        ' Database files list every table and filter system tables afterwards. Spreadsheets pass
        ' the restriction "TABLE", so the schema query returns only that table type.
        If IsAccessFile() Then
            fl = get_table_list()
        ElseIf IsExcelFile() Then
            fl = get_table_list("TABLE")
        ElseIf IsTextFile() Then
            fl = Me.csv_data.OpenFile(Me.file_name)
        End If
        Return fl
    End Function
    ''' <summary>
    ''' Three paths. Text files are delegated entirely, and the csv_data result is returned without
    ''' touching data_field. Spreadsheets can be loaded straight into a grid. Everything else is
    ''' queried through OLE DB and bound to obj. The result is True whenever data_table ends up
    ''' non-Nothing.
    ''' </summary>
    Public Function ReadTable(ByVal obj As Object, ByVal tbl As String) As Boolean
        Dim fl As Boolean = False
        If IsTextFile() Then
            Return csv_data.ReadTable(obj)
        ElseIf IsExcelFile() AndAlso TypeOf obj Is C1FlexGrid AndAlso Me.use_excel_grid Then
            Dim grd As C1FlexGrid = obj
            With grd
                .SuspendLayout()
                .AutoResize = False
                Try
                    ' Loads the sheet named tbl from the file itself, bypassing db_connection.
                    .LoadExcel(file_name, tbl, FileFlags.None)
                    If use_header Then
                        With .Rows
                            ' LoadExcel leaves the sheet's first row in row 1 under fixed row 0.
                            ' The rows from 1 onward are moved up to position 0 and the displaced
                            ' last row is removed. For example, [fixed, names, r1, r2] becomes
                            ' [names, r1, r2].
                            .MoveRange(1, grd.Rows.Count - 1, 0)
                            .Remove(grd.Rows.Count - 1)
                        End With
                    End If
                    ' Without a header row, GridPostProcess writes F1, F2 and so on into row 0; it
                    ' also numbers the rows in column 0.
                    GridPostProcess(grd, Not Me.use_header, True)
                    ' LoadExcel leaves the grid unbound, so the table is built from its cells.
                    data_table = New DataTable
                    ' Column 0 holds row numbers, so columns and cells are taken from index 1. If
                    ' two header cells have the same text, Columns.Add throws, and the Catch
                    ' leaves data_table as Nothing.
                    For j As Integer = 1 To .Cols.Count - 1
                        data_table.Columns.Add(CStr(grd(0, j)))
                    Next
                    For i As Integer = 1 To .Rows.Count - 1
                        ' Each data row becomes one DataTable row with the cell values of columns
                        ' 1 to the last column, in grid order.
                        data_table.Rows.Add(Enumerable.Range(1, .Cols.Count - 1).Select(Function(j) grd(i, j)).ToArray)
                    Next
                Catch ex As Exception
                    ' On any failure the table and the grid binding are cleared, and the method
                    ' reports False.
                    data_table = Nothing
                    .DataSource = data_table
                End Try
                .ResumeLayout()
            End With
        Else
            Me.data_table = Me.get_data_table(tbl)
            fl = Not (Me.data_table Is Nothing)
            If TypeOf obj Is DataGridView Then
                CType(obj, DataGridView).DataSource = Me.data_table
            ElseIf TypeOf obj Is C1FlexGrid Then
                With CType(obj, C1FlexGrid)
                    .SuspendLayout()
                    .AutoResize = False
                    .DataSource = Me.data_table
                    ' Header is False here because the bound DataTable already supplies the column
                    ' captions; only row numbers are added.
                    GridPostProcess(CType(obj, C1FlexGrid), False, True)
                    .ResumeLayout()
                End With
            ElseIf obj.Equals(GetType(DataTable)) Then
            ElseIf obj.Equals(GetType(String(,))) Then
            End If
        End If
        ' Refreshes the column-name cache from whichever table was produced; it becomes an empty
        ' list when there is no table.
        Me.data_field = Me.get_column_names(Me.data_table)
        If Not (Me.data_table Is Nothing) Then fl = True
        Return fl
    End Function
    ''' <summary>
    ''' For text files this is the helper's table, not data_table.
    ''' </summary>
    Public Function GetDataTable() As DataTable
        If Me.IsTextFile Then
            Return Me.csv_data.GetDataTable
        Else
            Return Me.data_table
        End If
    End Function
    ''' <summary>
    ''' Returns 0 when nothing has been read.
    ''' </summary>
    Public Function RecordCount() As Integer
        Dim rc As Integer = 0
        If Me.IsTextFile Then
            rc = Me.csv_data.RecordCount
        ElseIf Not Me.data_table Is Nothing Then
            rc = Me.data_table.Rows.Count
        End If
        Return rc
    End Function
    ''' <summary>
    ''' For non-text files this is a new list of the table's columns, so adding to or removing from
    ''' it leaves the table unchanged.
    ''' </summary>
    Public Function Columns() As List(Of DataColumn)
        Dim cls As New List(Of DataColumn)
        If Me.IsTextFile Then
            cls = Me.csv_data.Columns
        ElseIf Me.data_table IsNot Nothing Then
            For Each cx As DataColumn In Me.data_table.Columns
                cls.Add(cx)
            Next
        End If
        Return cls
    End Function
    ''' <summary>
    ''' Reads only the rows whose keycol equals keyvalue and binds them like ReadTable. Returns True
    ''' only when at least one row matched. Unlike ReadTable, it leaves data_field unchanged.
    ''' </summary>
    Public Function ReadTableRecord(ByVal obj As Object, ByVal tbl As String, _
                        ByVal keycol As String, ByVal keyvalue As String, _
                        ByVal fields() As String) As Boolean
        Dim fl As Boolean = False
        If Me.IsTextFile Then
            Return Me.csv_data.ReadTableRecord(obj, keycol, keyvalue, fields)
        Else
            Me.data_table = Me.get_data_table(tbl, keycol, keyvalue, fields)
            fl = If(Me.data_table Is Nothing OrElse Me.data_table.Rows.Count <= 0, False, True)
            If TypeOf obj Is DataGridView Then
                CType(obj, DataGridView).DataSource = Me.data_table
            ElseIf TypeOf obj Is C1.Win.C1FlexGrid.C1FlexGrid Then
                With CType(obj, C1FlexGrid)
                    .SuspendLayout()
                    .AutoResize = False
                    .DataSource = Me.data_table
                    GridPostProcess(CType(obj, C1FlexGrid), False, True)
                    .ResumeLayout()
                End With
            ElseIf obj.Equals(GetType(DataTable)) Then
            ElseIf obj.Equals(GetType(String(,))) Then
            End If
        End If
        Return fl
    End Function
    ''' <summary>
    ''' Returns the distinct non-empty combinations of the requested fields across all rows. Only
    ''' String cells contribute; numbers, dates and DBNull are skipped without a tab placeholder.
    ''' For example, the row ("A", 5, "") gives "A" &amp; vbTab, while ("", "") gives nothing.
    ''' </summary>
    Public Function ColumnValues(ByVal tbl As String, ByVal fields() As String) As String()
        Dim vls(-1) As String
        ' Needs at least one field with a non-empty first name; otherwise the empty array vls is
        ' returned.
        If fields IsNot Nothing AndAlso fields(0).Length > 0 Then
            Dim dt As DataTable = Nothing
            If Me.IsTextFile Then
                dt = Me.csv_data.ReadTableRecord(fields)
            Else
                dt = Me.get_data_table(tbl, fields)
            End If
            If dt IsNot Nothing Then
                Dim lis As New List(Of String)
                For Each row As DataRow In dt.Rows
                    Dim sb As New StringBuilder
                    Dim n As Integer = 0
                    Dim fl As Boolean = True
                    For Each obj As Object In row.ItemArray
                        Dim fvl As String = TryCast(obj, String)
                        If fvl IsNot Nothing Then
                            If n > 0 Then
                                sb.Append(vbTab)
                            End If
                            If fvl.Length > 0 Then
                                sb.Append(fvl)
                                fl = False
                            End If
                            n += 1
                        End If
                    Next
                    ' fl stays True when every String cell was empty, so rows with no text are
                    ' left out.
                    If Not fl Then
                        Dim dvl As String = sb.ToString
                        If lis.IndexOf(dvl) < 0 Then
                            lis.Add(dvl)
                        End If
                    End If
                Next
                vls = lis.ToArray
                dt.Dispose()
            End If
        End If
        Return vls
    End Function
    ''' <summary>
    ''' For non-text files this returns the data_field list itself, so changes made by a caller
    ''' affect ParseImportField.
    ''' </summary>
    Public Function ColumnNames() As List(Of String)
        If Me.IsTextFile Then
            Return Me.csv_data.ColumnNames
        Else
            Return Me.data_field
        End If
    End Function
    ''' <summary>
    ''' Reads column names from the OLE DB schema without reading any data, and replaces data_field
    ''' with them. On an error the failure is reported and the names collected so far are returned.
    ''' </summary>
    Public Function ColumnNames(ByVal tbl As String, Optional ByVal sort As Boolean = False) As List(Of String)
        If Me.IsTextFile Then
            Return Me.csv_data.ColumnNames(sort)
        End If
        Dim dt As DataTable
        Dim tblname As String
        If IsExcelFile() Then
            ' Worksheets appear in the schema with a trailing $.
            tblname = tbl & "$"
        Else
            tblname = tbl
        End If
        Me.data_field = New List(Of String)
        Using con As New OleDbConnection(db_connection.ConnectionString)
            Try
                ' --- DB接続を開く
                con.Open()
                ' --- SQL文
                dt = con.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, tblname})
                ' Sheet names that need quoting are listed as 'name$', so an empty result is
                ' retried in that form. The retry uses this spreadsheet form for database files
                ' too.
                If dt.Rows.Count = 0 Then
                    dt.Dispose()
                    tblname = "'" & tbl & "$'"
                    dt = con.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, tblname})
                End If
                With dt
                    Dim index As Integer
                    ' When sort is True the names keep the order the schema returned them in. When
                    ' it is False, they are reordered by item 6 of each row, which is
                    ' ORDINAL_POSITION in the OLE DB COLUMNS rowset, giving table order.
                    If sort Then
                        For index = 0 To .Rows.Count - 1
                            data_field.Add(.Rows(index)("COLUMN_NAME").ToString.Trim)
                        Next
                    Else
                        Dim names(.Rows.Count - 1) As String
                        Dim jcols(.Rows.Count - 1) As Integer
                        Dim jndex As Integer
                        For jndex = 0 To .Rows.Count - 1
                            names(jndex) = .Rows(jndex)("COLUMN_NAME").ToString.Trim
                            jcols(jndex) = Convert.ToInt32(.Rows(jndex).Item(6))
                        Next
                        ' Sorts names in step with their ordinal positions, which serve as the
                        ' keys.
                        Array.Sort(jcols, names)
                        data_field.AddRange(names)
                    End If
                End With
                dt.Dispose()
                con.Close()
            Catch ex As Exception
                Me.ErrorListAdd(True, ex.Message)
            End Try
        End Using
        Return data_field
    End Function
    ''' <summary>
    ''' Passes a Type instead of a control, so nothing is bound. For text files, data_table then
    ''' takes the helper's table, which is what ParseImportField reads.
    ''' </summary>
    Public Function ImportStart(ByVal tbl As String) As Boolean
        Dim fl As Boolean = False
        If Me.ReadTable(GetType(DataTable), tbl) Then
            Me.data_table = Me.GetDataTable
            If Me.data_table IsNot Nothing Then
                fl = True
            End If
        End If
        Return fl
    End Function
    ''' <summary>
    ''' Parses a column pattern into a prefix (header), column names and the text that follows each
    ''' name (connections). Returns the number of columns, or -1 for a malformed bracket pattern.
    ''' Three forms are accepted: a tab-separated list, a bracketed list with an optional prefix,
    ''' and a plain name. For example, "No.[Code]-[Branch]" gives header "No.", columns {"Code",
    ''' "Branch"}, connections {"-", ""} and returns 2.
    ''' </summary>
    Public Shared Function SplitColumnName(ByVal cname As String, ByRef header As String, ByRef columns() As String, ByRef connections() As String) As Integer
        Dim cn As String = cname
        Dim i As Integer
        Dim ln As Integer = 0
        ' Tab form: every column except the last is followed by a tab. For example, "A" & vbTab &
        ' "B" gives connections {vbTab, ""}.
        If cn.IndexOf(vbTab) >= 0 Then
            header = ""
            columns = cn.Split(vbTab)
            ReDim connections(columns.Length - 1)
            For i = 0 To connections.Length - 2
                connections(i) = vbTab
            Next
            connections(columns.Length - 1) = ""
            ln = columns.Length
        Else
            Dim colname As New List(Of String)
            Dim connection_list As New List(Of String)
            Dim kk1 As String = "\["
            Dim kk2 As String = "\]"
            Dim kr11 As String = "{{{{{"
            Dim kr12 As String = "}}}}}"
            ' Escaped brackets \[ and \] are swapped for placeholders so they do not split the
            ' pattern, and turned back into literal brackets afterwards.
            cn = cn.Replace(kk1, kr11).Replace(kk2, kr12)
            Dim ls As Integer = cn.IndexOf("[")
            Dim le As Integer = cn.IndexOf("]")
            ' Requires a "]" with at least one character after the first "["; for example "[]x" or
            ' "]a[b]" returns -1.
            If ls >= 0 AndAlso le > (ls + 1) Then
                If ls > 0 Then
                    header = cn.Substring(0, ls).Replace(kr11, "[").Replace(kr12, "]")
                    cn = cn.Substring(ls)
                Else
                    header = ""
                End If
                Dim cols() As String = cn.Split("["c)
                For i = 0 To cols.Length() - 1
                    Dim fl As String = cols(i)
                    If fl.Length > 0 Then
                        Dim fls() As String = fl.Split("]"c)
                        If fls.Length > 0 Then
                            Dim cns As String = fls(0)
                            ' Empty names such as "[]" are skipped, so they add neither a column
                            ' nor a connection.
                            If cns.Length > 0 Then
                                colname.Add(cns)
                                ' The text after "]", up to the next "[", becomes the connection
                                ' for that column.
                                connection_list.Add(If(fls.Length > 1, fls(1), ""))
                                ln += 1
                            End If
                        Else
                            ln = -1
                            Exit For
                        End If
                    End If
                Next
                For i = 0 To colname.Count - 1
                    If colname.Item(i).Contains(kr11) OrElse colname.Item(i).Contains(kr12) Then
                        colname.Item(i) = colname.Item(i).Replace(kr11, "[").Replace(kr12, "]")
                    End If
                Next
                For i = 0 To connection_list.Count - 1
                    If connection_list.Item(i).Contains(kr11) OrElse connection_list.Item(i).Contains(kr12) Then
                        connection_list.Item(i) = connection_list.Item(i).Replace(kr11, "[").Replace(kr12, "]")
                    End If
                Next
            ElseIf ls < 0 Then
                ' No "[" at all: the whole original string is one column, with any backslash
                ' escapes left as typed.
                header = ""
                colname.Add(cname)
                connection_list.Add("")
                ln = 1
            Else
                ln = -1
            End If
            ' On -1 the ByRef arrays keep whatever the caller passed in.
            If ln >= 0 Then
                columns = colname.ToArray
                connections = connection_list.ToArray
            End If
        End If
        For i = 0 To columns.Length - 1
            columns(i) = columns(i).Trim
        Next
        Return ln
    End Function
    ' 引用符をつけて項目が分割された場合の処理(未完成です)
    Public Shared Function SplitColumnNamePar(ByVal cname As String, ByRef header As String, ByRef columns() As String, ByRef connections() As String) As Integer
        '
        '[項目1]TAB[項目2]TAB・・・
        '[項目1]":"[項目の桁数]":"[取り出す桁]・・・　例 [コード1]:1:5[コード2]:6:5
        '[項目1]","[項目2]","[項目3]・・・
        '
        Dim i As Integer
        Dim ln As Integer = 0
        Dim cn As String = cname
        Dim colname As New List(Of String)
        Dim connection_list As New List(Of String)
        Dim ls As Integer = cn.IndexOf("[")
        Dim le As Integer = cn.IndexOf("]")
        If ls >= 0 AndAlso le > (ls + 1) Then
            If ls > 0 Then
                header = cn.Substring(0, ls)
                cn = cn.Substring(ls)
            Else
                header = ""
            End If
            Dim cols() As String = cn.Split("["c)
            For i = 0 To cols.Length() - 1
                Dim fl As String = cols(i)
                If fl.Length > 0 Then
                    Dim fls() As String = fl.Split("]"c)
                    If fls.Length > 0 Then
                        Dim cns As String = fls(0)
                        If cns.Length > 0 Then
                            colname.Add(cns)
                            connection_list.Add(If(fls.Length > 1, fls(1), ""))
                            ln += 1
                        End If
                    Else
                        colname.Add("")
                        connection_list.Add(If(fls.Length > 0, fls(0), ""))
                        ln += 1
                    End If
                End If
            Next
        Else
            header = cname
            colname.Add(cname)
            connection_list.Add("")
            ln = 0
        End If
        If ln >= 0 Then
            columns = colname.ToArray
            connections = connection_list.ToArray
        End If
        For i = 0 To columns.Length - 1
            columns(i) = columns(i).Trim
        Next
        Return ln
    End Function

#Region "ユーティリティー"
    ''' <summary>
    ''' Builds a value for row dtrow of data_table from the pattern fname: the prefix, then each
    ''' column's cell text followed by its connection. Blank fname returns defvalue. A malformed
    ''' pattern is thrown as an error when exon is set, or else logged, and defvalue is returned.
    ''' </summary>
    Public Function ParseImportField(ByVal dtrow As Integer, ByVal fname As String, _
        Optional ByVal defvalue As String = Nothing, _
        Optional ByVal exon As Boolean = False) As String
        Dim dns As String = defvalue
        If Strings.Trim(fname).Length > 0 Then
            Dim fls() As String = New String() {""}
            Dim cns() As String = New String() {""}
            Dim hdr As String = ""
            ' A pattern that yields zero columns is treated as malformed too.
            If SplitColumnName(fname, hdr, fls, cns) > 0 Then
                Dim dvl As New System.Text.StringBuilder
                Dim ival As Integer
                dvl.Append(hdr)
                For i As Integer = 0 To fls.Length - 1
                    ' The position from ColumnNames is used as a column index into data_table, so
                    ' this relies on both listing the same columns in the same order.
                    ival = Me.ColumnNames.IndexOf(fls(i))
                    If ival >= 0 Then
                        dvl.Append(data_table.Rows(dtrow).Item(ival).ToString)
                        dvl.Append(cns(i))
                    Else
                        ' A name with ":" or "," is read as name:start[:length], with a 1-based
                        ' start. For example, "Code:2:3" applied to "AB1234" gives "B1234" after
                        ' the start, then "B12".
                        Dim c4() As String = fls(i).Split(New Char() {":"c, ","c})
                        If c4.Length > 1 Then
                            ival = Me.ColumnNames.IndexOf(c4(0))
                            If ival >= 0 Then
                                Dim dv As String = data_table.Rows(dtrow).Item(ival).ToString
                                ' Val reads the leading number, so a start that is not numeric
                                ' becomes 0 and is clamped to 1.
                                Dim ix As Integer = CInt(Val(c4(1)))
                                If ix < 1 Then
                                    ix = 1
                                End If
                                ' A start past the end of the cell text yields an empty string.
                                If ix <= dv.Length Then
                                    dv = dv.Substring(ix - 1)
                                    If c4.Length > 2 Then
                                        Dim dm As Integer = CInt(Val(c4(2)))
                                        ' A length of zero or less, or one longer than the
                                        ' remaining text, keeps the rest of the text unchanged.
                                        If dm > 0 AndAlso dm <= dv.Length Then
                                            dv = dv.Substring(0, dm)
                                        End If
                                    End If
                                Else
                                    dv = ""
                                End If
                                dvl.Append(dv)
                                dvl.Append(cns(i))
                            End If
                        End If
                        ' Also reached for a name with no ":" or "," that matches no column.
                        If ival < 0 Then
                            Dim msg As String = String.Format(clsMessage.Text("項目名<{0}>がありません"), fls(i))
                            If exon Then
                                Throw New Exception(msg)
                            Else
                                ' Logs without showing a dialog and stops at the first missing
                                ' column; the text built so far is still returned.
                                Me.ErrorListAdd(False, String.Format("行{0}:{1}", dtrow, msg))
                                Exit For
                            End If
                        End If
                    End If
                Next
                dns = dvl.ToString
            Else
                Dim msg As String = String.Format(clsMessage.Text("項目名<{0}>の書式が違います"), fname)
                If exon Then
                    Throw New Exception(msg)
                Else
                    Me.ErrorListAdd(False, String.Format(clsMessage.Text("行{0}:{1}"), dtrow, msg))
                End If
            End If
        End If
        Return dns
    End Function
#End Region

#Region "DataTable"
    '****************************************************************
    Private Function get_table_list(Optional ByVal stbl As String = Nothing) As Boolean
        ' Fills db_tables from the TABLES schema, with stbl as the table-type restriction. Returns
        ' True once the schema is read, even if no names qualify.
        Dim fl As Boolean = False
        Dim tbls As DataTable
        Dim ti As Integer
        Dim s As String
        Dim tn As String

        Try
            Using con As New OleDbConnection(db_connection.ToString)
                con.Open()
                tbls = con.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object(3) {Nothing, Nothing, Nothing, stbl})
                con.Close()
            End Using
            Dim rc As Integer = tbls.Rows.Count
            For ti = 0 To rc - 1
                If IsAccessFile() Then
                    ' Item 3 is TABLE_TYPE. Only SYSTEM TABLE and ACCESS TABLE entries are
                    ' dropped, so any other type present, such as views, is kept.
                    s = tbls.Rows(ti).Item(3).ToString()
                    If Not s = "SYSTEM TABLE" AndAlso Not s = "ACCESS TABLE" Then
                        tn = tbls.Rows(ti).Item("TABLE_NAME").ToString()
                        db_tables.Add(tn)
                    End If
                ElseIf Me.IsExcelFile() Then
                    tn = tbls.Rows(ti).Item("TABLE_NAME").ToString
                    ' Quoted names are unwrapped and only names ending in $, which are worksheets,
                    ' are kept without the $. For example, "'My Sheet$'" becomes "My Sheet".
                    If tn.StartsWith("'") And tn.EndsWith("'") Then
                        tn = tn.Substring(1, tn.Length - 2)
                    End If
                    If tn.EndsWith("$") Then
                        tn = tn.Substring(0, tn.Length - 1)
                        db_tables.Add(tn)
                    End If
                End If
            Next
            tbls.Dispose()
            fl = True
        Catch ex As Exception
            Me.ErrorListAdd(True, ex.Message)
        End Try
        Return fl
    End Function
    ''' <summary>
    ''' Trimmed column names in table order; an empty list when dt is Nothing.
    ''' </summary>
    Private Function get_column_names(ByVal dt As DataTable) As List(Of String)
        Dim fds As New List(Of String)
        If dt IsNot Nothing Then
            With dt
                Dim c As Integer
                For c = 0 To .Columns.Count - 1
                    fds.Add(.Columns(c).ColumnName.Trim)
                Next
            End With
        End If
        Return fds
    End Function
    ''' <summary>
    ''' Reads the whole table. On an OLE DB error it retries with the name quoted inside the
    ''' brackets, and reports both messages if the retry also fails.
    ''' </summary>
    Private Function get_data_table(ByVal tbl As String) As System.Data.DataTable
        Dim dt As DataTable = Nothing
        Dim s As String
        s = tbl
        If Me.IsExcelFile() Then
            s = tbl & "$"
        End If
        Try
            dt = get_record(tbl, "SELECT * FROM [" & s & "]")
        Catch ex1 As OleDbException
            Try
                dt = get_record(tbl, "SELECT * FROM ['" & s & "']")
            Catch ex2 As Exception
                Me.ErrorListAdd(True, ex1.Message, ex2.Message)
            End Try
        Catch ex As Exception
            Me.ErrorListAdd(True, ex.Message)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Reads the rows where keycol equals keyvalue, as a single positional parameter. kv is the key
    ''' as text (Nothing becomes ""), and kn is the same key as a Double when it parses in invariant
    ''' culture. For example, "12.5" becomes 12.5, while "A-01" stays text. The numeric form is used
    ''' for retries after a type mismatch.
    ''' </summary>
    Private Function get_data_table(ByVal tbl As String, ByVal keycol As String, ByVal keyvalue As String, ByVal fields() As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim fxl As String
        Dim s As String
        Dim kv As String = If(keyvalue, "")
        Dim kc As String = "[" & keycol & "]"
        Dim nv As Double
        Dim kn As Object = kv
        If Double.TryParse(kv, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, nv) Then
            kn = nv
        End If
        s = tbl
        fxl = "*"
        If Me.IsExcelFile() Then
            s = tbl & "$"
        End If
        ' A key name containing "]" cannot be bracket-quoted, so it goes straight to the in-memory
        ' filter, or returns Nothing when that fallback is disabled.
        If If(keycol, "").Contains("]") Then
            If db_use_custom Then
                dt = get_data_table_custom(tbl, keycol, keyvalue, fields)
            End If
            Return dt
        End If
        ' Builds a bracket-quoted select list; for example, {"Code", "Name"} becomes
        ' "[Code],[Name]". Nothing, an empty array or one empty name selects every column.
        If fields Is Nothing OrElse fields.Length = 0 Then
            fxl = "*"
        ElseIf (fields.Length = 1 AndAlso fields(0).Length = 0) Then
            fxl = "*"
        Else
            Dim fdl As New System.Text.StringBuilder
            For Each str As String In fields
                If fdl.Length > 0 Then
                    fdl.Append(",")
                End If
                fdl.Append("[" & str & "]")
            Next
            fxl = fdl.ToString
        End If
        Try
            dt = get_record(tbl, "SELECT " & fxl & " FROM [" & s & "] WHERE " & kc & "=?", kv)
        Catch ex1 As OleDbException
            Try
                ' The second attempt depends on the error code. A missing object is only reported
                ' and leaves dt as Nothing; a type mismatch retries with the numeric key; anything
                ' else retries with the quoted table name.
                Select Case ex1.ErrorCode
                    Case -2147217904 ' 見つかりませんでした。&H80040E10&
                        Me.ErrorListAdd(True, ex1.Message)
                    Case -2147217913 ' データ型が一致しません。&H80040E07&
                        dt = get_record(tbl, "SELECT " & fxl & " FROM [" & s & "] WHERE " & kc & "=?", kn)
                    Case -2147217900 ' 項目名が式の中で使用できない(予約語など)。&H80040E14&
                        dt = get_record(tbl, "SELECT " & fxl & " FROM ['" & s & "']  WHERE " & kc & "=?", kv)
                    Case Else
                        dt = get_record(tbl, "SELECT " & fxl & " FROM ['" & s & "']  WHERE " & kc & "=?", kv)
                End Select
            Catch ex2 As OleDbException
                ' If the second attempt fails too, the quoted name is tried with the numeric key,
                ' and then the in-memory filter; the error is reported only if that also gives
                ' nothing.
                Try
                    dt = get_record(tbl, "SELECT " & fxl & " FROM ['" & s & "']  WHERE " & kc & "=?", kn)
                Catch ex3 As Exception
                    If db_use_custom Then
                        dt = get_data_table_custom(tbl, keycol, keyvalue, fields)
                    End If
                    If dt Is Nothing Then
                        Me.ErrorListAdd(True, ex2.Message)
                    End If
                End Try
            Catch ex4 As Exception
                Me.ErrorListAdd(True, ex4.Message)
            End Try
        Catch exn As NullReferenceException
            Me.ErrorListAdd(True, clsMessage.Text("マスターデータを参照できません"))
        Catch ex As Exception
            Me.ErrorListAdd(True, ex.Message)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Reads the requested fields from every row, with the same quoted-name retry and the same
    ''' fallback to the in-memory copy.
    ''' </summary>
    Private Function get_data_table(ByVal tbl As String, ByVal fields() As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim fxl As String
        Dim s As String
        s = tbl
        fxl = "*"
        If Me.IsExcelFile() Then
            s = tbl & "$"
        End If
        If fields Is Nothing OrElse fields.Length = 0 Then
            fxl = "*"
        ElseIf (fields.Length = 1 AndAlso fields(0).Length = 0) Then
            fxl = "*"
        Else
            Dim fdl As New System.Text.StringBuilder
            For Each str As String In fields
                If fdl.Length > 0 Then
                    fdl.Append(",")
                End If
                fdl.Append("[" & str & "]")
            Next
            fxl = fdl.ToString
        End If
        Try
            dt = get_record(tbl, "SELECT " & fxl & " FROM [" & s & "]")
        Catch ex1 As OleDbException
            Try
                dt = get_record(tbl, "SELECT " & fxl & " FROM ['" & s & "']")
            Catch ex2 As Exception
                If db_use_custom Then
                    dt = get_data_table_custom(tbl, fields)
                End If
                If dt Is Nothing Then
                    Me.ErrorListAdd(True, ex1.Message, ex2.Message)
                End If
            End Try
        Catch ex As Exception
            Me.ErrorListAdd(True, ex.Message)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Query without a parameter; get_record adds one only for a key that is not Nothing.
    ''' </summary>
    Private Function get_record(ByVal tbl As String, ByVal sql As String) As DataTable
        Return get_record(tbl, sql, Nothing)
    End Function
    Private Function get_record(ByVal tbl As String, ByVal sql As String, ByVal keyvalue As Object) As DataTable
        ' The data adapter opens and closes its own connection from the connection string for each
        ' query.
        Using ad As New OleDbDataAdapter(sql, db_connection.ConnectionString)
            If keyvalue IsNot Nothing Then
                ad.SelectCommand.Parameters.AddWithValue("?", keyvalue)
            End If
            Dim ds As New DataSet
            ' The result table is named tbl within the DataSet.
            ad.Fill(ds, tbl)
            Dim dt As DataTable = ds.Tables(tbl)
            If Me.db_purge_line Then
                Dim purge As Boolean
                Dim rw As Integer
                Dim cl As Integer
                Dim s As String
                Try
                    ' Walks the rows backwards so that RemoveAt never shifts a row still waiting
                    ' to be checked.
                    For rw = dt.Rows.Count - 1 To 0 Step -1
                        purge = True
                        For cl = 0 To dt.Columns.Count - 1
                            ' A String cell counts as content when its length is above zero, even
                            ' if it is only spaces. Other values count only if their trimmed
                            ' ToString is non-empty. So (DBNull, "") is purged, while (" ",
                            ' DBNull) is kept.
                            s = TryCast(dt.Rows(rw).Item(cl), String)
                            If s IsNot Nothing Then
                                If s.Length > 0 Then
                                    purge = False
                                    Exit For
                                End If
                            Else
                                Try
                                    s = dt.Rows(rw).Item(cl).ToString
                                    If s.Trim.Length > 0 Then
                                        purge = False
                                        Exit For
                                    End If
                                Catch e1 As Exception
                                End Try
                            End If
                        Next
                        If purge Then
                            dt.Rows.RemoveAt(rw)
                        End If
                    Next
                    ' A table left with no rows comes back as Nothing, and callers treat that as
                    ' no data. Any exception during purging is ignored, and dt is returned as it
                    ' stands.
                    If dt.Rows.Count = 0 Then
                        dt.Dispose()
                        dt = Nothing
                    End If
                Catch ex As Exception
                End Try
            End If
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' In-memory filter: reads the whole table and keeps rows whose key cell, as a trimmed String,
    ''' equals keyvalue exactly. The comparison is case-sensitive and keyvalue is not trimmed.
    ''' Requested fields missing from the table come back as "". Nothing, an empty array or a single
    ''' empty name selects all columns. Returns an empty table when no row matches, and Nothing when
    ''' the key column is absent.
    ''' </summary>
    Private Function get_data_table_custom(ByVal tbl As String, ByVal keycol As String, ByVal keyvalue As String, ByVal fields() As String) As DataTable
        Dim udt As DataTable = Nothing
        ' Loads the whole table through get_data_table, so the purging of empty rows and the
        ' quoted-name retry also apply here. Names are matched exactly against trimmed column
        ' names. For example, a cell " 001 " matches keyvalue "001" but not "1".
        Using dt As DataTable = get_data_table(tbl)
            If dt IsNot Nothing Then
                Dim fds As List(Of String) = get_column_names(dt)
                Dim ki As Integer = fds.IndexOf(keycol)
                Dim fis(), i, j, fi As Integer
                If ki < 0 Then
                    Me.ErrorListAdd(True, clsMessage.Text("キーのカラムがありません"))
                Else
                    If fields Is Nothing OrElse fields.Length = 0 OrElse (fields.Length = 1 AndAlso fields(0).Length = 0) Then
                        fields = fds.ToArray
                    End If
                    ReDim fis(fields.Length - 1)
                    udt = New DataTable
                    For i = 0 To fields.Length - 1
                        fis(i) = fds.IndexOf(fields(i))
                        ' Columns added by name alone are String columns, so every copied value is
                        ' stored as text.
                        udt.Columns.Add(fields(i))
                    Next
                    For i = 0 To dt.Rows.Count - 1
                        If dt.Rows(i).Item(ki).ToString.Trim = keyvalue Then
                            Dim dr As DataRow = udt.NewRow
                            For j = 0 To fis.Length - 1
                                fi = fis(j)
                                dr.Item(j) = If(fi >= 0, dt.Rows(i).Item(fi), "")
                            Next
                            udt.Rows.Add(dr)
                        End If
                    Next
                End If
            End If
        End Using
        Return udt
    End Function
    Private Function get_data_table_custom(ByVal tbl As String, ByVal fields() As String) As DataTable
        Dim udt As DataTable = Nothing
        ' Copies every row, keeping only the requested fields as String columns. Names missing
        ' from the table get "" in every row; fields must not be Nothing here.
        Using dt As DataTable = get_data_table(tbl)
            If dt IsNot Nothing Then
                udt = New DataTable
                Dim fds As List(Of String) = get_column_names(dt)
                Dim fis(fields.Length - 1) As Integer
                For i = 0 To fields.Length - 1
                    fis(i) = fds.IndexOf(fields(i))
                    udt.Columns.Add(fields(i))
                Next
                For i = 0 To dt.Rows.Count - 1
                    Dim dr As DataRow = udt.NewRow
                    For j = 0 To fis.Length - 1
                        Dim fi As Integer = fis(j)
                        dr.Item(j) = If(fi >= 0, dt.Rows(i).Item(fi), "")
                    Next
                    udt.Rows.Add(dr)
                Next
            End If
        End Using
        Return udt
    End Function
#End Region

#Region "C1FlexGrid"
    '****************************************************************
    Public Shared Sub GridPostProcess(ByVal grd As C1FlexGrid, Optional ByVal header As Boolean = False, Optional ByVal lineno As Boolean = False)
        ' Shows the wait cursor on the parent control, so grd.Parent must be set. It optionally
        ' replaces row-0 captions with F1, F2 and so on, numbers the rows in column 0, and then
        ' sizes columns and rows to their content.
        With grd
            Dim grdcur As Cursor = .Parent.Cursor
            .Parent.Cursor = Cursors.WaitCursor
            .SuspendLayout()
            .BeginUpdate()
            If header Then
                For j As Integer = 1 To .Cols.Count - 1
                    ' For example, three data columns get the captions F1, F2 and F3.
                    grd(0, j) = "F" & j
                Next
            End If
            If lineno Then
                For i As Integer = 1 To .Rows.Count - 1
                    grd(i, 0) = CStr(i)
                Next
            End If
            For j As Integer = 0 To .Cols.Count - 1
                ' Every column starts from a width of 10, so the autosize calls that follow set
                ' the widths from the content.
                .Cols(j).Width = 10
                .Cols(j).TextAlignFixed = TextAlignEnum.CenterCenter
            Next
            Dim lastrow As Integer = .Rows.Count - 1
            ' Column 0 is sized from the last row only, because its row number is the largest and
            ' so the widest; for example, 250 rows size it to fit "250".
            .AutoSizeCols(lastrow, 0, lastrow, 0, 2, AutoSizeFlags.None) ' 行ヘッダーのサイズ調整
            ' The data columns are measured over every row including row 0, so the header text
            ' also counts toward their width.
            .AutoSizeCols(0, 1, lastrow, .Cols.Count - 1, 2, AutoSizeFlags.None) ' データ領域のサイズ調整(ヘッダー列は無視)
            .AutoSizeRows(.Rows.Fixed, .Cols.Fixed, lastrow, .Cols.Count - 1, 1, AutoSizeFlags.None) ' データ領域のサイズ調整(ヘッダー列は無視)
            .EndUpdate()
            .ResumeLayout()
            .Parent.Cursor = grdcur
        End With
    End Sub
#End Region

End Class
End Namespace
