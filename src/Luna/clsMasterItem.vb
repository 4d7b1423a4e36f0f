' Turns one cell of a master-data grid into an item that can become a layout field. The
' constructor reads the header row and key column around the chosen cell to record where the value
' came from, then classifies the cell text. A non-string cell is Null and ordinary text is Text.
' Multi-line text becomes ImageList, with a parsed key table, when its first line names a grid or
' group image file and the image list can be obtained. ToField builds a clsLayoutField of the
' matching kind that carries the source information.
Namespace Luna
Public Class clsMasterItem

    '
    'マスタ項目を表す
    'マスタファイルから取り出された値と、マスタ項目と呼ぶ
    '（データベーステーブルでいうとフィールドに相当）
    'Textと呼ぶ文字列から生成される
    '
    Public Enum enMasterItemType
        Null
        OtherObject
        Text = 10
        ImageList = 20
    End Enum

#Region " Private Member Variable"

    'マスタ項目種類
    Private mtype As enMasterItemType = enMasterItemType.Null
    'マスタファイル名
    Private mmaster_file As String = ""
    'マスタシート名
    Private mmaster_sheet As String = ""
    'マスタキー列名
    Private mmaster_keycolumn As String = ""
    'マスタ項目列名
    Private mmaster_column As String = ""
    'マスタキーフィールド値
    Private mmaster_key As String = ""

    'マスタから取り出された文字列
    Private mtext As String = ""
    'イメージファイル名（フォルダ名付き）
    Private mimg_file As String
    'イメージファイル名（フォルダ名なし）
    Private mimg_name As String
    'イメージキーのグループ
    Private mimg_group As String
    'キーフィールド値（取得可能フィールド値一覧）
    Private mimg_keys As List(Of String())
    'マスタから抽出されたimagelist
    Private mimg_list As clsImageList
    ''' <summary>
    ''' Count of key rows and the widest row's field count in mimg_keys; set only while parsing
    ''' ImageList text.
    ''' </summary>
    Private mimg_row As Integer
    Private mimg_col As Integer
#End Region

#Region " リスト項目"


    'マスタ項目(１行）から生成する
    Public Sub New(ByVal pfile As String, _
                   ByVal psheet As String, _
                   ByVal pgrid As C1.Win.C1FlexGrid.C1FlexGrid, _
                   Optional ByVal prow As Integer = -1, _
                   Optional ByVal pcol As Integer = -1)
        mmaster_file = pfile
        mmaster_sheet = psheet

        With pgrid
            ' A negative row or column means use the grid's current cell.
            If prow < 0 Then prow = .Row
            If pcol < 0 Then pcol = .Col

            ' Row 1 holds column names and column 1 holds record keys: (1,1) gives the key column
            ' name, (1,pcol) the field name, and (prow,1) the key value. A non-string cell leaves
            ' that field as "".
            Dim str As String

            'マスタキー列名
            str = TryCast(.Item(1, 1), String)
            If str IsNot Nothing Then mmaster_keycolumn = str

            'マスタ項目列名（抽出するフィールド名）
            str = TryCast(.Item(1, pcol), String)
            If str IsNot Nothing Then mmaster_column = str

            'マスタキーフィールド値（１レコード特定値）
            str = TryCast(.Item(prow, 1), String)
            If str IsNot Nothing Then mmaster_key = str

            'マスタ項目文字列
            Dim ZenText As String
            ZenText = TryCast(.Item(prow, pcol), String)
            ' A non-string or empty cell makes a Null item, for which ToField returns Nothing.
            If ZenText Is Nothing Then
                mtype = enMasterItemType.Null
                Exit Sub
            End If
            mtype = enMasterItemType.Text
            mtext = ZenText

            '改行コードを選ぶ
            Dim crlf As String = ""
            ' CrLf is tested before Lf and Cr so that Windows line breaks are not split on Lf
            ' alone, which would leave a stray Cr at the end of each word.
            If ZenText.IndexOf(vbCrLf) >= 0 Then
                crlf = vbCrLf
            ElseIf ZenText.IndexOf(vbLf) >= 0 Then
                crlf = vbLf
            ElseIf ZenText.IndexOf(vbCr) >= 0 Then
                crlf = vbCr
            End If
            ' Single-line text stays a plain Text item.
            If crlf.Length = 0 Then Exit Sub

            Dim words() As String = ZenText.Split(New String() {crlf}, StringSplitOptions.None)

            'check "ImageList" tag
            If words.Length >= 3 Then
                Dim file As String
                Dim name As String
                Dim group As String
                Dim mark As Integer
                Dim imglist As clsImageList

                'file
                If clsFileName.IsFileType(clsFileName.enFileType.GridOrGroupImage, _
                                          words(0)) = False Then Exit Sub
                file = words(0)
                ' name keeps only the file-name part, while file keeps the whole first line.
                name = clsFileName.GetFileName(file, "")
                'group
                group = words(1)
                'image list
                imglist = clsImageList.ImageListCache(file, clsFileName.GetDirectoryName(mmaster_file, ""), name)
                'data table
                If imglist Is Nothing Then Exit Sub
                mimg_row = 0
                mimg_col = 0
                Dim values As New List(Of String())
                'key list
                Dim sp As Char() = {vbTab, ","c}
                Dim aw() As String
                ' Each remaining line is one key row split on tab or comma. Example: lines "A,B,C"
                ' and "D" give mimg_row 2 and mimg_col 3; an empty line still adds a row with one
                ' empty field.
                For mark = 2 To words.Length - 1
                    aw = words(mark).Split(sp)
                    values.Add(aw)
                    mimg_col = Math.Max(mimg_col, aw.Length)
                    mimg_row += 1
                Next
                'get master item imagelist
                mtype = enMasterItemType.ImageList
                mimg_file = file
                mimg_name = name
                mimg_group = group
                mimg_keys = values
                mimg_list = imglist
            End If
        End With

    End Sub

#End Region

    'マスタアイテムを識別する文字列を返す
    Public Overrides Function ToString() As String
        ' Returns the whole cell text, including the line breaks of ImageList items.
        Return mtext
    End Function

    'マスタアイテムの種類、およびその文字列
    Public Property Type() As enMasterItemType
        Get
            Return mtype
        End Get
        Set(ByVal Value As enMasterItemType)
            mtype = Value
        End Set
    End Property
    Public Property Text() As String
        Get
            Return mtext
        End Get
        Set(ByVal Value As String)
            mtext = Value
        End Set
    End Property
    '保存しているイメージファイル名（フォルダ付き）
    Public Function ImageFileName() As String
        Return mimg_file
    End Function
    '保存してるグループ名
    Public Function ImageGroup() As String
        Return mimg_group
    End Function
    'キーフィールド値（取得可能フィールド値一覧）を取り出す
    Public Function ImageKeys() As List(Of String())
        Return mimg_keys
    End Function
    'マスタから抽出されたイメージリストを取得する
    Public Function ImageList() As clsImageList
        Return mimg_list
    End Function
    Public Function ImageRow() As Integer
        Return mimg_row
    End Function
    Public Function ImageCol() As Integer
        Return mimg_col
    End Function

    'マスタ項目から field を作成
    Public Function ToField(ByVal plabel As clsLabel) As clsLayoutField

        Dim field As clsLayoutField
        ' Null and OtherObject items produce no field.
        Select Case mtype
            Case enMasterItemType.Text
                'create field
                field = New clsLayoutField(plabel, clsLayoutField.enFieldType.Text, 20)
                field.ValueString = mtext
            Case enMasterItemType.ImageList
                field = New clsLayoutField(plabel, clsLayoutField.enFieldType.GridImage, 0)
                With field
                    ' The grid key value is the whole original cell text, not only the key lines.
                    .GridKeyValue = mtext
                    .GridKeyEdit = mimg_keys
                    .GridImageList = mimg_list
                End With
            Case Else
                Return Nothing
        End Select
        'set default position
        With field
            ' Both kinds start at the same position, 0.1 and 0.1.
            .X = 0.1
            .Y = 0.1
            'set master information
            .MasterTableUse = False
            .MasterTableFullName = mmaster_file
            .MasterTableSheet = mmaster_sheet
            .MasterTableKeyColumn = mmaster_keycolumn
            .MasterTableColumn = mmaster_column
            .MasterTableKey = mmaster_key
        End With
        Return field

    End Function


End Class
End Namespace
