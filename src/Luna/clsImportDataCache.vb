' Keeps a shared list of cached imports, each matched by an import file's name and creation time
' plus a sheet and key column, and each holding cell values addressed by key value and column
' name. Add creates an entry from a clsLayoutField. AddColumnValue fills that entry's values from
' a DataTable, and GetColumnValue later rebuilds a one-row DataTable from them. All three find
' entries through Search, so Add must run first: AddColumnValue does nothing when Search finds no
' match.
Option Explicit On
Option Strict On

Namespace Luna
    Public Class clsImportDataCache
        ''' <summary>
        ''' Eviction trims only while the count exceeds this value, and it does so before appending,
        ''' so the list can hold MAX_CACHE + 1 entries: at 11 entries Add removes one to reach 10,
        ''' then appends to reach 11 again.
        ''' </summary>
        Private Const MAX_CACHE As Integer = 10

        Public Class clsCacheInfo
            Implements IDisposable

            Public Property ImportFileName As String
            Public Property ImportFileDate As Date
            Public Property ImportSheet As String = ""
            Public Property ImportKeyColumn As String = ""

            Public Property ImportSheetNames As String()
            Public Property ImportColumnNames As String()
            Public Property ImportKeyValues As String()

            ''' <summary>
            ''' Master TableのKeyColumn＋ColumnName＝>Value のdictionary
            ''' </summary>
            ''' <remarks></remarks>
            Private Property m_value_hash As Dictionary(Of String, String)

            ''' <summary>
            ''' Builds the dictionary key by joining the key value and the column with a tab, so key
            ''' "A01" and column "Name" give "A01", a tab, then "Name".
            ''' </summary>
            Private Class cls_value_hash_key
                Public Property Key As String
                Public Property Column As String
                Public Sub New(ByVal pkey As String, ByVal pcolumn As String)
                    Key = pkey
                    Column = pcolumn
                End Sub
                Public Overrides Function ToString() As String
                    Return Key + ChrW(9) + Column
                End Function
            End Class
            ''' <summary>
            ''' If reading the creation time throws, the exception is swallowed and m_value_hash
            ''' stays Nothing. For that object GetValueHash then returns Nothing and AddValueHash
            ''' returns False.
            ''' </summary>
            Public Sub New(ByVal fn As String)
                Try
                    Me.ImportFileName = fn
                    Me.ImportFileDate = IO.File.GetCreationTime(fn)
                    m_value_hash = New Dictionary(Of String, String)
                Catch ex As Exception
                End Try
            End Sub
            ''' <summary>
            ''' Returns Nothing both when the pair was never added and when the dictionary was
            ''' dropped by a conflicting add or by Dispose.
            ''' </summary>
            Public Function GetValueHash(ByVal key As String, ByVal column As String) As String
                Dim ret As String = Nothing
                If m_value_hash IsNot Nothing Then
                    With m_value_hash
                        Dim hash_key As String = New cls_value_hash_key(key, column).ToString
                        If .ContainsKey(hash_key) Then
                            ret = .Item(hash_key).ToString
                        End If
                    End With
                End If
                Return ret
            End Function
            ''' <summary>
            ''' Returns True only for a new pair. Re-adding a pair with the same value changes
            ''' nothing and returns False. Re-adding it with a different value discards the whole
            ''' dictionary, so later lookups on this entry miss and later adds return False.
            ''' </summary>
            Public Function AddValueHash(ByVal key As String, ByVal column As String, ByVal value As String) As Boolean
                Dim ret As Boolean = False
                If Not m_value_hash Is Nothing Then
                    Dim hash_key As String = New cls_value_hash_key(key, column).ToString
                    With m_value_hash
                        If .ContainsKey(hash_key) Then
                            '同じキーが存在した場合
                            If (.Item(hash_key).ToString <> value) Then
                                'Valueの値が異なっている場合
                                m_value_hash = Nothing
                            End If
                        Else
                            Call .Add(hash_key, value)
                            ret = True
                        End If
                    End With
                End If
                Return ret
            End Function
            ''' <summary>
            ''' Two entries match when file name, sheet and key column agree ignoring case and the
            ''' creation dates are equal. List.IndexOf in Search depends on this. Otherwise the
            ''' comparison falls back to reference equality.
            ''' </summary>
            Public Overrides Function Equals(ByVal obj As Object) As Boolean
                If Not obj Is Nothing Then
                    Dim p As clsCacheInfo = CType(obj, clsCacheInfo)
                    If String.Compare(Me.ImportFileName, p.ImportFileName, True) = 0 AndAlso _
                       Me.ImportFileDate = p.ImportFileDate AndAlso _
                       String.Compare(Me.ImportSheet, p.ImportSheet, True) = 0 AndAlso _
                       String.Compare(Me.ImportKeyColumn, p.ImportKeyColumn, True) = 0 Then
                        Return True
                    End If
                End If
                Return MyBase.Equals(obj)
            End Function

#Region " IDisposable Support "
            Private disposedValue As Boolean ' 重複する呼び出しを検出するには

            ' IDisposable
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                ' Dropping the dictionary is the only cleanup, so a disposed entry then behaves
                ' like one whose dictionary was discarded by a conflict.
                If Not Me.disposedValue Then
                    If disposing Then
                        m_value_hash = Nothing
                    End If
                End If
                Me.disposedValue = True
            End Sub

            ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
            Public Sub Dispose() Implements IDisposable.Dispose
                ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
#End Region
        End Class

        ''' <summary>
        ''' Export後のImportデータ
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared m_data_cache As List(Of clsCacheInfo) = New List(Of clsCacheInfo)
        ''' <summary>
        ''' Disposes the oldest entries beyond MAX_CACHE, then empties the whole list without
        ''' disposing the entries that remain.
        ''' </summary>
        Public Sub Clear()
            If Not m_data_cache Is Nothing Then
                With m_data_cache
                    Do While .Count > MAX_CACHE
                        .Item(0).Dispose()
                        .RemoveAt(0)
                    Loop
                End With
                m_data_cache.Clear()
            End If
        End Sub
        ''' <summary>
        ''' Builds a probe entry from the arguments and lets IndexOf compare it through Equals. The
        ''' file's creation time is therefore read again on every search, and if it differs from the
        ''' time stored by Add, the result is Nothing.
        ''' </summary>
        Public Shared Function Search(ByVal fn As String, ByVal sheet As String, ByVal key As String) As clsCacheInfo
            Dim key_info As New clsCacheInfo(fn)
            key_info.ImportSheet = sheet
            key_info.ImportKeyColumn = key
            Dim index As Integer = m_data_cache.IndexOf(key_info)
            If index >= 0 Then
                Return m_data_cache.Item(index)
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Does not check for an existing equal entry, so adding the same file, sheet and key
        ''' column twice keeps both entries, and Search returns the earlier one.
        ''' </summary>
        Public Shared Function Add(ByVal fname As String, ByVal fld As clsLayoutField) As Boolean
            With m_data_cache
                Do While .Count > MAX_CACHE
                    .Item(0).Dispose()
                    .RemoveAt(0)
                Loop
            End With

            Dim cache_info As New clsCacheInfo(fname)
            With cache_info
                .ImportSheet = fld.MasterTableSheet
                .ImportKeyColumn = fld.MasterTableKeyColumn

                .ImportSheetNames = fld.MasterTableSheets
                .ImportColumnNames = fld.MasterTableColumns
                .ImportKeyValues = fld.MasterTableKeyList
            End With
            m_data_cache.Add(cache_info)
            Return True
        End Function
        ''' <summary>
        ''' Returns a table with one column per field and a single row of cached values for
        ''' keyvalue. It returns Nothing when no entry matches or any field is uncached, so fields
        ''' {"Name","Price"} with only Name cached give Nothing, not a partial row.
        ''' </summary>
        Public Shared Function GetColumnValue(ByVal fn As String, ByVal sheet As String, ByVal keycolumn As String, ByVal keyvalue As String, ByVal fields As String()) As DataTable
            Dim ret As DataTable = Nothing
            Dim table_found As Boolean = True

            Dim cache_info As clsCacheInfo = Search(fn, sheet, keycolumn)
            If cache_info Is Nothing Then Return ret

            Dim working As New DataTable
            ' Errors from Columns.Add, such as those from a repeated field name, are swallowed and
            ' that column is not added.
            For i As Integer = 0 To fields.Count - 1
                Try
                    working.Columns.Add(fields(i))
                Catch ex As Exception
                End Try
            Next
            ' Runs exactly once; the loop only lets Exit For skip adding the row.
            For j As Integer = 1 To 1
                Dim newRow As DataRow = working.NewRow
                For i As Integer = 0 To fields.Count - 1
                    Dim value As String = cache_info.GetValueHash(keyvalue, fields(i))
                    If value Is Nothing Then
                        'どれか一つでも取り出せなかったらこのテーブルは未処理
                        '※この場合はマスタデータの該当部分は未処理となり、完全には補完されない
                        table_found = False
                        Exit For
                    End If
                    newRow(i) = value.ToString
                Next
                If table_found = False Then Exit For
                working.Rows.Add(newRow)
            Next

            If table_found Then
                ret = working
            Else
                working.Dispose()
                working = Nothing
            End If
            Return ret
        End Function
        ''' <summary>
        ''' Stores every cell of dt under the single keyvalue, keyed by column name. When dt has
        ''' several rows and a column's value differs between them, AddValueHash sees a conflict and
        ''' discards the entry's whole dictionary.
        ''' </summary>
        Public Shared Sub AddColumnValue(ByVal fn As String, ByVal sheet As String, ByVal keycolumn As String, ByVal keyvalue As String, ByVal dt As DataTable)
            Dim cache_info As clsCacheInfo = Search(fn, sheet, keycolumn)
            If cache_info Is Nothing Then Exit Sub

            With cache_info
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim newRow As DataRow = dt.Rows(i)
                    For j As Integer = 0 To dt.Columns.Count - 1
                        .AddValueHash(keyvalue, dt.Columns(j).ColumnName, newRow(j).ToString)
                    Next
                Next
            End With
        End Sub


    End Class
End Namespace
