' Keeps a label pattern in memory as base info, a list of faces, and printer info, and moves it to
' and from XML files, which may be gzip-compressed. Each face holds a list of layers indexed by
' enLayer, and each layer holds layout fields. Every load path (LoadAll, LoadForUndo, Duplicate,
' LoadBlock) follows the same order: it swaps in deserialized objects, points each field's
' ParentLabel at a label, and calls Postprocessing. The save paths call Preprocessing on the
' fields before XmlSerializer writes them. FaceUpdate is called after the face list changes to
' recompute face indexes, default names and the overall size. Setting EditFlag to True pushes a
' compressed XML snapshot onto an undo stack, but only once SaveForUndo has been initialised with
' a nonzero level.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports System.Xml
Imports System.IO
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Globalization

Namespace Luna
''' <summary>
''' レイアウト
''' </summary>
''' <remarks>XMLファイルにシリアライズされた構造を読み込んでパターンオブジェクトとする
''' またシリアライズしてXMLファイルへ保存する</remarks>
<Serializable()> _
<TypeConverter(GetType(PropertyDisplayConverter))> _
Partial Public Class clsLabel
    Implements IDisposable

#Region "メンバー変数"
    ''' <summary>
    ''' ファイル名
    ''' </summary>
    ''' <remarks></remarks>
    Private mlabel_file As String = ""

    ''' <summary>
    ''' レイアウト基本情報
    ''' </summary>
    ''' <remarks>シリアライズ可</remarks>
    Private mlabel_info As New clsLabelInfo

    ''' <summary>
    ''' レイアウト面情報
    ''' </summary>
    ''' <remarks>シリアライズ可</remarks>
    Private mlabel_face As New List(Of clsLabelFace)

    ''' <summary>
    ''' プリンター情報
    ''' </summary>
    Private mprinter_info As New clsPrinterInfo

    ''' <summary>
    ''' エラー表示フラグ
    ''' </summary>
    ''' <remarks></remarks>
    Private merror_enable As Boolean = True

    ''' <summary>
    ''' エラーリスト
    ''' </summary>
    ''' <remarks></remarks>
    Private merror_list As New List(Of String)

    ''' <summary>
    ''' 面ごとのシリアルナンバー
    ''' </summary>
    ''' <remarks></remarks>
    Private mfield_serial_number As New Hashtable

    ''' <summary>
    ''' 編集フラグ
    ''' </summary>
    ''' <remarks></remarks>
    Private mlabel_edit_flag As Boolean = False

    ''' <summary>
    ''' 編集の巡航レベル
    ''' </summary>
    ''' <remarks>0で編集戻し機能なし</remarks>
    Private mlabel_undo_level As Integer = 0

    ''' <summary>
    ''' Reset to 0 together with the stack whenever SaveForUndo is called with init True.
    ''' </summary>
    Private mlabel_undo_index As Integer = 0

    ''' <summary>
    ''' Each entry is a gzip-compressed XmlSerializer image of the whole label, and the newest is on
    ''' top. The top entry mirrors the current state, so at least two entries are needed before
    ''' LoadForUndo can step back.
    ''' </summary>
    Private mlabel_undo_stack As New Stack(Of Byte())

#End Region

#Region "構築分解"
    ''' <summary>
    ''' デフォルトコンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' A parameterless constructor, as New clsLabel in Duplicate and the XmlSerializer calls
        ' need. It creates no faces and loads no printer defaults; the deserialized data or the
        ' caller must supply them.
        MyBase.New()
        ' These two auto-properties would otherwise start as False.
        MasterTableUpdate = True
        ErrorListShowFirst = True
    End Sub

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="siz">パターンサイズ</param>
    ''' <param name="bak">パターン背景色</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal siz As SizeF, ByVal bak As Color, Optional ByVal faces As Integer = 1)
        MyBase.New()
        MasterTableUpdate = True
        ErrorListShowFirst = True

        ' The size and background colour go into the base info first, and each new face below
        ' copies the same values.
        With mlabel_info
            .Size = siz
            .BackColor = bak
        End With
        ' Zero or negative face counts are raised to one. For example, faces = 0 still builds a
        ' single face.
        If faces < 1 Then faces = 1
        For i As Integer = 0 To faces - 1
            mlabel_face.Add(New clsLabelFace(siz, bak))
        Next
        ' FaceUpdate gives the new faces their index and default name and links the printer info
        ' back to this label.
        Call FaceUpdate()
        ' Only this constructor loads printer defaults. Labels built by the parameterless
        ' constructor keep whatever the deserializer puts into PrinterInfo.
        mprinter_info.LoadDefaultValue()
    End Sub

    ''' <summary>
    ''' 明示的に破棄
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue stops a second Dispose from disposing the faces again.
        If Me.disposedValue = False Then
            If disposing Then
                ' Each face disposes its own layers. The list is then dropped, so LabelFaces
                ' returns Nothing afterwards.
                For Each face As clsLabelFace In mlabel_face
                    face.Dispose()
                Next
                mlabel_face = Nothing
                ' The per-field-type serial counters used by FieldSerialNumber are cleared along
                ' with the faces.
                mfield_serial_number.Clear()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic によって追加されたコード
    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。

    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    'IDisposable
    ''' <summary>
    ''' 明示的に破棄
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Runs the managed cleanup and then tells the GC that no finalizer work remains.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

#Region "プロパティー その他"

    'ファイル名
    <PropertyDisplayName("ファイル名"), [ReadOnly](True), Description("ファイル名")> _
    <Category("パターン情報")> _
    <XmlIgnore()> _
    Public Property LabelFile() As String
        Get
            Return mlabel_file
        End Get
        Set(ByVal Value As String)
            mlabel_file = Value
        End Set
    End Property

    'ラベル定義のエラー
    <Category("パターン情報"), Editor(GetType(cls_error_list), GetType(UITypeEditor)), XmlIgnore(), Description("ラベルのエラー情報を表示します")>
    <PropertyDisplayName("エラー情報")>
    <TypeConverter(GetType(cls_error_list_converter))> _
    <[ReadOnly](True)> _
    Public ReadOnly Property ErrorListDisplay() As List(Of String)
        Get
            ' Returns the live error list rather than a copy, so the property grid's converter and
            ' editor see every ErrorListAdd made since the last ErrorListClear.
            Return merror_list
        End Get
    End Property

    ''' <summary>
    ''' 編集状態
    ''' </summary>
    ''' <value>全面のレイアウト、基本情報、面情報が編集されていればTrue</value>
    ''' <remarks></remarks>
    <TypeConverter(GetType(clsBooleanTextConverter))>
    <XmlIgnore()>
    <Description("編集状態")> _
    <Browsable(False)>
    <BooleanText("編集あり", "編集なし")>
    <PropertyDisplayName("編集状態")>
    <Category("パターン情報")>
    Public Property EditFlag() As Boolean
        Get
            Return mlabel_edit_flag
        End Get
        Set(ByVal Value As Boolean)
            ' Only True triggers a snapshot; clearing the flag leaves the undo stack alone. When
            ' SaveForUndo has not set a nonzero level, the snapshot call returns at once.
            mlabel_edit_flag = Value
            If mlabel_edit_flag Then
                'Undoのためのスタックを保存前に一度刈り取る
                Call SaveForUndo()
            End If
        End Set
    End Property

    Public Function LabelDirectory() As String
        ' The directory part of the current pattern file name. LoadBlock uses it as the root when
        ' it searches for block files.
        Return clsFileName.GetDirectoryName(mlabel_file, "")
    End Function

    ''' <summary>
    ''' シリアルナンバーフィールド用。通し番号を返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>デフォルト初回１上がる
    ''' フィールドごとにカウントして通し番号を返す</remarks>
    Public Function FieldSerialNumber(ByVal ftype As clsLayoutField.enFieldType, Optional ByVal incr As Boolean = False) As Integer
        ' The Hashtable keeps, for each field type, the number to hand out next. A type not yet
        ' seen starts at 1.
        Dim serial As Integer = 1
        With mfield_serial_number
            ' Example: three calls with incr True return 1, 2 and 3 and leave 4 stored. A first
            ' call with incr False returns 1 and stores 1, so the next call returns 1 again.
            If .ContainsKey(ftype) Then
                serial = CType(.Item(ftype), Integer)
                If incr Then .Item(ftype) = serial + 1
            Else
                .Add(ftype, serial + If(incr, 1, 0))
            End If
        End With
        Return serial
    End Function
#End Region

#Region "ラベル基本情報"

    '
    ''' <summary>
    ''' レイアウト基本情報への参照
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    <Category("acs拡張")> _
    <Description("ラベル情報シリアライズで保存")> _
    <Browsable(False)> _
    Public Property LabelInfo() As clsLabelInfo
        Get
            Return mlabel_info
        End Get
        Set(ByVal Value As clsLabelInfo)
            mlabel_info = Value
        End Set
    End Property

#End Region

#Region "プリンター情報"

    ''' <summary>
    ''' プリンター情報オブジェクト
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>シリアライズ可。</remarks>
    <Description("プリンター情報シリアライズで保存")> _
    <Category("acs拡張")> _
    <Browsable(False)> _
    Public Property PrinterInfo() As clsPrinterInfo
        Get
            Return mprinter_info
        End Get
        Set(ByVal Value As clsPrinterInfo)
            mprinter_info = Value
        End Set
    End Property
#End Region

#Region "レイアウト面情報"

    ''' <summary>
    ''' レイアウト面の数
    ''' </summary>
    ''' <value>面の数。最低1</value>
    ''' <returns>現在の面の数</returns>
    ''' <remarks>面を追加できます。面を削減するときは最後の(番号の大きい方からの)面が削除されます</remarks>
    <Browsable(False)> _
    <XmlIgnore()> _
    <Category("パターン情報")> _
    Public Property LabelFaceCount() As Integer
        Get
            ' The number of faces in the list. Nothing in the class keeps it above 1 except the
            ' constructors and LoadBlock.
            Return mlabel_face.Count
        End Get
        Set(ByVal Value As Integer)
            ' Adds or removes one face per pass until the count matches. New faces take the base
            ' info size and background colour. Removal always takes the face at the highest index.
            ' Names and indexes of added faces stay empty until FaceUpdate runs.
            Do Until Value = mlabel_face.Count
                If Value > mlabel_face.Count Then
                    mlabel_face.Add(New clsLabelFace(mlabel_info.Size, mlabel_info.BackColor))
                ElseIf Value < mlabel_face.Count Then
                    mlabel_face.RemoveAt(mlabel_face.Count - 1)
                End If
            Loop
        End Set
    End Property

    ''' <summary>
    ''' 面の名前の一覧
    ''' </summary>
    ''' <param name="ins">
    ''' 未設定を意味する値(先頭に追加します)。(省略可)
    ''' </param>
    ''' <returns>選択に反映する表示値を返します</returns>
    ''' <remarks>カスタムコントロールでの利用を想定しているが、手動で面の名前の取得などに利用してもよい
    ''' </remarks>
    Public Function LabelFaceNames(ByVal ParamArray ins() As String) As String()
        ' The caller's leading entries come first, then one entry per face in list order.
        Dim names As New List(Of String)
        If ins Is Nothing = False Then
            For Each s In ins
                'Nothingは含まない
                If s Is Nothing = False Then names.Add(s)
            Next
        End If
        If mlabel_face Is Nothing = False Then
            Dim c As Integer = 1
            For Each face As clsLabelFace In mlabel_face
                With face
                    If (.Name.Length = 0) Then
                        ' An unnamed face gets the localized 第{0}面 text with its 1-based position.
                        ' For example, with ins = {"選択無し"} and faces named "" and "Back", the
                        ' result is {"選択無し", first-face text, "Back"}.
                        names.Add(String.Format(clsMessage.Text("第{0}面"), c))
                    Else
                        names.Add(.Name)
                    End If
                End With
                c += 1
            Next
        End If
        Return names.ToArray
    End Function

    ''' <summary>
    ''' レイアウト面へアクセス
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>読み書き可</remarks>
    <Category("acs拡張")> _
    <Description("全ての面にアクセス、シリアライズで保存するのはこの項目")> _
    <Browsable(False)> _
    <XmlArrayItem(GetType(clsLabelFace))> _
    Public Property LabelFaces() As List(Of clsLabel.clsLabelFace)
        Get
            Return mlabel_face
        End Get
        Set(ByVal Value As List(Of clsLabelFace))
            ' A Nothing value is ignored and the current list is kept. This holds for
            ' deserialization as well as for callers.
            If Value Is Nothing = False Then mlabel_face = Value
        End Set
    End Property

    ''' <summary>
    ''' レイアウト面へアクセス
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks><para>指定した面にアクセスします</para>
    ''' <para>面の数より大きい番号を指定するとエラー</para></remarks>
    <Category("acs拡張")> _
    <Description("指定の面にアクセス")> _
    <Browsable(False)> _
    <XmlIgnore()> _
    Default Public Property Label(ByVal face As Integer) As clsLabelFace
        Get
            ' The index is 0-based into the face list. An index at or past LabelFaceCount throws
            ' ArgumentOutOfRangeException.
            Return mlabel_face(face)
        End Get
        Set(ByVal Value As clsLabelFace)
            mlabel_face(face) = Value
        End Set
    End Property

    ''' <summary>
    ''' レイアウトレイヤーへアクセス
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks><para>指定した面のレイヤーにアクセスします</para>
    ''' <para>面の数より大きい番号を指定するとエラー</para></remarks>
    <Category("acs拡張")> _
    <Description("面とレイヤーを指定してレイアウトにアクセス")> _
    <Browsable(False)> _
    <XmlIgnore()> _
    Default Public Property Label(ByVal face As Integer, ByVal layer As enLayer) As clsLayout
        Get
            ' This goes through the face's Item property, which first appends any missing layers,
            ' so a valid enLayer other than NoSelect always finds a layer.
            With mlabel_face(face)
                Return .Item(layer)
            End With
        End Get
        Set(ByVal Value As clsLayout)
            With mlabel_face(face)
                .Item(layer) = Value
            End With
        End Set
    End Property

#End Region

#Region "面の最大サイズ > パターン情報のサイズ()"

    '
    ''' <summary>
    ''' ラベルプリント可能解像度を返す
    ''' </summary>
    ''' <returns>解像度(DPI)</returns>
    ''' <remarks></remarks>
    Public Function TargetDpi() As Single
        ' Starts at 0, meaning no resolution known. The CMM printer definition wins only in direct
        ' mode and only when a definition for the named printer is found.
        Dim dpi As Single = 0
        If PrinterInfo.CmmDirect Then
            Dim printer_def As clsPrinterCmmDef = clsPrinterCmm.CmmPrinterDef(PrinterInfo.CmmPrinterName)
            If printer_def Is Nothing = False Then dpi = printer_def.PrtDpi()
        End If
        ' The fallback is accepted only at 200 or more. Example: not in direct mode with
        ' TextRenderingDPI 150 returns 0; with 300 it returns 300.
        If dpi = 0 AndAlso LabelInfo.TextRenderingDPI >= 200 Then dpi = LabelInfo.TextRenderingDPI
        Return dpi
    End Function

    ''' <summary>
    ''' 面の最大サイズをパターンに適用
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub FaceUpdate()
        ' The base size only grows. Width and height are each raised separately to the largest
        ' face. Example: base 50x30 with faces 60x20 and 40x35 becomes 60x35.
        Dim siz As SizeF = LabelInfo.Size
        For face As Integer = 0 To LabelFaceCount - 1
            With Me(face)
                ' The index stamped into the face and into each layer's FaceIndex is the current
                ' list position, so it stays right after faces are added, removed or reordered.
                .IndexShow = face
                ' Only empty names are filled in. Names the user set, or earlier defaults, are
                ' kept.
                If .Name.Length = 0 Then .Name = String.Format(clsMessage.Text("第{0}面"), .IndexShow + 1)
                For Each l As clsLayout In .Layers
                    l.FaceIndex = face
                Next
                If siz.Width < .Size.Width Then siz.Width = .Size.Width
                If siz.Height < .Size.Height Then siz.Height = .Size.Height
            End With
        Next
        mlabel_info.Size = siz
        ' The printer info gets a back-reference to this label. clsFaceSelectConverter reads face
        ' names through it when the instance being edited is a clsPrinterInfo.
        mprinter_info.Label = Me
    End Sub

#End Region

#Region "フィールド検索"
    ''' <summary>
    ''' 取り込み定義名でフィールドを検索
    ''' </summary>
    ''' <param name="face">面インデックス</param>
    ''' <param name="inames">取り込み定義名リスト</param>
    ''' <returns>フィールドコレクション</returns>
    ''' <remarks></remarks>
    Public Function FieldSearchByImportName(ByVal face As Integer, ByVal inames As List(Of String)) As List(Of clsLayoutField)
        ' Results are grouped by import name in list order, and within each name by layer from
        ' BackGroundImage to Layout4. A field matching two names appears twice.
        Dim lst As New List(Of clsLayoutField)
        Try
            For Each iname In inames
                For layer As enLayer = enLayer.BackGroundImage To enLayer.Layout4
                    ' LabelFaces(face)(layer) uses the face's Item property, so missing layers are
                    ' created during the search.
                    For Each fld As clsLayoutField In LabelFaces(face)(layer).Fields
                        With fld
                            If .ImportItemName = iname Then
                                lst.Add(fld)
                            End If
                        End With
                    Next
                Next
            Next
        Catch ex As Exception
            ' Any exception, such as a bad face index or a Nothing name list, ends the search
            ' quietly. The matches collected up to that point are returned.
            Exit Try
        End Try
        Return lst
    End Function

#End Region

#Region "ナンバリング"
    '
    ''' <summary>
    ''' ナンバリングに定義されている数を返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NumberingCount() As Integer
        ' Counts only definitions whose type is not No and whose Skip is nonzero. A Nothing array
        ' gives 0.
        Dim c As Integer = 0
        If mlabel_info.Numbering Is Nothing = False Then
            For Each n As clsLayoutNumbering In mlabel_info.Numbering
                With n
                    If .Type <> clsLayoutNumbering.enNumberingType.No AndAlso .Skip <> 0 Then c += 1
                End With
            Next
        End If
        Return c
    End Function

    ''' <summary>
    ''' ナンバリング変数名のテーブルを作る
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NumberingNames() As List(Of String)
        ' Lists every definition's name in array order, including the ones NumberingCount leaves
        ' out. A Nothing array gives an empty list.
        Dim buf As New List(Of String)
        With mlabel_info
            If .Numbering Is Nothing = False Then
                For Each n As clsLayoutNumbering In .Numbering
                    buf.Add(n.Name)
                Next
            End If
        End With
        Return buf
    End Function

    ''' <summary>
    ''' ナンバリング初期状態にする
    ''' </summary>
    ''' <returns>ナンバリングされている数を返す</returns>
    ''' <remarks>初期値に戻します</remarks>
    Public Function NumberingInitial() As Integer
        Dim c As Integer = 0
        If mlabel_info.Numbering Is Nothing = False Then
            For Each n As clsLayoutNumbering In mlabel_info.Numbering
                With n
                    ' Each value returns to its Initial value before being copied out as text.
                    .Value = .Initial
                    'ナンバリングフィールドに転写する
                    For Each face As clsLabelFace In mlabel_face
                        For Each layer As clsLayout In face.Layers
                            For Each fld As clsLayoutField In layer.Fields
                                ' Every field on every face and layer whose NumberingName matches
                                ' receives the value's ToString, so one definition can feed
                                ' several fields.
                                If fld.NumberingName = n.Name Then fld.ValueString = n.Value.ToString
                            Next
                        Next
                    Next
                    ' The count covers every definition, whether or not any field matched it.
                    c += 1
                End With
            Next
        End If
        Return c
    End Function

    ''' <summary>
    ''' ナンバリングを更新する
    ''' </summary>
    ''' <returns>ナンバリングされている数を返す</returns>
    ''' <remarks>ナンバリングの数字を１つ進める
    ''' スキップ 0 数字を進めない
    ''' ナンバリングフィールドがあればそこへ転写する</remarks>
    Public Function NumberingUpdate() As Integer
        Dim c As Integer = 0
        If mlabel_info.Numbering Is Nothing = False Then
            For Each n As clsLayoutNumbering In mlabel_info.Numbering
                With n
                    ' Countup belongs to clsLayoutNumbering. Only definitions for which it returns
                    ' True have their current Value copied to matching fields and are counted.
                    If .Countup Then
                        'ナンバリングフィールドに転写する
                        For Each face As clsLabelFace In mlabel_face
                            For Each layer As clsLayout In face.Layers
                                For Each fld As clsLayoutField In layer.Fields
                                    If fld.NumberingName = n.Name Then fld.ValueString = n.Value.ToString
                                Next
                            Next
                        Next
                        c += 1
                    End If
                End With
            Next
        End If
        Return c
    End Function
#End Region

#Region "マスター表"
    ''' <summary>
    ''' マスター表更新するか否か
    ''' </summary>
    ''' <remarks></remarks>
    <Browsable(False)> _
    <XmlIgnore()> _
    Public Property MasterTableUpdate() As Boolean

#End Region

#Region "エラーメッセージ関係"

    '
    ''' <summary>
    ''' true＝エラーの時は呼び出し側でメッセージを表示
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("acs拡張")> _
    <XmlIgnore()> _
    <Browsable(False)> _
    <Description("エラー表示をするかどうか")> _
    Public Property ErrorMessageEnable() As Boolean
        Get
            Return merror_enable
        End Get
        Set(ByVal Value As Boolean)
            merror_enable = Value
        End Set
    End Property

    '
    ''' <summary>
    ''' エラー文字列の配列
    ''' </summary>
    ''' <returns>エラー文字列</returns>
    ''' <remarks></remarks>
    Public Function ErrorList() As List(Of String)
        Return merror_list
    End Function
    ''' <summary>
    ''' エラー情報を１つの文字列に
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ErrorToString() As String
        ' Entries are joined with CRLF. An empty list gives an empty string.
        Return String.Join(vbCrLf, merror_list.ToArray)
    End Function

    '
    ''' <summary>
    ''' エラーを消去
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ErrorListClear()
        merror_list.Clear()
    End Sub

    ''' <summary>
    ''' エラー文字列を追加する
    ''' </summary>
    ''' <param name="display_msg">true=MsgBoxにエラーメッセージ表示</param>
    ''' <param name="fld">フィールドを指定(省略可)</param>
    ''' <param name="msg">エラー文字列の配列</param>
    ''' <remarks>エラー文字列を追加する
    ''' 同じエラーは追加しない</remarks>
    Public Sub ErrorListAdd(ByVal display_msg As Boolean, ByVal fld As clsLayoutField, ByVal ParamArray msg() As String)
        ' Each entry holds the label file, the field name (empty without a field) and the
        ' messages, all separated by tabs. Example: LabelFile "a.xml", no field and messages "X",
        ' "Y" give "a.xml", tab, tab, "X", tab, "Y".
        Dim fname As String = If(fld Is Nothing, "", fld.Name)
        Dim msg_text As String = LabelFile & vbTab & fname & vbTab & String.Join(vbTab, msg)
        Dim i As Integer = -1
        With merror_list
            ' Duplicates are found by exact string match on the whole entry. The same message for
            ' another field or another file is therefore a new entry.
            i = .IndexOf(msg_text)
            If i < 0 Then .Add(msg_text)
        End With
        ' The message box appears only for a new entry, only when the caller asks for it, and only
        ' while ErrorMessageEnable is True. Thumbnail sets that flag False on its working copy to
        ' stay silent.
        If display_msg AndAlso merror_enable AndAlso i < 0 Then
            ' The box shows only the messages, one per line; the file name is left out. The title
            ' is the localized error caption plus the field name.
            MsgBox(String.Join(vbCrLf, msg), MsgBoxStyle.Critical, clsMessage.Text("ラベルエラー") & " " & fname)
        End If
    End Sub
    '
    ''' <summary>
    ''' エラー文字列を追加する
    ''' </summary>
    ''' <param name="display_msg">true=MsgBoxにエラーメッセージ表示</param>
    ''' <param name="msg">エラー文字列の配列</param>
    ''' <remarks>エラー文字列を追加する
    ''' 同じエラーは追加しない</remarks>
    Public Sub ErrorListAdd(ByVal display_msg As Boolean, ByVal ParamArray msg() As String)
        ' The same messages are passed on with no field, so the entry's field column is empty.
        ErrorListAdd(display_msg, Nothing, msg)
    End Sub

    ''' <summary>
    ''' 最初のエラーを表示
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    <XmlIgnore()> _
    <Browsable(False)> _
    <Description("エラー表示をするかどうか")> _
    Public Property ErrorListShowFirst() As Boolean


#End Region

#Region "ロード後処理"

    '
    ''' <summary>
    ''' ロード後処理
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PostProcess()
        ' Repeats the field wiring LoadAll does, for labels deserialized elsewhere. Here the
        ' fields are wired first and FaceUpdate runs last, while LoadAll calls FaceUpdate before
        ' the fields.
        Dim fld As clsLayoutField
        For Each face As clsLabelFace In LabelFaces
            For Each layer As clsLayout In face.Layers
                For Each fld In layer.Fields
                    fld.ParentLabel = Me
                    'CopyOf（複製）が失われた時に面データから取得する
                    fld.Postprocessing()
                Next
            Next
        Next
        Call FaceUpdate()
    End Sub


#End Region

#Region "レイアウト データ複製"

    ''' <summary>
    ''' レイアウトの完全な複製(すべての面)
    ''' </summary>
    ''' <returns>複製</returns>
    ''' <remarks></remarks>
    Public Function Duplicate() As clsLabel
        ' The default instance is only a placeholder. It is replaced by the deserialized graph.
        Dim ret As New clsLabel
        'オブジェクトシリアル化して複製
        Using ms As New MemoryStream()
            Dim serialiser As New BinaryFormatter()
            ' BinaryFormatter copies fields, not XML properties, so XmlIgnore data such as
            ' LabelFile and the error list is copied too. Every object reachable from the label
            ' must be marked Serializable or this throws.
            serialiser.Serialize(ms, Me)
            ms.Seek(0, SeekOrigin.Begin)
            ret = CType(serialiser.Deserialize(ms), clsLabel)
            For Each face As clsLabelFace In ret.LabelFaces
                For Each layer As clsLayout In face.Layers
                    For Each fld As clsLayoutField In layer.Fields
                        ' Each copied field is pointed at the copy rather than at Me before
                        ' Postprocessing, so edits to the copy do not reach the source label.
                        fld.ParentLabel = ret
                        'CopyOf（複製）が失われた時に面データから取得する
                        fld.Postprocessing()
                    Next
                Next
            Next
        End Using
        Return ret
    End Function
    ''' <summary>
    ''' レイアウトの完全な複製（単一の面)
    ''' </summary>
    ''' <returns>複製</returns>
    ''' <remarks></remarks>
    Public Function Duplicate(ByVal face As Integer) As clsLabelFace
        ' The placeholder is replaced by the deserialized face. The copy is not added to any face
        ' list.
        Dim ret As New clsLabelFace
        'オブジェクトシリアル化して複製
        Using ms As New MemoryStream()
            Dim serialiser As New BinaryFormatter()
            serialiser.Serialize(ms, Me(face))
            ms.Seek(0, SeekOrigin.Begin)
            ret = CType(serialiser.Deserialize(ms), clsLabelFace)
            For Each layer As clsLayout In ret.Layers
                For Each fld As clsLayoutField In layer.Fields
                    ' The copied fields still name this label as parent, since the detached face
                    ' has no label of its own until a caller inserts it.
                    fld.ParentLabel = Me
                    'CopyOf（複製）が失われた時に面データから取得する
                    fld.Postprocessing()
                Next
            Next
        End Using
        Return ret
    End Function


    ''' <summary>
    ''' レイアウトの完全な複製（単一の面・単一レイヤー)
    ''' </summary>
    ''' <returns>複製</returns>
    ''' <remarks></remarks>
    Public Function Duplicate(ByVal face As Integer, ByVal layer As enLayer) As clsLayout
        ' Me(face, layer) goes through the face's Item property, so copying a layer that does not
        ' exist yet creates it in this label first.
        Dim ret As New clsLayout
        'オブジェクトシリアル化して複製
        Using ms As New MemoryStream()
            Dim serialiser As New BinaryFormatter()
            serialiser.Serialize(ms, Me(face, layer))
            ms.Seek(0, SeekOrigin.Begin)
            ret = CType(serialiser.Deserialize(ms), clsLayout)
            For Each fld As clsLayoutField In ret.Fields
                ' As with the face copy, the detached layer's fields keep this label as parent.
                fld.ParentLabel = Me
                'CopyOf（複製）が失われた時に面データから取得する
                fld.Postprocessing()
            Next
        End Using
        Return ret
    End Function

#End Region


#Region "ラベル XML シリアライズ ファイルの保存読み込み"
    '
    ''' <summary>
    ''' 面をすべて含むファイルを書き出し
    ''' </summary>
    ''' <param name="fn">ファイル名</param>
    ''' <returns>true=成功</returns>
    ''' <remarks></remarks>
    Public Function [SaveAll](ByVal fn As String) As Boolean
        ' Starts False and turns True only after the file is fully written and the name recorded.
        Dim ret As Boolean = False
        '編集中にシリアライズクラスで保存するとき処理
        For Each face As clsLabelFace In mlabel_face
            For Each layer As clsLayout In face.Layers
                For Each fld As clsLayoutField In layer.Fields
                    ' Preprocessing runs on every field before anything is written. It happens
                    ' even if opening the file then fails.
                    fld.Preprocessing()
                Next
            Next
        Next
        ' Save the struct
        Try
            ' FileMode.Create truncates an existing file, so a failure part-way through can leave
            ' a partial file behind.
            Using myWriter As System.IO.FileStream = New System.IO.FileStream(fn, System.IO.FileMode.Create)
                Dim Serializerx As System.Xml.Serialization.XmlSerializer = _
                  New System.Xml.Serialization.XmlSerializer(GetType(clsLabel))
                ' Whether to gzip is decided from the file name by clsFileName.IsCompressType for
                ' the pattern type. LoadAll makes the same check, so a file must keep its name
                ' style to read back.
                If clsFileName.IsCompressType(clsFileName.enFileType.Pattern, fn) Then
                    ' The inner Using disposes the GZipStream first, which writes the compressed
                    ' trailer before the file stream closes.
                    Using gzStream As New System.IO.Compression.GZipStream(myWriter, IO.Compression.CompressionMode.Compress)
                        Serializerx.Serialize(gzStream, Me)
                    End Using
                Else
                    Serializerx.Serialize(myWriter, Me)
                End If
            End Using
            '更新されたファイル名保存
            mlabel_file = fn
            ret = True
        Catch ex As Exception
            ' The error text holds the file name and the exception message. A message box is shown
            ' unless ErrorMessageEnable is False.
            Call ErrorListAdd(True, clsMessage.Text("パターンのファイルを保存できません"), fn, ex.Message)
        End Try
        Return ret
    End Function
    '
    ''' <summary>
    ''' パターンのファイル読み込み
    ''' </summary>
    ''' <param name="pname">パターン名</param>
    ''' <param name="fpath">パスの指定(省略可)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadAll(ByVal pname As String, Optional ByVal fpath As String = "", Optional ByVal mtupdate As Boolean = True, Optional ByVal towide As Boolean = False) As Boolean
        ' Starts False; any failure in the Try leaves it False and records an error.
        Dim ret As Boolean = False
        Try
            'xmlファイル名を得る
            Dim fno As String = clsFileName.SearchFile(clsFileName.enFileType.Pattern, pname, fpath, SearchOption.AllDirectories, towide)
            If fno.Length = 0 Then
                Throw New Exception(clsMessage.Text("ファイルがありません"))
            End If
            Dim sc As clsLabel
            'xmlファイルを読み込む
            Using myFileStream As System.IO.FileStream = New System.IO.FileStream(fno, IO.FileMode.Open, IO.FileAccess.Read)
                Dim Serializerx As System.Xml.Serialization.XmlSerializer = _
                    New System.Xml.Serialization.XmlSerializer(GetType(clsLabel))
                If clsFileName.IsCompressType(clsFileName.enFileType.Pattern, fno) Then
                    Using gzStream As New System.IO.Compression.GZipStream(myFileStream, IO.Compression.CompressionMode.Decompress)
                        sc = CType(Serializerx.Deserialize(gzStream), clsLabel)
                    End Using
                Else
                    ' The whole file is deserialized into a separate instance first. A corrupt or
                    ' unreadable file therefore throws before the current faces are touched.
                    sc = CType(Serializerx.Deserialize(myFileStream), clsLabel)
                End If
                ' The old faces are disposed only after deserialization succeeds. Their layers are
                ' released with them.
                If mlabel_face Is Nothing = False Then
                    For Each face As clsLabelFace In mlabel_face
                        face.Dispose()
                    Next
                    mlabel_face = Nothing
                End If
                '読み込み成功
                '読み込んだファイル名を置き換える
                mlabel_file = fno
                ' Only the info, faces and printer info are taken over, together with the file
                ' name. The error list, serial counters, undo stack and EditFlag keep their
                ' current values.
                mlabel_info = sc.LabelInfo
                mlabel_face = sc.LabelFaces
                mprinter_info = sc.PrinterInfo
            End Using
            'マスター表エラーチェックの指定
            MasterTableUpdate = mtupdate
            'サイズ決定
            Call FaceUpdate()

            For Each face As clsLabelFace In mlabel_face
                For Each layer As clsLayout In face.Layers
                    'モードを解除しない
                    layer.SelectAll(False)
                    For Each fld As clsLayoutField In layer.Fields
                        fld.ParentLabel = Me
                        'CopyOf（複製）が失われた時に面データから取得する
                        fld.Postprocessing()
                    Next
                Next
            Next
            MasterTableUpdate = True

            ret = True
        Catch ex As Exception
            Call ErrorListAdd(True, clsMessage.Text("パターンのファイルを読み込めません"), pname, ex.Message)
        End Try
        Return ret
    End Function


#End Region

#Region "ブロック XML シリアライズ ファイルの保存読み込み"

    ''' <summary>
    ''' ブロックをファイル書き出し
    ''' </summary>
    ''' <param name="fn">ブロックのファイル名</param>
    ''' <param name="flist">ブロックする項目</param>
    ''' <param name="blockall">true=すべての項目を含める</param>
    ''' <param name="block">作成されたブロック(省略可)</param>
    ''' <returns>true=成功</returns>
    ''' <remarks>この関数は原点を移動する</remarks>
    Public Function SaveBlock(ByVal fn As String, ByVal flist As List(Of clsLayoutField), ByVal blockall As Boolean, Optional ByRef block As clsLayout.clsLayoutBlock = Nothing) As Boolean
        ' Stays False unless the block file is written.
        Dim ret As Boolean = False
        Dim fi As Integer = 0
        Dim bbox As RectangleF
        Dim blo As New clsLayout.clsLayoutBlock
        bbox = RectangleF.Empty
        '指定があればフィールドリストを作る
        For Each fld As clsLayoutField In flist
            ' Empty fields and nested blocks are skipped. Every other field is copied, so the
            ' source fields are never moved.
            Select Case fld.Type
                Case clsLayoutField.enFieldType.Empty
                Case clsLayoutField.enFieldType.Block
                Case Else
                    Dim dupli As clsLayoutField = fld.Duplicate
                    blo.Fields.Add(dupli)

                    ' The first kept field starts the bounding box and each later one widens it.
                    ' Example: areas (10,5,20x10) and (40,20,5x5) give a box at (10,5) of size
                    ' 35x20.
                    If bbox.IsEmpty Then
                        bbox = fld.AreaOutsideMM
                    Else
                        bbox = RectangleF.Union(bbox, fld.AreaOutsideMM)
                    End If
                    fi += 1
            End Select
        Next
        ' With no usable fields, an error is recorded and nothing is written.
        If fi = 0 Then
            Call ErrorListAdd(True, clsMessage.Text("ブロックとして保存できるフィールドがありません"), fn)
            Return ret
        End If
        ' With blockall the box keeps its origin but takes the full label size, and the loop below
        ' leaves field locations unchanged.
        If blockall Then
            'すべての要素を含む場合は元のサイズを維持
            bbox.Size = mlabel_info.Size
        End If
        '余白追加は0,0
        blo.Size = SizeF.Add(bbox.Size, New SizeF(0, 0))
        Dim p As SizeF = New SizeF(bbox.X, bbox.Y)
        For Each bfld As clsLayoutField In blo.Fields
            ' Without blockall each copied field is shifted by the box origin. In the example
            ' above, a field at (10,5) moves to (0,0).
            If blockall = False Then bfld.Location = PointF.Subtract(bfld.Location, p)
            'シリアライズとして保存するとき処理
            bfld.Preprocessing()
        Next

        Try
            ' Save the struct
            Using myWriter As System.IO.FileStream = New System.IO.FileStream(fn, System.IO.FileMode.Create)
                Dim Serializerx As System.Xml.Serialization.XmlSerializer = _
                  New System.Xml.Serialization.XmlSerializer(GetType(clsLayout.clsLayoutBlock))
                If clsFileName.IsCompressType(clsFileName.enFileType.Block, fn) Then
                    Using gzstream As New System.IO.Compression.GZipStream(myWriter, IO.Compression.CompressionMode.Compress)
                        Serializerx.Serialize(gzstream, blo)
                    End Using
                Else
                    Serializerx.Serialize(myWriter, blo)
                End If
            End Using
            ' The ByRef block is set only when the caller passed a non-Nothing object. The default
            ' Nothing argument gets nothing back.
            If (block Is Nothing = False) Then
                block = blo
            End If
            ret = True
        Catch ex As Exception
            Call ErrorListAdd(True, clsMessage.Text("ブロックのファイルを保存できません"), fn, ex.Message)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' ブロックファイル読み込み
    ''' </summary>
    ''' <param name="gname">カテゴリー名</param>
    ''' <param name="bname">取り込むブロック名を指定</param>
    ''' <param name="block">読み込んだブロック</param>
    ''' <returns></returns>
    ''' <remarks>この関数は原点を移動する</remarks>
    Public Function LoadBlock(ByVal gname As String, ByVal bname As String, ByRef block As clsLayout.clsLayoutBlock, Optional ByRef fullname As String = Nothing) As Boolean
        Dim ret As Boolean = False
        Try
            Dim fno As String
            Dim opt As System.IO.SearchOption
            Dim folder As String
            ' An empty category searches every folder below the label's directory. A named
            ' category searches only that one subfolder, without descending further.
            If gname.Length = 0 Then
                'maybe wide
                opt = SearchOption.AllDirectories
                folder = LabelDirectory()
            Else
                opt = SearchOption.TopDirectoryOnly
                folder = Path.Combine(LabelDirectory(), gname)
            End If
            'xmlファイル名を得る
            fno = clsFileName.SearchFile(clsFileName.enFileType.Block, bname, folder, opt, False)
            ' A missing file becomes an exception so the Catch records it under the block name.
            If fno.Length = 0 Then
                Throw New Exception(clsMessage.Text("ファイルが見つかりません"))
            End If
            'xmlファイルを読み込む
            Using myFileStream As System.IO.FileStream = New System.IO.FileStream(fno, IO.FileMode.Open, IO.FileAccess.Read)
                Dim Serializerx As System.Xml.Serialization.XmlSerializer = _
                    New System.Xml.Serialization.XmlSerializer(GetType(clsLayout.clsLayoutBlock))
                Dim blo As New clsLayout.clsLayoutBlock
                If clsFileName.IsCompressType(clsFileName.enFileType.Block, fno) Then
                    Using gzstream As New System.IO.Compression.GZipStream(myFileStream, IO.Compression.CompressionMode.Decompress)
                        blo = CType(Serializerx.Deserialize(gzstream), clsLayout.clsLayoutBlock)
                    End Using
                Else
                    blo = CType(Serializerx.Deserialize(myFileStream), clsLayout.clsLayoutBlock)
                End If
                ' The ByRef block receives the loaded block before the fields are wired. If a
                ' later step throws, the caller still holds it while the function returns False.
                block = blo
            End Using
            ' Each loaded field is parented to this label and deselected before Postprocessing.
            For Each fld As clsLayoutField In block.Fields
                With fld
                    .ParentLabel = Me
                    .SelectFlag = False
                    'シリアライズから読み込みのとき処理
                    .Postprocessing()
                End With
            Next
            ' The found path is reported only when the caller passed a non-Nothing string. The
            ' default Nothing receives nothing.
            If (fullname Is Nothing = False) Then
                fullname = fno
            End If
            ret = True
        Catch ex As Exception
            Call ErrorListAdd(True, clsMessage.Text("&2&ブロックのファイルを読み込めません"), bname, ex.Message)
        End Try
        Return ret

    End Function

    '
    ''' <summary>
    ''' ブロックの読み込み
    ''' </summary>
    ''' <param name="fullname">読み込み対象の絶対パス</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadBlock(ByVal fullname As String) As Boolean
        Dim ret As Boolean = False
        Dim blo As clsLayout.clsLayoutBlock = Nothing
        ' Calls the three-argument overload with an empty category, so the search runs below the
        ' label's directory with the given path as the block name.
        If LoadBlock("", fullname, blo) Then
            ' After a successful load the label takes the block's path as its file name.
            mlabel_file = fullname
            'ブロックは一面のみ
            If mlabel_face.Count > 1 Then mlabel_face.RemoveRange(1, mlabel_face.Count - 1)
            ' The base size and the first face's size both become the block size.
            mlabel_info.Size = blo.Size
            With mlabel_face(0)
                .Size = blo.Size
                ' The Layout layer's field list is cleared and refilled with the loaded block's
                ' own field objects, not copies. Fields on the other layers stay.
                Dim flist As List(Of clsLayoutField) = .Item(enLayer.Layout).Fields
                flist.Clear()
                flist.AddRange(blo.Fields)
            End With
            ret = True
        End If
        Return ret
    End Function


#End Region

#Region "編集機能"

    ''' <summary>
    ''' 編集用に一時ファイルに保存する
    ''' </summary>
    ''' <param name="init">初期化フラグ</param>
    ''' <param name="level">戻せる回数を与える(初期化時にのみ効果)</param>
    ''' <returns>
    ''' True=成功
    ''' 保存すると編集状態になる
    ''' </returns>
    ''' <remarks>編集途中の一時ファイルを保存する
    ''' 本来のパターンファイルは修正しない
    ''' 
    ''' Undo用のスタックは[新しい-古い]の順
    ''' スタックは0から始まる</remarks>
    Public Function SaveForUndo(Optional ByVal init As Boolean = False, Optional ByVal level As Integer = 0) As Boolean
        Dim ret As Boolean = False
        ' Initialisation sets the level, resets the index and empties the stack. A later call
        ' without init keeps the stack and adds to it.
        If init Then
            mlabel_undo_level = level
            mlabel_undo_index = 0
            mlabel_undo_stack.Clear()
        End If
        ' Here only whether the level is 0 matters. Zero disables snapshots and returns False
        ' without touching the stack.
        If mlabel_undo_level = 0 Then Return ret

        Try
            Using ms As New MemoryStream()
                Dim bytes As Byte()
                ' XmlSerializer is used rather than BinaryFormatter, so an undo restores only
                ' XML-serialized state. XmlIgnore values such as face indexes are rebuilt
                ' afterwards by FaceUpdate.
                Dim serialiser As New Xml.Serialization.XmlSerializer(GetType(clsLabel))
                serialiser.Serialize(ms, Me)
                bytes = ms.ToArray()
                Using ms2 As New MemoryStream()
                    Using zipStream As New Compression.GZipStream(ms2, Compression.CompressionMode.Compress)
                        zipStream.Write(bytes, 0, bytes.Length)
                        ' Closing the GZipStream writes the trailer. ToArray must come after the
                        ' close, and a closed MemoryStream still allows ToArray.
                        zipStream.Close()
                        'Push
                        Dim b2 As Byte() = ms2.ToArray
                        mlabel_undo_stack.Push(b2)
                    End Using
                End Using
            End Using
            ret = True
        Catch ex As Exception
            ' Any failure returns False. Push is the last step, so a failed snapshot never leaves
            ' a partial entry on the stack.
            Exit Try
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' XMLにシリアライズされた属性をもつ一時ファイルをUndo用スタックにロード
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>読み込めなければFalse</remarks>
    Public Function LoadForUndo() As Boolean
        Dim ret As Boolean = False
        If mlabel_undo_level = 0 Then Return ret

        ' At least two entries are needed: the top one is the current state and the one beneath it
        ' is the state to go back to.
        If mlabel_undo_stack.Count > 1 Then
            Try
                Dim b As Byte()
                'Pop
                If mlabel_undo_stack.Count > 1 Then b = mlabel_undo_stack.Pop
                b = mlabel_undo_stack.Peek

                Dim lab As clsLabel
                Using ms2 As New MemoryStream(b)
                    Using ms As New MemoryStream()
                        Using zipStream As New Compression.GZipStream(ms2, Compression.CompressionMode.Decompress)
                            ' Decompresses in 32 KB chunks until Read returns 0, then rewinds the
                            ' buffer so the deserializer reads from the start.
                            Dim bytes() As Byte = New Byte(32767) {}
                            Dim rSize As Integer
                            Do
                                rSize = zipStream.Read(bytes, 0, bytes.Length)
                                If rSize <= 0 Then
                                    Exit Do
                                Else
                                    ms.Write(bytes, 0, rSize)
                                End If
                            Loop
                            ms.Seek(0, SeekOrigin.Begin)
                            Dim Serializerx As XmlSerializer = _
                                New XmlSerializer(GetType(clsLabel))
                            lab = CType(Serializerx.Deserialize(ms), clsLabel)
                        End Using
                    End Using
                End Using
                ' The old faces are disposed only after the snapshot has been deserialized.
                If mlabel_face Is Nothing = False Then
                    For Each face As clsLabelFace In mlabel_face
                        face.Dispose()
                    Next
                    mlabel_face = Nothing
                End If
                ' Unlike LoadAll, the file name is left as it is, so a later SaveAll still writes
                ' to the same path.
                mlabel_info = lab.LabelInfo
                mlabel_face = lab.LabelFaces
                mprinter_info = lab.PrinterInfo
                'マスター表エラーチェックしない
                MasterTableUpdate = False
                'サイズ決定
                Call FaceUpdate()

                ' This is the same selection-clearing and field wiring as in LoadAll, so a
                ' restored label behaves like a freshly loaded one.
                For Each face As clsLabelFace In mlabel_face
                    For Each layer As clsLayout In face.Layers
                        'モードを解除しない
                        layer.SelectAll(False)
                        For Each fld As clsLayoutField In layer.Fields
                            fld.ParentLabel = Me
                            'CopyOf（複製）が失われた時に面データから取得する
                            fld.Postprocessing()
                        Next
                    Next
                Next
                MasterTableUpdate = True

                ret = True
            Catch ex As Exception
                Exit Try
            End Try
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Undoできるかどうかを返す(LoadForUndoの準備)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CanUndo() As Boolean
        ' True while LoadForUndo has an earlier state to go back to, meaning more than the single
        ' current entry is on the stack.
        Return mlabel_undo_stack.Count > 1
    End Function

#End Region

#Region "サムネイル"
    ''' <summary>
    ''' Shared by all labels. The same extension builds every thumbnail name and the search patterns
    ''' in ThumbnailFiles.
    ''' </summary>
    Private Shared mthumbnail_ext As String = ".JPG"
    ''' <summary>
    ''' The render resolution for thumbnails. ThumbnailBlock doubles it for narrow blocks.
    ''' </summary>
    Private Shared mthumbnail_dpi As Single = 200


    <XmlIgnore(), Browsable(False)> _
    Public Shared Property ThumbnailEXT() As String
        Get
            Return mthumbnail_ext
        End Get
        Set(ByVal value As String)
            mthumbnail_ext = value
        End Set
    End Property

    <XmlIgnore(), Browsable(False)> _
    Public Shared Property ThumbnailDPI() As Single
        Get
            Return mthumbnail_dpi
        End Get
        Set(ByVal value As Single)
            mthumbnail_dpi = value
        End Set
    End Property


    ''' <summary>
    ''' 全ての面のイメージをhiddenファイルフォルダへ書き出す
    ''' </summary>
    ''' <param name="fn">オリジナルのパターンファイル名</param>
    ''' <returns>サムネイルファイル名</returns>
    ''' <remarks>
    ''' サムネイルは*.JPG
    ''' パターンのフォルダに_Luna_Optionを作成して保存する
    ''' サムネイルが複数面の場合、_Luna_Optionに保存されているパターンの面情報が一致しなければ意味がなくなるため、
    ''' ファイル名の変更はNG
    ''' ・同じフォルダにある*.JPGファイルの更新日付をパターンファイルと同じにしておく
    ''' ・*.JPGフォルダを検索して一覧を取得時、見つけた更新日付とパターンファイルと異なっていればリロード
    ''' </remarks>
    Public Function Thumbnail(ByVal fn As String) As Boolean
        Dim ret As Boolean = False
        ' Only file names that clsFileName.IsCompressType treats as compressed patterns get
        ' thumbnails. Other names return False at once.
        If clsFileName.IsCompressType(clsFileName.enFileType.Pattern, fn) = False Then Return ret

        ' If the file's time cannot be read, the current time is used for the thumbnails.
        Dim fdt As DateTime = Now
        Try
            Dim fi As New IO.FileInfo(fn)
            fdt = fi.LastWriteTime
        Catch ex As Exception
            Exit Try
        End Try
        Try
            Dim dir As String = Path.Combine(clsFileName.GetDirectoryName(fn, ""), "_Luna_Option")
            ' CreateDirectory does nothing when the folder already exists. The hidden attribute is
            ' reapplied on every call.
            IO.Directory.CreateDirectory(dir)
            IO.File.SetAttributes(dir, IO.FileAttributes.Hidden)
            Dim th As String = Path.Combine(dir, clsFileName.GetFileNameWithoutExtension(fn, ""))
            Try
                Dim di As New IO.DirectoryInfo(dir)
                ' Older face images for this pattern, named <name>_??<ext>, are deleted first, so
                ' images of faces that no longer exist do not linger.
                For Each t As IO.FileInfo In di.GetFiles(clsFileName.GetFileNameWithoutExtension(fn, "") & "_??" & mthumbnail_ext)
                    IO.File.Delete(t.FullName)
                Next
            Catch ex As Exception
                Exit Try
            End Try
            Using ctl As New ctlLayout()
                With ctl
                    ' Renders from a BinaryFormatter copy with message boxes turned off, so the
                    ' control never changes the live label.
                    .Label = Me.Duplicate()
                    .Label.ErrorMessageEnable = False

                    For face As Integer = 0 To .Label.LabelFaceCount - 1
                        ' The face number is formatted with "_00". For example, face 3 of pattern
                        ' "tag" becomes "tag_03.JPG". Faces 0 to 99 match the "_??" pattern used
                        ' when deleting and listing.
                        Dim fi As String = th & face.ToString("_00") & mthumbnail_ext
                        IO.File.Delete(fi)
                        .ActiveFaceIndex = face
                        .LayoutAutosize = False
                        .LayoutDPICommon = mthumbnail_dpi
                        .LayoutThumbnail(fi)
                        Try
                            Dim fio As New IO.FileInfo(fi)
                            ' Each image gets the pattern file's write time. A failure to set it
                            ' is ignored.
                            fio.LastWriteTime = fdt
                        Catch ex As Exception
                        End Try
                    Next
                End With
            End Using
            ' True once every face has been rendered, even if setting a timestamp failed.
            ret = True
        Catch ex As Exception
            Exit Try
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' ブロックのイメージをhiddenファイルフォルダへ書き出す
    ''' </summary>
    ''' <param name="fn">オリジナルのブロックファイル名</param>
    ''' <param name="block">ブロック</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ThumbnailBlock(ByVal fn As String, ByVal block As clsLayout.clsLayoutBlock) As Boolean
        Dim ret As Boolean = False
        ' Only file names that IsCompressType treats as compressed blocks get a thumbnail.
        If clsFileName.IsCompressType(clsFileName.enFileType.Block, fn) = False Then Return ret

        Dim fdt As DateTime = Now
        Try
            Dim fi As New IO.FileInfo(fn)
            fdt = fi.LastWriteTime
        Catch ex As Exception
            Exit Try
        End Try
        Try
            Dim dir As String = Path.Combine(clsFileName.GetDirectoryName(fn, ""), "_Luna_Option")
            IO.Directory.CreateDirectory(dir)
            IO.File.SetAttributes(dir, IO.FileAttributes.Hidden)
            ' A block has a single image, named after the block file with no face suffix.
            Dim th As String = Path.Combine(dir, clsFileName.GetFileNameWithoutExtension(fn, "") & mthumbnail_ext)
            Try
                IO.File.Delete(th)
            Catch ex As Exception
                Exit Try
            End Try
            Using ctl As New ctlLayout()
                With ctl
                    'Dpi
                    Dim d As Single = mthumbnail_dpi
                    ' Blocks narrower than 40 mm are rendered at twice the DPI. With the default
                    ' that is 400 instead of 200.
                    If block.Size.Width < 40 Then d *= 2
                    ' A throwaway one-face label sized to the block, using this label's background
                    ' colour. The block's field list is handed to its Layout layer as the same
                    ' list object, not a copy.
                    .Label = New clsLabel(block.Size, Me.LabelInfo.BackColor, 1)
                    .Label.ErrorMessageEnable = False
                    .Label(0)(clsLabel.enLayer.Layout).Fields = block.Fields
                    .ActiveFaceIndex = 0
                    .LayoutAutosize = False
                    .LayoutDPICommon = d
                    .LayoutThumbnail(th)
                    Try
                        Dim fio As New IO.FileInfo(th)
                        fio.LastWriteTime = fdt
                    Catch ex As Exception
                    End Try
                End With
            End Using
            ret = True
        Catch ex As Exception
            Exit Try
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' サムネイル一覧を取得
    ''' </summary>
    ''' <param name="fn">オリジナルのパターンファイル名</param>
    ''' <returns>サムネイルファイル配列</returns>
    ''' <remarks></remarks>
    Public Shared Function ThumbnailFiles(ByVal fn As String) As String()
        Dim ret() As String = Nothing
        ' Returns Nothing for names that are not compressed patterns.
        If clsFileName.IsCompressType(clsFileName.enFileType.Pattern, fn) = False Then Return ret

        Try
            Dim dir As String = Path.Combine(clsFileName.GetDirectoryName(fn, ""), "_Luna_Option")
            Dim th As String = Path.Combine(dir, clsFileName.GetFileNameWithoutExtension(fn, ""))
            Try
                Dim di As New IO.DirectoryInfo(dir)
                ' A missing folder makes GetFiles throw, and the result stays Nothing. A folder
                ' with no matches gives a zero-length array, because ReDim to -1 makes an empty
                ' array. Files come back in the order GetFiles returns them.
                Dim t As IO.FileInfo() = di.GetFiles(clsFileName.GetFileNameWithoutExtension(fn, "") & "_??" & mthumbnail_ext)
                ReDim ret(t.Length - 1)
                For i As Integer = 0 To t.Length - 1
                    ret(i) = t(i).FullName
                Next
            Catch ex As Exception
                Exit Try
            End Try
        Catch ex As Exception
            Exit Try
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' サムネイル一覧を取得
    ''' </summary>
    ''' <param name="fn">オリジナルのパターンファイル名</param>
    ''' <returns>サムネイルファイル名</returns>
    ''' <remarks></remarks>
    Public Shared Function ThumbnailBlockFile(ByVal fn As String) As String
        ' Only builds the expected path. It neither checks that the file exists nor checks the
        ' file type.
        Dim dir As String = Path.Combine(clsFileName.GetDirectoryName(fn, ""), "_Luna_Option")
        Return Path.Combine(dir, clsFileName.GetFileNameWithoutExtension(fn, "") & mthumbnail_ext)
    End Function

#End Region

#Region "フィールドオブジェクトのコンバーター"

    ''' <summary>
    ''' Converts between an integer face index and a face name for the property grid. With a
    ''' no-select entry first, mbase is 1, so -1 maps to that entry and face n maps to list position
    ''' n+1.
    ''' </summary>
    Public Class clsFaceSelectConverter
        Inherits Int32Converter

        Private mfaces As String() = Nothing
        Private mbase As Integer = 0
        ''' <summary>
        ''' Set only by the subclass constructor. When it stays Nothing, mbase is 0 and there is no
        ''' no-select entry.
        ''' </summary>
        Protected Friend mno_select As String = Nothing    '未設定文字列(このオブジェクトの値がゼロになる)

        Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            End If
            Return MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then
                ' The names are rebuilt on every conversion, so renamed or added faces show up at
                ' once.
                If setup_face(context) Then
                    Dim i As Integer = Array.IndexOf(mfaces, CType(value, String))
                    ' Example with names {"選択無し", "第1面", "第2面"}: "第2面" gives 2-1 = 1, and an
                    ' unknown string gives -1. Without a no-select entry, an unknown string gives
                    ' 0, the first face.
                    Return If(i < 0, 0 - mbase, i - mbase)
                End If
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal t As System.Type) As Boolean
            If t Is GetType(String) Then
                Return True
            End If
            Return MyBase.CanConvertTo(context, t)
        End Function

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            If TypeOf value Is Integer AndAlso destinationType Is GetType(String) Then
                If setup_face(context) Then
                    Dim i As Integer = CType(value, Integer)
                    ' Values outside the list turn into the no-select text. For the base class
                    ' that text is Nothing.
                    If i + mbase >= 0 AndAlso i + mbase < mfaces.Length Then
                        Return mfaces(i + mbase)
                    End If
                    Return mno_select
                End If
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function


        '
        ''' <summary>
        ''' 標準選択肢が存在する
        ''' </summary>
        ''' <param name="context"></param>
        ''' <returns>true</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            ' Standard values are offered only when the edited object is one of the three
            ' recognised types and names were found.
            Return setup_face(context)
        End Function

        '
        ''' <summary>
        ''' 標準選択肢内容、未設定とすべての面の名前
        ''' </summary>
        ''' <param name="context"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            ' Returns the names from the last setup_face call. It relies on
            ' GetStandardValuesSupported having run first with the same context.
            Return New TypeConverter.StandardValuesCollection(mfaces)
        End Function

        '
        ''' <summary>
        ''' 標準選択肢に複合しない値の入力も受け付ける
        ''' </summary>
        ''' <param name="context"></param>
        ''' <returns>false</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            ' False lets typed text that matches no name pass through ConvertFrom. There it
            ' becomes the no-select or first-face value.
            Return False
        End Function

        Private Function setup_face(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            ' The face names come from the label behind a printer info object, behind a han sheet
            ' info object, or from a label edited directly. A printer info or han sheet info whose
            ' Label is Nothing keeps the previous names.
            If TypeOf context.Instance Is clsPrinterInfo Then
                Dim p As clsPrinterInfo = CType(context.Instance, clsPrinterInfo)
                If p.Label Is Nothing = False Then mfaces = p.Label.LabelFaceNames(mno_select)
            ElseIf TypeOf context.Instance Is clsHanSheet.clsHanSheetInfo Then
                Dim p As clsHanSheet.clsHanSheetInfo = CType(context.Instance, clsHanSheet.clsHanSheetInfo)
                If p.Label Is Nothing = False Then mfaces = p.Label.LabelFaceNames(mno_select)
            ElseIf TypeOf context.Instance Is clsLabel Then
                Dim p As clsLabel = CType(context.Instance, clsLabel)
                mfaces = p.LabelFaceNames(mno_select)
            Else
                Return False
            End If
            If mno_select Is Nothing Then
                mbase = 0
            Else
                mbase = 1
            End If
            ' Succeeds only when some call has produced a name list.
            Return mfaces Is Nothing = False
        End Function
    End Class

    Public Class clsFaceSelectConverterAllowNoSelect
        Inherits clsFaceSelectConverter

        Public Sub New()
            ' The subclass adds a localized no-select entry, which shifts every face index by one
            ' in the list.
            mno_select = clsMessage.Text("選択無し")
        End Sub
    End Class

#End Region

#Region "エラーリスト表示フォームをコール"
    Private Class cls_error_list_converter
        Inherits StringConverter

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
            If destinationType Is GetType(String) Then
                ' Values that are not a string list show as "---". A list shows its error count,
                ' or the localized "none" text when empty.
                Dim ret As String = "---"
                If TypeOf value Is List(Of String) Then
                    Dim lst As List(Of String) = CType(value, List(Of String))
                    If lst.Count > 0 Then
                        ret = String.Format(clsMessage.Text("{0}件のエラー"), lst.Count)
                    Else
                        ret = clsMessage.Text("なし")
                    End If
                End If
                Return ret
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

    Public Class cls_error_list
        Inherits UITypeEditor

        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            ' Opens the error form only when the label has errors. The value is returned
            ' unchanged, so the dialog never edits the property.
            Dim lab As clsLabel = CType(context.Instance, clsLabel)
            If lab.ErrorList.Count > 0 Then
                Using f As New frmLabelError
                    With f
                        .Label = lab
                        .ShowDialog()
                    End With
                End Using
            End If
            Return value
        End Function
    End Class
#End Region

#Region "レイアウト基本情報"

    '
    ''' <summary>
    '''ラベル基本サイズ、挿入ファイルのおおよその大きさ情報を保存
    ''' </summary>
    ''' <remarks>プロパティブラウザに表示される 
    ''' </remarks>
    <Serializable()> _
    <TypeConverter(GetType(PropertyDisplayConverter))> _
    <DefaultProperty("Width")> _
    Partial Public Class clsLabelInfo

        Private mversion As String
        Private msize As SizeF
        Private mcomment As String
        Private mlock As Boolean
        Private mback_color As Color
        Private mculture As CultureInfo
        Private mtax_type As enTaxType

        Private mscript_language As enScriptLanguage
        Private mscript_code As String
        Private mscript_error As String

        ''' <summary>
        ''' May be Nothing. Every numbering method in clsLabel checks for that before looping.
        ''' </summary>
        Private mnubering() As clsLayoutNumbering
        '
        Private Const CATEGORY_BASIC As String = "A.基本"
        ''' <summary>
        ''' The letter prefixes keep the property grid's alphabetical category sort in the intended
        ''' order.
        ''' </summary>
        Private Const CATEGORY_SCRIPT As String = "B.スクリプト"
        Private Const CATEGORY_NUMBERING As String = "C.ナンバリング"
        Private Const CATEGORY_FOLD As String = "D.２つ折り"

        ''' <summary>
        ''' Size starts as an empty SizeF and TextRenderingDPI as 0. The constructor of clsLabel
        ''' that takes a size fills in the size.
        ''' </summary>
        Public Sub New()
            mcomment = ""
            mback_color = Color.White
            mculture = CultureInfo.CurrentCulture
            mscript_language = enScriptLanguage.VBScript
            mscript_code = ""
            mscript_error = ""
        End Sub

        <Category(CATEGORY_BASIC), Browsable(False)> _
        Public Property Size() As SizeF
            Get
                Return msize
            End Get
            Set(ByVal Value As SizeF)
                msize = Value
            End Set
        End Property

        <XmlIgnore(), Category(CATEGORY_BASIC), PropertyDisplayName("サイズ横(mm)"), Description("パターンの横サイズ(mm)")> _
        Public Property Width() As Single
            Get
                ' Rounded to one decimal for display only; the setter stores the raw value. For
                ' example, a stored 25.46 shows as 25.5, and the XML keeps the full Size.
                Return CType(Math.Round(msize.Width, 1), Single)
            End Get
            Set(ByVal Value As Single)
                msize.Width = Value
            End Set
        End Property
        <PropertyDisplayName("サイズ縦(mm)"), Category(CATEGORY_BASIC), XmlIgnore(), Description("パターンの縦サイズ(mm)")> _
        Public Property Height() As Single
            Get
                Return CType(Math.Round(msize.Height, 1), Single)
            End Get
            Set(ByVal Value As Single)
                msize.Height = Value
            End Set
        End Property

        '
        ''' <summary>
        ''' ラベルの背景色RGB
        ''' </summary>
        ''' <remarks></remarks>
        <Category(CATEGORY_BASIC), DefaultValue(GetType(Color), "White"), Description("パターンの背景色"), PropertyDisplayName("背景色")> _
        <XmlIgnore()> _
        Public Property BackColor() As Color
            Get
                Return mback_color
            End Get
            Set(ByVal Value As Color)
                mback_color = Value
            End Set
        End Property

        '
        ''' <summary>
        ''' ラベルの背景色RGB名をシリアライズ
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Browsable(False)> _
        Public Property BackColorName() As String
            Get
                ' Color.Name gives the known colour name, or a hex ARGB string for custom colours.
                ' The setter parses it back through modMisc.ColorFromNameEx.
                Return mback_color.Name
            End Get
            Set(ByVal Value As String)
                mback_color = modMisc.ColorFromNameEx(Value)
            End Set
        End Property

        ''' <summary>
        ''' ラベルの国
        ''' </summary>
        ''' <remarks>国によっては印字方向が逆</remarks>
        <Category(CATEGORY_BASIC), Description("国"), PropertyDisplayName("言語")> _
        <XmlIgnore()> _
        Public Property Culture() As CultureInfo
            Get
                Return mculture
            End Get
            Set(ByVal Value As CultureInfo)
                mculture = Value
            End Set
        End Property

        '
        ''' <summary>
        ''' 国情報シリアライズ
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Browsable(False), Description("シリアライズ用の国情報")> _
        Public Property LabelCultureAsInteger() As Integer
            Get
                ' The culture is stored as its LCID. An LCID that CultureInfo rejects is ignored
                ' and the previous culture is kept.
                Return mculture.LCID
            End Get
            Set(ByVal Value As Integer)
                Try
                    mculture = New CultureInfo(Value)
                Catch ex As Exception
                    Exit Try
                End Try
            End Set
        End Property


        ''' <summary>
        ''' 内税の計算方法
        ''' </summary>
        ''' <remarks></remarks>
        <PropertyDisplayName("税率計算"), Category(CATEGORY_BASIC), DefaultValue(GetType(enTaxType), "環境設定"), Description("税率計算の方法")> _
        Public Property TaxType() As enTaxType
            Get
                Return mtax_type
            End Get
            Set(ByVal Value As enTaxType)
                mtax_type = Value
            End Set
        End Property

        ''' <summary>
        ''' ラベルの注釈文字列
        ''' </summary>
        ''' <remarks></remarks>
        <Category(CATEGORY_BASIC), Description("パターンの注釈"), PropertyDisplayName("注釈"), DefaultValue(GetType(String), "")> _
        Public Property Comment() As String
            Get
                Return mcomment
            End Get
            Set(ByVal Value As String)
                mcomment = Value
            End Set
        End Property

        '
        ''' <summary>
        ''' ラベルのロック状態
        ''' </summary>
        ''' <remarks></remarks>
        <Category(CATEGORY_BASIC), Description("パターン全体のロック状態"), TypeConverter(GetType(clsBooleanTextConverter))> _
        <BooleanText("ロック", "解除"), DefaultValue(GetType(Boolean), "False"), PropertyDisplayName("ロック状態")> _
        Public Property LockFlag() As Boolean
            Get
                Return mlock
            End Get
            Set(ByVal Value As Boolean)
                mlock = Value
            End Set
        End Property

        ''' <summary>
        ''' オブジェクトの配置と計算で使用する解像度
        ''' </summary>
        ''' <value>印刷ターゲットの解像度(DPI/インチあたりの密度)</value>
        ''' <returns>解像度(DPI)</returns>
        ''' <remarks>
        ''' <para>0,100,600DPIなどの特異な値の場合、小規模な誤差の集積、積展開、倍率展開などで変な計算をする場合があるので、200DPI以上の数値を推奨</para>
        ''' </remarks>
        <DefaultValue(GetType(Single), "0")> _
            <Description("文字配置の計算で使用する解像度(DPI),200～")> _
            <PropertyDisplayName("文字配置解像度")> _
            <Category(CATEGORY_BASIC)> _
            Public Property TextRenderingDPI() As Single

        '
        ''' <summary>
        ''' スクリプトを使用するかどうか
        ''' </summary>
        ''' <remarks>列挙型変数の値によりスクリプトを実行する場合と、しない場合がある
        ''' </remarks>
        <Category(CATEGORY_SCRIPT), PropertyDisplayName("言語"), DefaultValue(GetType(enScriptLanguage), "VBScript"), Description("スクリプトで使用する言語")> _
        Public Property ScriptLanguage() As enScriptLanguage
            Get
                Return mscript_language
            End Get
            Set(ByVal Value As enScriptLanguage)
                mscript_language = Value
            End Set
        End Property

        '
        ''' <summary>
        ''' シリアライズスクリプト文字列
        ''' </summary>
        ''' <remarks>文字列連結(&コードの展開もする)
        ''' $番号( ScriptArgument )で引数を使用できる
        ''' </remarks>
        <Editor(GetType(clsScriptEditor), GetType(UITypeEditor))> _
        <Category(CATEGORY_SCRIPT), DefaultValue(GetType(String), ""), Description("スクリプト本体")> _
        <PropertyDisplayName("コード")> _
        Public Property ScriptCode() As String
            Get
                Return mscript_code
            End Get
            Set(ByVal Value As String)
                mscript_code = Value
            End Set
        End Property

        '
        ''' <summary>
        ''' スクリプトエンジン実行エラー
        ''' </summary>
        ''' <remarks></remarks>
        <XmlIgnore(), Category(CATEGORY_SCRIPT), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False), Description("スクリプトのエラーメッセージ")> _
        <PropertyDisplayName("エラー")> _
        Public Property ScriptError() As String
            Get
                Return mscript_error
            End Get
            Set(ByVal Value As String)
                mscript_error = Value
            End Set
        End Property
        '
        ''' <summary>
        ''' ナンバリング宣言
        ''' </summary>
        ''' <remarks>このパターンで使用する変数名と初期値などの定義をする
        ''' パターン前面に適用する</remarks>
        <Category(CATEGORY_NUMBERING), PropertyDisplayName("定義"), Description("ナンバリング変数の設定")> _
        <TypeConverter(GetType(cls_numbering_converter))> _
        Public Property Numbering() As clsLayoutNumbering()
            Get
                Return mnubering
            End Get
            Set(ByVal Value As clsLayoutNumbering())
                mnubering = Value
            End Set
        End Property

        ''' <summary>
        ''' 二つ折りラベルの場合のマージン余白
        ''' </summary>
        ''' <remarks></remarks>
        <DefaultValue(GetType(Single), "0")> _
        <PropertyDisplayName("縫い代")> _
        <Description("上下の空白 長さ(mm)")> _
        <Category(CATEGORY_FOLD)> _
        Public Property FoldMargineSeam() As Single

        ''' <summary>
        ''' 二つ折りラベルの場合の中央余白
        ''' </summary>
        ''' <remarks></remarks>
        <DefaultValue(GetType(Single), "0")> _
        <PropertyDisplayName("折り代")> _
        <Description("中央部の空白 長さ(mm)")> _
        <Category(CATEGORY_FOLD)> _
        Public Property FoldMargineCenter() As Single


        '
        Private Class cls_numbering_converter
            Inherits ArrayConverter

            ''' <summary>
            ''' Shows the number of numbering definitions, or the "not set" text when the array is
            ''' Nothing.
            ''' </summary>
            Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
                If destinationType Is GetType(String) Then
                    If TypeOf value Is clsLayoutNumbering() Then
                        Return String.Format(clsMessage.Text("設定 {0} 件"), CType(value, clsLayoutNumbering()).Length)
                    Else
                        Return clsMessage.Text("未設定")
                    End If
                End If
                Return MyBase.ConvertTo(context, culture, value, destinationType)
            End Function
        End Class

    End Class
#End Region

#Region "レイアウト面情報"
    ''' <summary>
    ''' レイアウト面の情報
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    <TypeConverter(GetType(PropertyDisplayConverter))> _
    <DefaultProperty("Width")> _
    Partial Public Class clsLabelFace
        Implements IDisposable

        ''' <summary>
        ''' Not serialized. FaceUpdate rewrites it through IndexShow with the face's list position.
        ''' </summary>
        Private mindex As Integer
        Private mname As String
        Private mcomment As String
        Private mlock As Boolean
        Private msize As SizeF
        Private mfore_color As Color
        Private mback_color As Color
        Private mhead_adjust As Single
        Private mxpos_adjust As Single          '副走査(ヘッドに垂直)方向の調整
        Private moffset As PointF
        Private mdirection As Integer
        Private mangle As Single
        Private mprt_strobe As Integer
        Private mprt_latch As Integer
        Private mprt_tagtype As Integer
        Private mprt_tageject As Integer
        Private mhead_energy As Integer
        Private mhead_history As Integer
        Private mhead_test As Integer
        Private mhead_updown As Boolean
        Private mmark_pos As PointF
        Private mmark_h As Integer
        Private mmark_v As Integer
        Private mseparete_white As Integer
        Private mculture As CultureInfo '面ごとの言語を可能とする
        Private mcontrol_setting As ctlLayout.ctlLayoutInfo 'シリアライズとして参照を保存
        Private mscript_function As String          '面ごとに呼び出すスクリプトの関数名
        Private mlayer As List(Of clsLayout)

        ''' <summary>
        ''' Creates no layers. Faces read from XML get their Layers list from the file, and any
        ''' missing layers are added later by Item.
        ''' </summary>
        Public Sub New()
            mlayer = New List(Of clsLayout)
            mname = ""
            mcomment = ""
            mscript_function = ""
            mfore_color = Color.Black
            mback_color = Color.White
            mculture = CultureInfo.CurrentCulture
        End Sub

        Public Sub New(ByVal siz As SizeF, ByVal bak As Color)
            Me.New()
            msize = siz
            ' Asking for Layout4 creates every layer from index 0 to 7. The background colour is
            ' set afterwards so that it reaches all of them.
            auto_add_layer(enLayer.Layout4)
            BackColor = bak
        End Sub

#Region "破棄"
        '
        ''' <summary>
        ''' 明示的に破棄
        ''' </summary>
        ''' <param name="disposing"></param>
        ''' <remarks></remarks>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Me.disposedValue = False Then
                If disposing Then
                    ' Each layer is disposed and the list dropped. A later BackColor set or Item
                    ' access on this face would then fail.
                    For Each lay As clsLayout In mlayer
                        lay.Dispose()
                    Next
                    mlayer = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Visual Basic によって追加されたコード
        ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。

        Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

        '
        ''' <summary>
        ''' 明示的に破棄
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#End Region

        ''' <summary>
        ''' シリアライズしないもの
        ''' </summary>
        ''' <value>Get=設定されたインデックスを返す</value>
        ''' <returns>Get=レイアウト面のインデックス</returns>
        ''' <remarks>面インデックスはコレクションに依存する。
        ''' 最初の面のインデックス=0。面の移動で変動する</remarks>
        <XmlIgnore(), [ReadOnly](True), Description("面のインデックス (0～)"), PropertyDisplayName("インデックス"), Category("レイアウト面")> _
        Public Property IndexShow() As Integer
            Get
                Return mindex
            End Get
            Set(ByVal Value As Integer)
                mindex = Value
            End Set
        End Property

        '
        ''' <summary>
        ''' レイアウト面の名称,Nameプロパティ
        ''' </summary>
        ''' <remarks></remarks>
        <PropertyDisplayName("名称"), Category("レイアウト面"), Description("名称")> _
        Public Property Name() As String
            Get
                Return mname
            End Get
            Set(ByVal Value As String)
                mname = Value
            End Set
        End Property

        '
        ''' <summary>
        ''' レイアウト面の注釈
        ''' </summary>
        ''' <remarks></remarks>
        <PropertyDisplayName("注釈"), Description("面の注釈"), Category("レイアウト面")> _
        Public Property Comment() As String
            Get
                Return mcomment
            End Get
            Set(ByVal Value As String)
                mcomment = Value
            End Set
        End Property

        ''' <summary>
        ''' レイアウトのロック状態
        ''' </summary>
        ''' <remarks></remarks>
        <Description("面のロック状態"), BooleanText("ロック", "解除"), Category("レイアウト面"), PropertyDisplayName("ロック状態")> _
            <Browsable(False), TypeConverter(GetType(clsBooleanTextConverter))> _
        Public Property LockFlag() As Boolean
            Get
                Return mlock
            End Get
            Set(ByVal Value As Boolean)
                mlock = Value
            End Set
        End Property


        '
        ''' <summary>
        ''' レイアウト面のサイズ
        ''' </summary>
        ''' <remarks></remarks>
        <Description("サイズ(mm)"), Browsable(False), Category("レイアウト面")> _
        Public Property Size() As SizeF
            Get
                Return msize
            End Get
            Set(ByVal Value As SizeF)
                msize = Value
            End Set
        End Property

        '
        ''' <summary>
        ''' 面の横サイズ
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>シリアライズ不可</remarks>
        <Category("レイアウト面"), Description("この面の横サイズ(mm)"), XmlIgnore(), PropertyDisplayName("サイズ横(mm)")> _
        Public Property Width() As Single
            Get
                Return CType(Math.Round(msize.Width, 1), Single)
            End Get
            Set(ByVal Value As Single)
                msize.Width = Value
            End Set
        End Property

        '
        ''' <summary>
        ''' 面の縦サイズ
        ''' </summary>
        ''' <remarks>シリアライズ不可</remarks>
        <Description("この面の縦サイズ(mm)"), PropertyDisplayName("サイズ縦(mm)"), Category("レイアウト面"), XmlIgnore()> _
        Public Property Height() As Single
            Get
                Return CType(Math.Round(msize.Height, 1), Single)
            End Get
            Set(ByVal Value As Single)
                msize.Height = Value
            End Set
        End Property

        '
        ''' <summary>
        ''' レイアウト面の前景色
        ''' </summary>
        ''' <remarks></remarks>
        <Description("表示、印刷色"), XmlIgnore(), PropertyDisplayName("前景色"), Category("レイアウト面")> _
        Public Property ForeColor() As Color
            Get
                Return mfore_color
            End Get
            Set(ByVal Value As Color)
                mfore_color = Value
            End Set
        End Property

        '
        ''' <summary>
        ''' レイアウト面の背景色
        ''' </summary>
        ''' <remarks></remarks>
        <PropertyDisplayName("背景色"), Description("背景色"), Category("レイアウト面"), XmlIgnore()> _
        Public Property BackColor() As Color
            Get
                Return mback_color
            End Get
            Set(ByVal Value As Color)
                ' The colour is pushed to every existing layer. Layers added later by
                ' auto_add_layer get clsLayout's own default instead.
                mback_color = Value
                Dim la As clsLayout
                For Each la In mlayer
                    la.BackColor = Value
                Next
            End Set
        End Property

        ''' <summary>
        ''' 前景色RGB名
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Browsable(False)> _
        Public Property ForeColorName() As String
            Get
                Return mfore_color.Name
            End Get
            Set(ByVal Value As String)
                mfore_color = modMisc.ColorFromNameEx(Value)
            End Set
        End Property

        ''' <summary>
        ''' 背景色RGB名
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Browsable(False)> _
        Public Property BackColorName() As String
            Get
                Return mback_color.Name
            End Get
            Set(ByVal Value As String)
                mback_color = modMisc.ColorFromNameEx(Value)
            End Set
        End Property

        ''' <summary>
        ''' 縁取り面の表示
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Description("この面の縁取りモードを選択")> _
        <PropertyDisplayName("縁取り面指定")> _
        <Category("レイアウト面")> _
        Public Property OutlineMode() As enOutlineMode

        ''' <summary>
        ''' 縁取り色
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Category("レイアウト面")> _
        <PropertyDisplayName("縁取り色")> _
        <Description("フィールドの縁取り部分の色を指定")> _
        <XmlIgnore()> _
        Public Property OutlineColor() As Color

        ''' <summary>
        ''' 縁取り幅
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>縁取りした文字の太さ</remarks>
        <Category("レイアウト面")> _
        <PropertyDisplayName("縁取り幅(mm)")> _
        <Description("フィールドの縁取り幅を指定(mm)")> _
        Public Property OutlineBold() As Single

        ''' <summary>
        ''' 縁取り色、シリアライズ
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Category("内部"), Browsable(False), Description("フィールド縁取り色(名前) シリアライズ用なので非表示")> _
        Public Property OutlineColorName() As String
            Get
                ' OutlineColor is an XmlIgnore auto-property. This name string is what carries it
                ' through XML.
                Return OutlineColor.Name
            End Get
            Set(ByVal value As String)
                OutlineColor = ColorFromNameEx(value)
            End Set
        End Property


        '
        ''' <summary>
        ''' レイアウト面の言語
        ''' </summary>
        ''' <remarks></remarks>
        <Description("国"), Category("レイアウト面"), PropertyDisplayName("言語")> _
        <XmlIgnore()> _
        Public Property Culture() As CultureInfo
            Get
                Return mculture
            End Get
            Set(ByVal Value As CultureInfo)
                mculture = Value
            End Set
        End Property


        ''' <summary>
        ''' 国情報シリアライズ
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Browsable(False), Description("シリアライズ用の国情報")> _
        Public Property LabelCultureAsInteger() As Integer
            Get
                ' As in clsLabelInfo, an invalid LCID from the file is ignored and the current
                ' culture stays.
                Return mculture.LCID
            End Get
            Set(ByVal Value As Integer)
                Try
                    mculture = New CultureInfo(Value)
                Catch ex As Exception
                    Exit Try
                End Try
            End Set
        End Property

        ''' <summary>
        ''' レイアウト面のレイアウトコントロール状態
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' <value></value>
        <Browsable(False), Description("レイアウト表示コントロールの設定(保存用)")> _
        Public Property LayoutSetting() As ctlLayout.ctlLayoutInfo
            Get
                Return mcontrol_setting
            End Get
            Set(ByVal Value As ctlLayout.ctlLayoutInfo)
                mcontrol_setting = Value
            End Set
        End Property

        ''' <summary>
        ''' スクリプト関数名
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>面ごとに呼び出すスクリプトの関数名を指定</remarks>
        <Description("面ごとに呼び出すスクリプトの関数名"), PropertyDisplayName("関数名"), Category("レイアウト面")> _
        Public Property ScriptFunction() As String
            Get
                Return mscript_function
            End Get
            Set(ByVal Value As String)
                mscript_function = Value
            End Set
        End Property

#Region "レイヤー"

        ''' <summary>
        ''' レイヤーの配列
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Browsable(False)> _
        <XmlArrayItem(GetType(clsLayout))> _
        Public Property Layers() As List(Of clsLayout)
            Get
                Return mlayer
            End Get
            Set(ByVal value As List(Of clsLayout))
                mlayer = value
            End Set
        End Property

        ''' <summary>
        ''' レイヤーのオブジェクトプロパティ
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks><para>レイヤーコレクションの特定の要素を操作するプロパティ</para></remarks>
        <Browsable(False), XmlIgnore()> _
        Default Public Property Item(ByVal layer As clsLabel.enLayer) As clsLayout
            Get
                ' Missing layers are appended before indexing, so an enLayer value works as a list
                ' index even for faces loaded with fewer layers. NoSelect (-1) adds nothing, and
                ' indexing with it throws.
                auto_add_layer(layer)
                Return mlayer(layer)
            End Get
            Set(ByVal value As clsLayout)
                auto_add_layer(layer)
                mlayer(layer) = value
            End Set
        End Property

        '
        Private Sub auto_add_layer(ByVal layer As clsLabel.enLayer)
            ' Runs only when the requested layer is past the end. It then appends every missing
            ' value after the last existing index, not just the requested one. Example: with 5
            ' layers (0-4), asking for Layout3 adds 5, 6 and 7.
            If layer >= mlayer.Count Then
                Dim laylast As Integer = mlayer.Count - 1
                ' GetNames lists the members in order of their values, with NoSelect's -1 sorting
                ' last as an unsigned value. Appending in that order keeps each layer's list
                ' position equal to its enum value.
                For Each s As String In [Enum].GetNames(GetType(clsLabel.enLayer))
                    Dim l As clsLabel.enLayer = CType([Enum].Parse(GetType(clsLabel.enLayer), s), clsLabel.enLayer)
                    'NoSelect以外で不足しているもの
                    If l <> enLayer.NoSelect AndAlso l > laylast Then
                        mlayer.Add(New clsLayout(l))
                    End If
                Next
            End If
        End Sub

#End Region

        ''' <summary>
        ''' 縁取りモード
        ''' </summary>
        ''' <remarks></remarks>
        <TypeConverter(GetType(EnumDisplayNameConverter))> _
        Public Enum enOutlineMode
            ''' <summary>
            ''' Selects how a face takes part in outlining; each value has a localized display name.
            ''' </summary>
            <EnumDisplayName("なし")> _
            No = 0
            <EnumDisplayName("本体")> _
            Body = 1
            <EnumDisplayName("縁取り")> _
            Outline = 2
        End Enum

    End Class
#End Region

#Region "列挙子"
    '
    ''' <summary>
    ''' スクリプトを採用するかどうか
    ''' </summary>
    ''' <remarks></remarks>
    <TypeConverter(GetType(EnumDisplayNameConverter))> _
    Public Enum enScriptLanguage
        ''' <summary>
        ''' ScriptLanguage in clsLabelInfo defaults to VBScript. NoScript is the value that turns
        ''' scripting off.
        ''' </summary>
        <EnumDisplayName("なし")> _
        NoScript = 0
        <EnumDisplayName("VBScript")> _
        VBScript = 1
        <EnumDisplayName("JScript")> _
        JScript = 2
    End Enum

    '
    ''' <summary>
    ''' 消費税の内税計算を選択
    ''' </summary>
    ''' <remarks></remarks>
    <TypeConverter(GetType(EnumDisplayNameConverter))> _
    Public Enum enTaxType
        ''' <summary>
        ''' Environ defers the rounding choice to the environment settings; the other three pick the
        ''' rounding directly.
        ''' </summary>
        <EnumDisplayName("環境設定")> _
        Environ = 0
        <EnumDisplayName("切り捨て")> _
        Cutoff = 1
        <EnumDisplayName("切り上げ")> _
        Roundup = 2
        <EnumDisplayName("四捨五入")> _
        Round = 3
    End Enum

    ''' <summary>
    ''' レイヤー
    ''' </summary>
    ''' <remarks></remarks>
    <TypeConverter(GetType(EnumDisplayNameConverter))> _
    Public Enum enLayer
        ''' <summary>
        ''' Values 0 to 7 are also positions in each face's Layers list. FieldSearchByImportName
        ''' walks them from BackGroundImage through Layout4.
        ''' </summary>
        <EnumDisplayName("背景画像")> _
        BackGroundImage = 0
        <EnumDisplayName("背景マスク")> _
        BackGroundMask = 1
        <EnumDisplayName("グリッド")> _
        Grid = 2
        <EnumDisplayName("ガイドライン")> _
        Guide = 3
        <EnumDisplayName("レイアウト1")> _
        Layout = 4
        <EnumDisplayName("レイアウト2")> _
        Layout2 = 5
        <EnumDisplayName("レイアウト3")> _
        Layout3 = 6
        <EnumDisplayName("レイアウト4")> _
        Layout4 = 7
        ''' <summary>
        ''' Marks "no layer". It is never added to a face, and auto_add_layer skips it.
        ''' </summary>
        <EnumDisplayName("なし")> _
        NoSelect = -1
    End Enum

#End Region


End Class

End Namespace
