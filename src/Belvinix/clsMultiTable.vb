' Holds one DataTable whose columns depend on the table kind, together with Japanese column
' headers and one alignment letter per column for display. A constructor with a kind builds the
' empty schema; the one that also takes a name then finds the file through clsFileName.SearchFile
' and reads its XML into that schema. SaveAll writes the table back as XML, gzip-compressed when
' clsFileName reports a compressed file type for the name. The parameterless constructor leaves
' the table and both column arrays as Nothing.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Serialization
Imports System.Data

Namespace Luna
''' <summary>
''' 複数のデータテーブルを格納した物
''' </summary>
''' <remarks></remarks>
Public Class clsMultiTable

    Public Enum enTableType
        ''' <summary>
        ''' tblNo (0) has no case in init_data_table, so its table gets one column with an empty
        ''' name, which the DataTable auto-names "Column1", and the header and alignment arrays stay
        ''' Nothing.
        ''' </summary>
        tblNo

        ''' <summary>文字列</summary>
        tblText = 10
        ''' <summary>素材</summary>
        tblQuality = 20
        ''' <summary>サイズ</summary>
        tblSize = 30
        ''' <summary>取扱表</summary>
        tblCare = 40
        ''' <summary>単語登録</summary>
        tblWord = 50
        ''' <summary>フィールド登録</summary>
        tblField = 100
    End Enum

    Private mtype As enTableType = enTableType.tblText
    Private mdata As System.Data.DataTable
    Private mcolumn_name As String()
    ''' <summary>
    ''' Each letter is "L" or "R", one per column, in the same order as the columns and
    ''' mcolumn_name.
    ''' </summary>
    Private mcolumn_align As Char()
    Private mobject As List(Of Object)

    Public Sub New()
    End Sub

    Public Sub New(ByVal typ As enTableType)
        mtype = typ
        init_data_table()
    End Sub

    Public Sub New(ByVal typ As enTableType, ByVal fn As String)
        mtype = typ
        init_data_table()
        ' A table file that is not found or can't be read is reported, so an empty table is never
        ' taken for the stored one.
        If Not load_data_table(fn) Then Throw New IOException("テーブルファイルを読み込めません - " + fn)
    End Sub

    Public Function ColumnDisplayName() As String()
        Return mcolumn_name
    End Function

    Public Function ColumnAlignment() As Char()
        Return mcolumn_align
    End Function

    Public Function GetDataTable() As DataTable
        Return mdata
    End Function

    Public Function SaveAll(ByVal fn As String) As Boolean
        Return save_data_table(fn)
    End Function

    Private Sub init_data_table()
        Dim cn() As String = {""}
        mdata = New DataTable
        ' The table is named after the enum member, so tblQuality gives "tblQuality".
        mdata.TableName = System.Enum.GetName(GetType(enTableType), mtype)
        Select Case mtype
            Case enTableType.tblText
                cn = {"Name", "Text"}
                mcolumn_name = {"名称", "内容"}
                mcolumn_align = {"L"c, "L"c}

            Case enTableType.tblQuality
                cn = {"Name", "Part", "Fabric", "Percent"}
                mcolumn_name = {"名称", "部位", "素材", "混率"}
                mcolumn_align = {"L"c, "L"c, "L"c, "R"c}

            Case enTableType.tblSize
                cn = {"Name", "Part", "Size", "Size2"}
                mcolumn_name = {"名称", "部位", "サイズ", "サイズ2"}
                mcolumn_align = {"L"c, "L"c, "L"c, "L"c}

            Case enTableType.tblCare
                cn = {"Name", "Text"}
                mcolumn_name = {"名称", "内容"}
                mcolumn_align = {"L"c, "L"c}

            Case enTableType.tblWord
                cn = {"Group", "Code", "Text"}
                mcolumn_name = {"グループ", "コード", "内容"}
                mcolumn_align = {"L"c, "L"c, "L"c}

            Case enTableType.tblField
                ' For fields, the fourth column is named after the clsLayoutField type so that the
                ' loop below can type it, and its display header is blank.
                cn = {"Name", "Type", "Value", (GetType(clsLayoutField).Name)}
                mcolumn_name = {"名称", "種別", "内容", ""}
                mcolumn_align = {"L"c, "L"c, "L"c, "L"c}

        End Select

        ' Columns default to String; only a column whose name equals the clsLayoutField type name
        ' gets that type, which is how a tblField row holds a layout object.
        For i = 0 To cn.Length - 1
            mdata.Columns.Add(cn(i))
            If cn(i) = GetType(clsLayoutField).Name Then
                mdata.Columns(i).DataType = GetType(clsLayoutField)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Reads into the schema already built, so init_data_table must run first; any failure,
    ''' including the not-found exception below, is swallowed and only turns into a False result.
    ''' </summary>
    Private Function load_data_table(ByVal tname As String, Optional ByVal fpath As String = "") As Boolean
        Dim ret As Boolean = False
        Try
            '検索
            Dim nm As String = clsFileName.SearchFile(clsFileName.enFileType.Pattern, tname, fpath, IO.SearchOption.AllDirectories, False)
            ' An empty path from SearchFile means no match; the throw just jumps to the catch.
            If nm.Length = 0 Then
                Throw New Exception("テーブルファイルがありません - " + tname)
            End If
            Using fstream As New System.IO.FileStream(nm, System.IO.FileMode.Open, IO.FileAccess.Read)
                Dim serializer As New XmlSerializer(GetType(System.Data.DataTable))
                ' Compression is chosen by the found file's name, not by looking at the content.
                If clsFileName.IsCompressType(clsFileName.enFileType.MultiTable, nm) Then
                    Using gzstream As New System.IO.Compression.GZipStream(fstream, CompressionMode.Decompress)
                        mdata.ReadXml(gzstream)
                    End Using
                Else
                    mdata.ReadXml(fstream)
                End If
            End Using
            ret = True
        Catch ex As Exception
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' FileMode.Create replaces an existing file; any exception is swallowed and turns into a False
    ''' result, which SaveAll passes on.
    ''' </summary>
    Private Function save_data_table(ByVal fn As String) As Boolean
        Dim ret As Boolean = False
        Try
            Using fstream As New System.IO.FileStream(fn, System.IO.FileMode.Create)
                If clsFileName.IsCompressType(clsFileName.enFileType.MultiTable, fn) Then
                    ' The nested Using closes the gzip stream before the file stream, so the
                    ' compressed tail is written before the file closes.
                    Using gzstream As New System.IO.Compression.GZipStream(fstream, CompressionMode.Compress)
                        mdata.WriteXml(gzstream)
                    End Using
                Else
                    mdata.WriteXml(fstream)
                End If
            End Using
            ret = True
        Catch ex As Exception
        End Try
        Return ret
    End Function
End Class
End Namespace
