' Loads a delimited text file into a DataTable and binds it to a DataGridView or C1FlexGrid, or
' returns only chosen columns, optionally filtered to rows matching a key value. The settings
' properties (delimiter, encoding, header, quotes, trim) must be set before reading, because every
' read_file overload reads the file from disk again through the core overload that takes a line
' count. ReadTable and ReadTableRecord store their result in csv_data_table, which GetDataTable,
' Columns and Dispose share, and csv_data_field holds the trimmed column names from the latest
' read. Read errors are caught, recorded by ErrorListAdd, and turned into a Nothing or False
' result. OpenFile sets the path used by every read.
Option Explicit On

Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Text
Imports System.ComponentModel

Namespace Luna
''' <summary>
''' CSVファイルの読み込み
''' </summary>
Public Class clsCsvFile
  Implements IDisposable

  ''' <summary>
  ''' The converter lets property grids show each member by its EnumDisplayName text, which is
  ''' passed through clsMessage.Text, and accept that text back.
  ''' </summary>
  <TypeConverter(GetType(EnumDisplayNameConverter))> _
  Public Enum enDelimitor
    <EnumDisplayName("自動判定")> dmAuto
    <EnumDisplayName("タブ")> dmTab
    <EnumDisplayName("カンマ")> dmCom
  End Enum

  Private file_type As clsImportData.enDataFileType = clsImportData.enDataFileType.CSV

  Private csv_file_name As String = ""
  Private csv_header As Boolean = True
  Private csv_delimitor_type As enDelimitor = enDelimitor.dmAuto
  Private csv_quotes As Boolean = True
  Private csv_trim As Boolean = True
  ''' <summary>
  ''' No property sets this, so read_file always drops records whose fields are all empty.
  ''' </summary>
  Private csv_purge_line As Boolean = True
  ''' <summary>
  ''' Must be assigned before any read: read_file calls GetEncoding on it inside its Try blocks, so
  ''' a missing encoding ends up in the error list rather than reaching the caller.
  ''' </summary>
  Private csv_encode As EncodingInfo

  ''' <summary>
  ''' Row count of the last ReadTable result: zero until then, and reset to zero at the start of
  ''' each ReadTable.
  ''' </summary>
  Private csv_record_count As Integer = 0
  ''' <summary>
  ''' Owned by this object: replaced on each ReadTable or ReadTableRecord, handed out as the same
  ''' instance by GetDataTable, and disposed by Dispose.
  ''' </summary>
  Private csv_data_table As DataTable = Nothing
  ''' <summary>
  ''' Trimmed column names of the most recent read, shared with ColumnNames and the projection
  ''' overloads of read_file.
  ''' </summary>
  Private csv_data_field As New List(Of String)

  Public Property Type As clsImportData.enDataFileType
    Get
      Return file_type
    End Get
    Set(value As clsImportData.enDataFileType)
      file_type = value
    End Set
  End Property

  Public Property Header As Boolean
    Get
      Return csv_header
    End Get
    Set(value As Boolean)
      csv_header = value
    End Set
  End Property

  Public Property Encode As EncodingInfo
    Get
      Return csv_encode
    End Get
    Set(value As EncodingInfo)
      csv_encode = value
    End Set
  End Property

  Public Property DelimitorType As enDelimitor
    Get
      Return csv_delimitor_type
    End Get
    Set(value As enDelimitor)
      csv_delimitor_type = value
    End Set
  End Property

  Public Property Quotes As Boolean
    Get
      Return csv_quotes
    End Get
    Set(value As Boolean)
      csv_quotes = value
    End Set
  End Property

  Public Property TrimSpace As Boolean
    Get
      Return csv_trim
    End Get
    Set(value As Boolean)
      csv_trim = value
    End Set
  End Property

#Region "Error support"
  ''' <summary>
  ''' When False, ErrorListAdd still records messages but shows no message box.
  ''' </summary>
  Private error_enable As Boolean = True
  Private error_list As New List(Of String)

  Public Property ErrorMessageEnable As Boolean
    Get
      Return error_enable
    End Get
    Set(value As Boolean)
      error_enable = value
    End Set
  End Property

  Public Function ErrorList() As List(Of String)
    Return error_list
  End Function

  Public Sub ErrorListClear()
    error_list.Clear()
  End Sub

  ''' <summary>
  ''' The parts are joined with tabs for storage, so an identical message is kept only once, but
  ''' with line breaks for display. Example: ErrorListAdd(True, "a", "b") stores "a&lt;Tab&gt;b"
  ''' once and, if error_enable is True, shows "a" and "b" on two lines.
  ''' </summary>
  Public Sub ErrorListAdd(ByVal display_msg As Boolean, ParamArray msg() As String)
    Dim str As String = Join(msg, vbTab)
    With error_list
      Dim pos As Integer = .IndexOf(str)
      If pos < 0 Then
        .Add(str)
      End If
    End With
    If display_msg AndAlso error_enable Then
      MsgBox(Join(msg, vbCrLf), MsgBoxStyle.Critical, clsMessage.Text("テキストデータエラー"))
    End If
  End Sub

#End Region

#Region "IDisposable Support"
  Private disposedValue As Boolean = False

  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not disposedValue Then
      If disposing AndAlso csv_data_table IsNot Nothing Then
        csv_data_table.Dispose()
        csv_data_table = Nothing
      End If
    End If
    ' Set outside the If, so a call with disposing False also marks the object disposed and later
    ' calls skip the table cleanup.
    disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

  ''' <summary>
  ''' Only records the path and reports whether the file exists; nothing is opened or read until
  ''' ReadTable, ColumnNames(sort) or ReadTableRecord.
  ''' </summary>
  Public Function OpenFile(ByVal fn As String) As Boolean
    csv_file_name = fn
    Return System.IO.File.Exists(csv_file_name)
  End Function

  Public Function ReadTable(ByVal obj As Object) As Boolean
    Dim flag As Boolean = False
    csv_data_table = read_file()
    csv_record_count = 0
    ' False for a failed read, and also for a file whose only record is a header, because that
    ' header becomes columns and not a row.
    flag = If(csv_data_table Is Nothing OrElse csv_data_table.Rows.Count <= 0, False, True)
    If TypeOf obj Is DataGridView Then
      Dim dgv As DataGridView = obj
      dgv.DataSource = csv_data_table
    ElseIf TypeOf obj Is C1.Win.C1FlexGrid.C1FlexGrid Then
      Dim dgv As C1.Win.C1FlexGrid.C1FlexGrid = obj
      With dgv
        .SuspendLayout()
        .DataSource = Nothing
        .DataSource = csv_data_table

        ' Writes each row's index into column 0 for rows from index 1 onward, so the first row
        ' after row 0 is numbered 1.
        For i As Integer = 1 To .Rows.Count - 1
          .Item(i, 0) = i
        Next
        clsImportData.GridPostProcess(dgv, False, False)
        .ResumeLayout()
      End With
    ElseIf obj.Equals(GetType(DataTable)) Then
    ElseIf obj.Equals(GetType(String(,))) Then
    End If

    ' Runs whichever branch handled obj, so RecordCount and ColumnNames reflect the new table even
    ' when no grid was bound.
    If csv_data_table IsNot Nothing Then
      csv_record_count = csv_data_table.Rows.Count
      With csv_data_table
        csv_data_field = New List(Of String)
        For i As Integer = 0 To .Columns.Count - 1
          csv_data_field.Add(.Columns(i).ColumnName.Trim)
        Next
      End With
    End If

    Return flag
  End Function

  ''' <summary>
  ''' csvファイル読み込み
  ''' </summary>
  Private Function read_file(Optional ByVal linecount As Integer = 0) As DataTable
    ' Tab is the default: dmTab keeps it, dmCom replaces it with a comma, and dmAuto decides from
    ' the first line.
    Dim delimiters() As String = {vbTab}

    Dim csv_data As New List(Of String())

    Select Case csv_delimitor_type
      Case enDelimitor.dmAuto
        '自動判別(タブになっていたらタブ、そうでなければカンマ?)
        Try
          ' Only the first line is inspected, and if it has no tab the whole file is parsed with
          ' commas. An empty file makes ReadLine return Nothing, so IndexOf raises, and the catch
          ' records the message and returns Nothing.
          Using sr As New StreamReader(csv_file_name, csv_encode.GetEncoding)
            Dim line As String = sr.ReadLine
            If line.IndexOf(vbTab) < 0 Then
              '自動判定でカンマの場合だけホントに自動判定
              delimiters(0) = ","
            End If
          End Using
        Catch ex As Exception
          ErrorListAdd(True, ex.Message)
          Return Nothing
        End Try
      Case enDelimitor.dmTab
      Case enDelimitor.dmCom
        delimiters(0) = ","
    End Select

    Try
      Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(csv_file_name, csv_encode.GetEncoding)
        With MyReader
          .TextFieldType = FieldType.Delimited
          .Delimiters = delimiters
          .HasFieldsEnclosedInQuotes = csv_quotes
          .TrimWhiteSpace = csv_trim
          ' Zero means read every record; a positive linecount reads at most that many, counting
          ' the header record. Example: linecount 1 with Header on yields only the column names
          ' and no rows.
          If linecount = 0 Then
            While (Not .EndOfData)
              csv_data.Add(CType(.ReadFields(), String()))
            End While
          Else
            For i As Integer = 0 To linecount - 1
              If (Not .EndOfData) Then
                csv_data.Add(CType(.ReadFields(), String()))
              End If
            Next
          End If

        End With
      End Using
    Catch ex As Exception
      ErrorListAdd(True, ex.Message)
      Return Nothing
    End Try

    Dim data As DataTable = Nothing

    If csv_data.Count > 0 Then
      data = New DataTable

      With data
        '1行目(ヘッダー行/データ1行)がカラム数

        Dim start As Integer

        If csv_header Then
          For i As Integer = 0 To csv_data(0).Length - 1
            Try
              ' DataTable rejects a repeated column name, so the fallback appends the field's
              ' index. Example: a header "ID,Name,ID" gives the columns ID, Name and ID_2.
              .Columns.Add(csv_data(0)(i))
            Catch ex As Exception
              .Columns.Add(csv_data(0)(i) & "_" & i.ToString)
            End Try
          Next
          start = 1
        Else
          For i As Integer = 0 To csv_data(0).Length - 1
            ' Without a header the columns are named F1, F2 and so on by position, and the first
            ' record is treated as data.
            .Columns.Add("F" & (i + 1))
          Next
          start = 0
        End If
        For i As Integer = start To csv_data.Count - 1
          Dim dr As DataRow = data.NewRow
          ' The first record fixes the column count: a longer record loses its extra fields, and a
          ' shorter one leaves the remaining cells DBNull. Example: with 3 columns, a 5-field
          ' record copies 3 values, and a 2-field record leaves the third cell DBNull.
          Dim min_col As Integer = Math.Min(csv_data(0).Length, csv_data(i).Length)
          Dim purge_flag As Boolean = True
          ' Joining with no separator gives an empty string only when every field is empty, such
          ' as ",," after trimming, and such records are left out of the table.
          If csv_purge_line AndAlso Join(csv_data(i), "").Length = 0 Then
            purge_flag = False
          End If
          If purge_flag Then
            '項目が全部空チェック
            For j As Integer = 0 To min_col - 1
              dr(j) = csv_data(i)(j)
            Next
            .Rows.Add(dr)
          End If
        Next
      End With
    End If
    csv_data.Clear()
    csv_data = Nothing

    Return data
  End Function

  ''' <param name="keycol">検索キーのカラム</param>
  ''' <param name="keyvalue">検索キー</param>
  ''' <param name="fields">セット項目</param>
  Private Function read_file(ByVal keycol As String, ByVal keyvalue As String, ByVal fields() As String, Optional ByVal linecount As Integer = 0) As DataTable
    ' Keys match by exact, case-sensitive string equality.
    Dim outdata As DataTable = Nothing
    ' The whole file (or its first linecount records) is parsed first and filtered afterwards;
    ' indata is disposed when the Using block ends, so only outdata survives.
    Using indata As DataTable = read_file(linecount)
      If indata Is Nothing Then
        Return outdata
      End If
      ' Refreshes csv_data_field with the source file's columns, not with the requested fields.
      csv_data_field = indata.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName.Trim).ToList
      ' keycol must equal a trimmed header name exactly; otherwise an error is recorded and
      ' Nothing is returned.
      Dim key_pos As Integer = csv_data_field.IndexOf(keycol)
      If key_pos < 0 Then
        ErrorListAdd(True, clsMessage.Text("キーのカラムがありません"))
        Return outdata
      End If
      outdata = New DataTable
      Dim data_pos(fields.Length - 1) As Integer
      For i As Integer = 0 To fields.Length - 1
        ' A requested field that is not in the file gets position -1 and is filled with an empty
        ' string in each output row; output columns follow the order of fields.
        data_pos(i) = csv_data_field.IndexOf(fields(i))
        outdata.Columns.Add(fields(i))
      Next
      For i As Integer = 0 To indata.Rows.Count - 1
        ' Rows whose key cell is DBNull, such as short records, never match.
        If Not indata.Rows(i).IsNull(key_pos) AndAlso CStr(indata.Rows(i)(key_pos)) = keyvalue Then
          Dim outrow As DataRow = outdata.NewRow
          For j As Integer = 0 To data_pos.Length - 1
            Dim p As Int32 = data_pos(j)
            outrow(j) = If(p >= 0, indata.Rows(i)(p), "")
          Next
          outdata.Rows.Add(outrow)
        End If
      Next
    End Using
    Return outdata
  End Function

  ''' <summary>
  ''' Same column projection as the keyed overload, but it keeps every row and always reads the
  ''' whole file.
  ''' </summary>
  Private Function read_file(ByVal fields() As String) As DataTable
    Dim outdata As DataTable = Nothing
    Using indata As DataTable = read_file()
      If indata Is Nothing Then
        Return outdata
      End If
      outdata = New DataTable
      csv_data_field = indata.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName.Trim).ToList
      Dim data_pos(fields.Length - 1) As Integer
      For i As Integer = 0 To fields.Length - 1
        data_pos(i) = csv_data_field.IndexOf(fields(i))
        outdata.Columns.Add(fields(i))
      Next
      For i As Integer = 0 To indata.Rows.Count - 1
        Dim outrow As DataRow = outdata.NewRow
        For j As Integer = 0 To data_pos.Length - 1
          Dim p As Int32 = data_pos(j)
          outrow(j) = If(p >= 0, indata.Rows(i)(p), "")
        Next
        outdata.Rows.Add(outrow)
      Next
    End Using
    Return outdata
  End Function

  Public Function GetDataTable() As DataTable
    Return csv_data_table
  End Function

  ''' <summary>
  ''' Set only by ReadTable; ReadTableRecord leaves it unchanged.
  ''' </summary>
  Public Function RecordCount() As Integer
    Return csv_record_count
  End Function

  ''' <summary>
  ''' Builds a new list on each call holding the table's own DataColumn objects; the list is empty
  ''' when nothing has been read.
  ''' </summary>
  Public Function Columns() As List(Of DataColumn)
    Dim ret As New List(Of DataColumn)
    If csv_data_table IsNot Nothing Then
      For Each c As DataColumn In csv_data_table.Columns
        ret.Add(c)
      Next
    End If
    Return ret
  End Function

  Public Function ColumnNames() As List(Of String)
    ' Returns the shared list itself, so a caller's changes are seen by later calls until the next
    ' read replaces it.
    Return csv_data_field
  End Function
  ''' <summary>
  ''' Reads only the first record through read_file(1), so it returns the header names with Header
  ''' on and F1..Fn with Header off; the result also replaces csv_data_field.
  ''' </summary>
  Public Function ColumnNames(ByVal sort As Boolean) As List(Of String)
    csv_data_field = New List(Of String)
    Using dt As DataTable = read_file(1)
      If Not dt Is Nothing Then
        With dt
          For i As Integer = 0 To .Columns.Count - 1
            csv_data_field.Add(.Columns(i).ColumnName.Trim)
          Next
        End With
      End If
    End Using
    Return csv_data_field
  End Function

  ''' <summary>
  ''' CSVから該当するレコードデータの読み込み
  ''' </summary>
  ''' <param name="keycol">データキーのカラム名</param>
  ''' <param name="keyvalue">データキー</param>
  ''' <param name="fields">読み込むカラム名</param>
  Public Function ReadTableRecord(ByVal obj As Object, ByVal keycol As String, ByVal keyvalue As String, ByVal fields() As String) As Boolean
    Dim flag As Boolean = False
    Dim read_pos As Integer = 0
    ' Replaces csv_data_table with the filtered table, whose columns are only the requested
    ' fields.
    csv_data_table = read_file(keycol, keyvalue, fields)

    If csv_data_table Is Nothing Then
      Return flag
    End If

    flag = csv_data_table.Rows.Count > 0

    If TypeOf obj Is DataGridView Then
      Dim dgv As DataGridView = obj
      dgv.DataSource = csv_data_table
    ElseIf TypeOf obj Is C1.Win.C1FlexGrid.C1FlexGrid Then
      Dim dgv As C1.Win.C1FlexGrid.C1FlexGrid = obj
      With dgv
        .SuspendLayout()
        .DataSource = Nothing
        .DataSource = csv_data_table

        For i As Integer = 1 To .Rows.Count - 1
          .Item(i, 0) = i
        Next
        clsImportData.GridPostProcess(dgv, False, False)
        .ResumeLayout()
      End With
    ElseIf obj.Equals(GetType(DataTable)) Then
    ElseIf obj.Equals(GetType(String(,))) Then
    End If

    Return flag
  End Function

  Public Function ReadTableRecord(ByVal fields() As String) As DataTable
    Dim dt As DataTable = Nothing
    ' Returns Nothing when fields is Nothing or its first name is empty; the result is not stored
    ' in csv_data_table.
    If fields IsNot Nothing AndAlso fields(0).Length > 0 Then
      dt = read_file(fields)
    End If
    Return dt
  End Function


End Class
End Namespace
