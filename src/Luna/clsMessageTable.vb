' Holds message translations. Each key is a source message, and its value is a string array with
' one text per culture column; Cultures names those columns. Setting Cultures builds the
' clsCultureIndex list that maps a culture name to a column. DefaultCulture picks the column that
' Text(key) uses, while Text(key, cur) and Search pick one per call. The whole table is written
' and read as gzip-compressed XML through the public Cultures and Items properties, and Load
' copies a freshly deserialized instance into this one.
Imports System
Imports System.IO
Imports System.Xml.Serialization
Imports System.Globalization
Imports System.ComponentModel

Namespace Luna
<Serializable()> Public Class clsMessageTable
    '
    'アプリケーションリソースファイルの代替え（ResourceManager廃止）
    '
    Private mcompress As Boolean = True             'ファイル中にはデータ圧縮して書き込む
    ''' <summary>
    ''' One culture column. A column name may list several cultures separated by commas, all stored
    ''' upper-cased; e.g. "en-US, en-GB" gives EN-US and EN-GB.
    ''' </summary>
    Public Class clsCultureIndex   'culture parent mark
        Public Property CultureName As New List(Of String)  'ie. en-US, en-GB ... etc.
        Public Property CultureIndex As Integer = -1        'mCultureList index
        Sub New(ByVal cur As String, ByVal idx As Integer)  'constructor
            Dim aw() As String = cur.Split(","c)
            For Each w As String In aw
                CultureName.Add(w.Trim.ToUpper)
            Next
            CultureIndex = idx
        End Sub
        Sub New(ByVal cur As String)
            Dim aw() As String = cur.Split(","c)
            For Each w As String In aw
                CultureName.Add(w.Trim.ToUpper)
            Next
        End Sub
        ''' <summary>
        ''' Joins the names back with commas and no spaces, or returns "" when there are none.
        ''' </summary>
        Public Function GetCultuer() As String
            GetCultuer = ""
            If CultureName.Count > 1 Then
                GetCultuer = String.Join(",", CultureName.ToArray)
            ElseIf CultureName.Count = 1 Then
                GetCultuer = CultureName.Item(0)
            End If
        End Function
        ''' <summary>
        ''' Two entries are equal when they share any culture name. List.IndexOf relies on this, so
        ''' a probe with one name finds the first column that lists it. Names are upper-cased on
        ''' both sides, so matching ignores case.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean    '同値比較
            Dim mm As clsCultureIndex = CType(obj, clsCultureIndex)
            For Each w As String In mm.CultureName
                If CultureName.IndexOf(w) >= 0 Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class
    ''' <summary>
    ''' Column 0 is the default culture.
    ''' </summary>
    Private mculture_column As String() = {""}      '列名（カルチャー）*[0]=default
    Private mmessage_table As Hashtable  'ハッシュテーブル（key=message[culture]) culture=cultureIndex
    Private mculture_list As List(Of clsCultureIndex)    'delegates cultureList (return cultureindex)
    ''' <summary>
    ''' mculture_list stays Nothing until Cultures is set, so DefaultCulture and Text(key, cur) need
    ''' Cultures first; Load sets it.
    ''' </summary>
    Sub New()
        mmessage_table = New Hashtable
    End Sub

    '■■カルチャーリスト
    Public Property Cultures() As String()
        Get
            Return mculture_column
        End Get
        Set(ByVal value As String())
            mculture_column = value
            '
            mculture_list = New List(Of clsCultureIndex)
            Dim idx As Integer = 0
            ' The index follows column order, which is also the position in each message array.
            For Each cur As String In mculture_column
                Dim ci As New clsCultureIndex(cur, idx)
                mculture_list.Add(ci)
                idx += 1
            Next

        End Set
    End Property

    '■■ハッシュテーブル
    'Add
    Public Overloads Sub Add(ByVal key As String, ByVal msg As String())
        ' Hashtable.Add throws on a key that is already present.
        mmessage_table.Add(key, msg)
    End Sub
    '
    'Itemsにより、messagetableの読込み・保存を行う
    '
    Public Property Items() As clsMessageTableItem()
        Get
            Dim aitems As clsMessageTableItem() = Nothing      'clsMessageTableItem
            Dim idx As Integer
            ' An empty table gives a zero-length array.
            ReDim aitems(mmessage_table.Keys.Count - 1)
            idx = 0
            For Each self As String In mmessage_table.Keys
                aitems(idx) = New clsMessageTableItem(self, mmessage_table.Item(self))
                idx += 1
            Next
            Return aitems
        End Get
        Set(ByVal Value As clsMessageTableItem())
            'load message filetable
            For Each ob As clsMessageTableItem In Value
                ' Entries are added to whatever is already present, so a duplicate key throws.
                Add(ob.Key, ob.Msg)
            Next
        End Set
    End Property
    'Itemで要素を取得する
    <XmlIgnore()> Default Public Property Item(ByVal key As String) As String()
        Get
            Return mmessage_table.Item(key)
        End Get
        Set(ByVal Value As String())
            mmessage_table.Item(key) = Value
        End Set
    End Property
    Public ReadOnly Property Text(ByVal key As String) As String
        Get
            'カルチャインデックス
            Text = key
            ' With no matching culture (-1) the key itself is returned; the same happens when the
            ' message is missing or its array has no entry for this column.
            If mculture_index >= 0 Then
                'カルチャテキスト
                Dim acultures As String() = Me.Item(key)
                If acultures Is Nothing = False AndAlso mculture_index < acultures.Length Then
                    Text = acultures(mculture_index)
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property Text(ByVal key As String, ByVal cur As String) As String
        Get
            Dim cultureindex As Integer
            'defualt key set
            Text = key
            'clsCultureIndexはカルチャーリストの中から一致したidx値を返す（イコール関数オバーロード必要）
            cultureindex = mculture_list.IndexOf(New clsCultureIndex(cur))
            If cultureindex >= 0 Then
                'cultureindex in string array
                Dim acultures As String() = Me.Item(key)
                If acultures Is Nothing = False AndAlso cultureindex < acultures.Length Then
                    Text = acultures(cultureindex)
                End If
            End If
        End Get
    End Property
    '空白の文字列を文字列消去のアドバイスとして使う
    Public Function Search(ByVal key As String, ByVal cur As String) As String
        '与えられたkey(メッセージ)を探し、あればそれの別カルチャーのkey(メッセージと同等な文字列として扱い解釈）
        Search = Text(key, cur)
        ' Only when no translation was found and the key has leading or trailing spaces are
        ' trimmed keys compared case-insensitively; the first match decides.
        If Search = key Then
            Dim newkey As String = key.Trim
            Dim find
            '元のkey(メッセージ)と異なる時
            If newkey <> key Then
                For Each find In mmessage_table.Keys
                    'find(メッセージ）と削除可能文字列を含まないメッセージとを比較する
                    If String.Compare(newkey, CType(find, String).Trim, True) = 0 Then
                        'find(メッセージ)の別カルチャテキストを調べる
                        Dim othtext As String = Text(CType(find, String), cur)
                        '見つからなかった場合（カルチャに存在しない）または等しければ検索中止
                        If othtext = CType(find, String) Then
                            ' The matching message has no text for this culture, so the search
                            ' stops and the original key is returned.
                            Exit For
                        End If
                        'このメッセージが望みのテキスト
                        Return othtext
                    End If
                Next
            End If
        End If
    End Function
    'カルチャー索引
    'デフォルトカルチャーの使用するカルチャー名を指定する
    Private mculture_name As String = ""     '現在のデフォルトカルチャー名
    Private mculture_index As Integer = -1   '現在のカルチャーindex      
    <XmlIgnore()> Public Property DefaultCulture() As String
        Get
            Return mculture_name
        End Get
        Set(ByVal Value As String)
            mculture_name = Value
            '
            mculture_index = mculture_list.IndexOf(New clsCultureIndex(Value))
            If mculture_index >= 0 Then
                Exit Property
            End If
            'カルチャーリストになければカルチャー情報から探す
            Try
                ' A specific culture falls back to its parent neutral culture, e.g. vi-VN to vi.
                ' Unknown names make CultureInfo throw, which is swallowed, leaving the index at
                ' -1 so Text returns keys unchanged.
                Dim sysinfo As New CultureInfo(Value, True)
                With sysinfo
                    If .IsNeutralCulture = False Then
                        Dim neutralname As String = .Parent.Name 'vi-VN? --> vi
                        Dim neutralindex As Integer
                        neutralindex = mculture_list.IndexOf(New clsCultureIndex(neutralname))
                        If neutralindex >= 0 Then
                            mculture_index = neutralindex
                            Exit Property
                        End If
                    End If
                End With
            Catch ex As Exception
            End Try
        End Set
    End Property

    'メッセージテーブルの保存と読み込み
    Public Function Save(ByVal fn As String) As Boolean
        'XMLファイルに保存する
        Save = False
        Try
            ' FileMode.Create replaces any existing file; failures are swallowed and show only as
            ' a False result.
            Using fileStream As New FileStream(fn, FileMode.Create)
                Dim sysout As New XmlSerializer(GetType(clsMessageTable))
                If mcompress Then
                    ' The gzip stream closes before the file stream, so the compressed data is
                    ' completely written.
                    Using compStream As New System.IO.Compression.GZipStream(fileStream, IO.Compression.CompressionMode.Compress)
                        sysout.Serialize(compStream, Me)
                    End Using
                Else
                    sysout.Serialize(fileStream, Me)
                End If
            End Using
            Save = True
        Catch ex As Exception
        End Try
    End Function
    Public Function Load(ByVal fn As String) As Boolean
        'XMLファイルから読み込む
        Load = False
        Try
            ' Deserialize text file to a new object.
            Using fileStream As New FileStream(fn, FileMode.Open, FileAccess.Read)
                Dim sysin As New XmlSerializer(GetType(clsMessageTable))
                Dim ms As clsMessageTable
                If mcompress Then
                    Using compStream As New System.IO.Compression.GZipStream(fileStream, IO.Compression.CompressionMode.Decompress)
                        ms = CType(sysin.Deserialize(compStream), clsMessageTable)
                    End Using
                Else
                    ms = CType(sysin.Deserialize(fileStream), clsMessageTable)
                End If
                'culture and message items
                Me.Cultures = ms.Cultures
                Me.Items = ms.Items
            End Using
            ' Reached only without exceptions; a missing, unreadable or non-gzip file, or a
            ' duplicate key, returns False.
            Load = True
        Catch ex As Exception
        End Try
    End Function

End Class
End Namespace
