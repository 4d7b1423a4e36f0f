' Stand-in for C1.Win.C1FlexGrid: a small grid control (rows/columns with fixed headers, cell
' data, images and styles, selection, in-place editing, owner drawing, DataTable binding and
' reading Excel sheets through ExcelDataReader).
Imports System.ComponentModel

Namespace C1.Win.C1FlexGrid.Util.BaseControls
    Public Enum BorderStyleEnum
        None
        FixedSingle
        Fixed3D
        Light3D
        XpThemes
    End Enum
End Namespace

Namespace C1.Win.C1FlexGrid
#Region "列挙型"
    Public Enum AllowDraggingEnum
        None
        Columns
        Rows
        Both
    End Enum
    Public Enum AllowResizingEnum
        None
        Columns
        Rows
        Both
    End Enum
    Public Enum AllowSortingEnum
        None
        [Default]
    End Enum
    Public Enum DrawModeEnum
        Normal
        OwnerDraw
    End Enum
    Public Enum DragModeEnum
        Manual
        Automatic
    End Enum
    Public Enum DropModeEnum
        None
        Manual
    End Enum
    <Flags> Public Enum EditFlags
        None = 0
        UseMnemonic = 1
    End Enum
    <Flags> Public Enum ScrollFlags
        None = 0
    End Enum
    Public Enum FocusRectEnum
        None
        Light
        Heavy
    End Enum
    Public Enum HighLightEnum
        Always
        Never
        WithFocus
    End Enum
    Public Enum ShowSortPositionEnum
        None
        Top
        Bottom
    End Enum
    Public Enum ShowThemedHeadersEnum
        None
        Rows
        Columns
        Both
    End Enum
    Public Enum KeyActionEnum
        None
        MoveDown
        MoveAcross
    End Enum
    Public Enum SelectionModeEnum
        [Default]
        Cell
        CellRange
        Row
        RowRange
        Column
        ColumnRange
    End Enum
    Public Enum BorderDirEnum
        Both
        Horizontal
        Vertical
    End Enum
    Public Enum TextAlignEnum
        LeftTop
        LeftCenter
        LeftBottom
        CenterTop
        CenterCenter
        CenterBottom
        RightTop
        RightCenter
        RightBottom
    End Enum
    Public Enum ImageAlignEnum
        LeftTop
        LeftCenter
        LeftBottom
        CenterTop
        CenterCenter
        CenterBottom
        RightTop
        RightCenter
        RightBottom
        Scale
        Stretch
    End Enum
    <Flags> Public Enum ClearFlags
        Content = 1
        Style = 2
        All = 3
    End Enum
    Public Enum FileFlags
        None
    End Enum
    Public Enum AutoSizeFlags
        None
    End Enum
    <Flags> Public Enum DrawCellFlags
        Background = 1
        Border = 2
        Content = 4
        All = 7
    End Enum
    Public Enum HitTestTypeEnum
        None
        Cell
    End Enum
#End Region

#Region "スタイル"
    Public Class CellBorder
        Public Property Direction As BorderDirEnum = BorderDirEnum.Both
        Public Property Width As Integer = 1
        Public Property Color As Color = SystemColors.ControlLight
    End Class

    ' -1 は未設定（下位のスタイルを使う）
    Public Class CellMargins
        Public Property Left As Integer = -1
        Public Property Top As Integer = -1
        Public Property Right As Integer = -1
        Public Property Bottom As Integer = -1
    End Class

    Public Class CellStyle
        Public ReadOnly Property Name As String
        Public Property Font As Font
        Public Property ForeColor As Color = Color.Empty
        Public Property BackColor As Color = Color.Empty
        Public Property TextAlign As TextAlignEnum
            Get
                Return If(malign, TextAlignEnum.LeftCenter)
            End Get
            Set(ByVal value As TextAlignEnum)
                malign = value
            End Set
        End Property
        Friend malign As TextAlignEnum?
        Public ReadOnly Property Border As New CellBorder
        Public ReadOnly Property Margins As New CellMargins
        Friend Sub New(ByVal n As String, ByVal base As CellStyle)
            Name = n
            If base Is Nothing Then Return
            Font = base.Font : ForeColor = base.ForeColor : BackColor = base.BackColor : malign = base.malign
            Border.Direction = base.Border.Direction : Border.Width = base.Border.Width : Border.Color = base.Border.Color
            Margins.Left = base.Margins.Left : Margins.Top = base.Margins.Top
            Margins.Right = base.Margins.Right : Margins.Bottom = base.Margins.Bottom
        End Sub
        ' 上位（先）から順に、設定されている値を取る
        Friend Shared Function Merge(ByVal styles As IEnumerable(Of CellStyle)) As CellStyle
            Dim m As New CellStyle("", Nothing)
            Dim lm, tm, rm, bm As Integer
            lm = -1 : tm = -1 : rm = -1 : bm = -1
            For Each s In styles
                If s Is Nothing Then Continue For
                If m.Font Is Nothing Then m.Font = s.Font
                If m.ForeColor.IsEmpty Then m.ForeColor = s.ForeColor
                If m.BackColor.IsEmpty Then m.BackColor = s.BackColor
                If Not m.malign.HasValue Then m.malign = s.malign
                If lm < 0 Then lm = s.Margins.Left
                If tm < 0 Then tm = s.Margins.Top
                If rm < 0 Then rm = s.Margins.Right
                If bm < 0 Then bm = s.Margins.Bottom
            Next
            m.Margins.Left = Math.Max(lm, 0) : m.Margins.Top = Math.Max(tm, 0)
            m.Margins.Right = Math.Max(rm, 0) : m.Margins.Bottom = Math.Max(bm, 0)
            Return m
        End Function
    End Class

    ''' <summary>
    ''' Only Normal, Fixed and Highlight are created, so Item returns Nothing for names such as
    ''' Alternate, Focus or Editor. C1FlexGrid predefines those styles.
    ''' </summary>
    Public Class CellStyleCollection
        Private ReadOnly mlist As New Dictionary(Of String, CellStyle)(StringComparer.OrdinalIgnoreCase)
        Friend Sub New()
            Dim n As CellStyle = Add("Normal")
            With n.Margins
                .Left = 2 : .Top = 1 : .Right = 2 : .Bottom = 1
            End With
            Add("Fixed", n).BackColor = SystemColors.Control
            With Add("Highlight", n)
                .BackColor = SystemColors.Highlight
                .ForeColor = SystemColors.HighlightText
            End With
        End Sub
        Public Function Add(ByVal name As String, Optional ByVal basedOn As CellStyle = Nothing) As CellStyle
            Dim s As New CellStyle(name, basedOn)
            mlist(name) = s
            Return s
        End Function
        Default Public ReadOnly Property Item(ByVal name As String) As CellStyle
            Get
                Dim s As CellStyle = Nothing
                mlist.TryGetValue(name, s)
                Return s
            End Get
        End Property
        Public ReadOnly Property Normal As CellStyle
            Get
                Return Item("Normal")
            End Get
        End Property
        Public ReadOnly Property Fixed As CellStyle
            Get
                Return Item("Fixed")
            End Get
        End Property
        Public ReadOnly Property Highlight As CellStyle
            Get
                Return Item("Highlight")
            End Get
        End Property
    End Class
#End Region

#Region "行・列"
    Public MustInherit Class RowCol
        Friend ReadOnly mgrid As C1FlexGrid
        Friend msize As Integer = -1
        Private mvisible As Boolean = True
        Private mstyle As CellStyle
        Friend Sub New(ByVal grid As C1FlexGrid)
            mgrid = grid
        End Sub
        Public Property Visible As Boolean
            Get
                Return mvisible
            End Get
            Set(ByVal value As Boolean)
                mvisible = value
                mgrid.LayoutChanged()
            End Set
        End Property
        Public Property Style As CellStyle
            Get
                Return mstyle
            End Get
            Set(ByVal value As CellStyle)
                mstyle = value
                mgrid.Invalidate()
            End Set
        End Property
        Protected Sub set_size(ByVal v As Integer)
            msize = v
            mgrid.LayoutChanged()
        End Sub
    End Class

    Public Class Row
        Inherits RowCol
        Friend ReadOnly values As New Dictionary(Of Column, Object)
        Friend ReadOnly images As New Dictionary(Of Column, Image)
        Friend ReadOnly styles As New Dictionary(Of Column, CellStyle)
        Friend DataRow As DataRow
        Friend Sub New(ByVal grid As C1FlexGrid)
            MyBase.New(grid)
        End Sub
        Public ReadOnly Property Index As Integer
            Get
                Return mgrid.Rows.IndexOf(Me)
            End Get
        End Property
        Public Property Height As Integer
            Get
                Return If(msize < 0, mgrid.Rows.DefaultSize, msize)
            End Get
            Set(ByVal value As Integer)
                set_size(value)
            End Set
        End Property
        Public Property HeightDisplay As Integer
            Get
                Return If(Visible, Height, 0)
            End Get
            Set(ByVal value As Integer)
                set_size(value)
            End Set
        End Property
        Public ReadOnly Property Top As Integer
            Get
                Dim y As Integer = 0
                For i As Integer = 0 To Index - 1
                    y += mgrid.Rows(i).HeightDisplay
                Next
                Return y
            End Get
        End Property
        Public ReadOnly Property Bottom As Integer
            Get
                Return Top + HeightDisplay
            End Get
        End Property
        ' 列番号または列名で値を読み書きする
        Default Public Property Item(ByVal col As Object) As Object
            Get
                Return mgrid.GetData(Index, mgrid.Cols.IndexOf(col))
            End Get
            Set(ByVal value As Object)
                mgrid.SetData(Index, mgrid.Cols.IndexOf(col), value)
            End Set
        End Property
    End Class

    Public Class Column
        Inherits RowCol
        Public Property Name As String = ""
        Public Property DataMap As IDictionary
        Public Property ImageAlign As ImageAlignEnum = ImageAlignEnum.LeftCenter
        Public Property ImageAndText As Boolean = True
        Friend malign_fixed As TextAlignEnum?
        Friend DataColumn As DataColumn
        Friend Sub New(ByVal grid As C1FlexGrid)
            MyBase.New(grid)
        End Sub
        Public ReadOnly Property Index As Integer
            Get
                Return mgrid.Cols.IndexOf(Me)
            End Get
        End Property
        Public Property TextAlignFixed As TextAlignEnum
            Get
                Return If(malign_fixed, TextAlignEnum.CenterCenter)
            End Get
            Set(ByVal value As TextAlignEnum)
                malign_fixed = value
            End Set
        End Property
        Public Property Width As Integer
            Get
                Return If(msize < 0, mgrid.Cols.DefaultSize, msize)
            End Get
            Set(ByVal value As Integer)
                set_size(value)
            End Set
        End Property
        Public Property WidthDisplay As Integer
            Get
                Return If(Visible, Width, 0)
            End Get
            Set(ByVal value As Integer)
                set_size(value)
            End Set
        End Property
        Public ReadOnly Property Left As Integer
            Get
                Dim x As Integer = 0
                For i As Integer = 0 To Index - 1
                    x += mgrid.Cols(i).WidthDisplay
                Next
                Return x
            End Get
        End Property
        Public ReadOnly Property Right As Integer
            Get
                Return Left + WidthDisplay
            End Get
        End Property
    End Class

    Public MustInherit Class RowColCollection(Of T As RowCol)
        Implements IEnumerable(Of T)
        Friend ReadOnly mgrid As C1FlexGrid
        Friend ReadOnly list As New List(Of T)
        Private mfixed As Integer = 1
        Private mdefault As Integer
        Friend Sub New(ByVal grid As C1FlexGrid, ByVal size As Integer)
            mgrid = grid
            mdefault = size
        End Sub
        Protected MustOverride Function create() As T
        Public Property Count As Integer
            Get
                Return list.Count
            End Get
            Set(ByVal value As Integer)
                Do While list.Count > value
                    Remove(list.Count - 1)
                Loop
                Do While list.Count < value
                    list.Add(create())
                Loop
                mgrid.LayoutChanged()
            End Set
        End Property
        Public Property Fixed As Integer
            Get
                Return mfixed
            End Get
            Set(ByVal value As Integer)
                mfixed = value
                mgrid.LayoutChanged()
            End Set
        End Property
        Public Property DefaultSize As Integer
            Get
                Return mdefault
            End Get
            Set(ByVal value As Integer)
                mdefault = value
                mgrid.LayoutChanged()
            End Set
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return list(index)
            End Get
        End Property
        Public Function IndexOf(ByVal item As T) As Integer
            Return list.IndexOf(item)
        End Function
        Public Function Add() As T
            Dim x As T = create()
            list.Add(x)
            mgrid.LayoutChanged()
            Return x
        End Function
        Public Overridable Sub Remove(ByVal index As Integer)
            list.RemoveAt(index)
            mgrid.LayoutChanged()
        End Sub
        ' index から count 個を dest の位置へ移す
        Public Sub MoveRange(ByVal index As Integer, ByVal count As Integer, ByVal dest As Integer)
            Dim part As List(Of T) = list.GetRange(index, count)
            list.RemoveRange(index, count)
            list.InsertRange(Math.Min(dest, list.Count), part)
            mgrid.LayoutChanged()
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return list.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class RowCollection
        Inherits RowColCollection(Of Row)
        Friend Sub New(ByVal grid As C1FlexGrid)
            MyBase.New(grid, 17)
        End Sub
        Protected Overrides Function create() As Row
            Return New Row(mgrid)
        End Function
        ' 連結した行はデータテーブルからも削除する
        Public Overrides Sub Remove(ByVal index As Integer)
            Dim dr As DataRow = list(index).DataRow
            If dr IsNot Nothing AndAlso dr.RowState <> DataRowState.Detached Then dr.Table.Rows.Remove(dr)
            MyBase.Remove(index)
        End Sub
    End Class

    Public Class ColumnCollection
        Inherits RowColCollection(Of Column)
        Friend Sub New(ByVal grid As C1FlexGrid)
            MyBase.New(grid, 80)
        End Sub
        Protected Overrides Function create() As Column
            Return New Column(mgrid)
        End Function
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As Column
            Get
                Return list.Find(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        ' 列番号または列名から番号を得る
        Friend Overloads Function IndexOf(ByVal col As Object) As Integer
            If TypeOf col Is String Then Return IndexOf(Item(CStr(col)))
            If TypeOf col Is Column Then Return IndexOf(DirectCast(col, Column))
            Return CInt(col)
        End Function
    End Class

    Public Structure CellRange
        Public r1, c1, r2, c2 As Integer
        Friend grid As C1FlexGrid
        Public ReadOnly Property IsValid As Boolean
            Get
                If grid Is Nothing Then Return False
                Return Math.Min(r1, r2) >= 0 AndAlso Math.Max(r1, r2) < grid.Rows.Count AndAlso
                       Math.Min(c1, c2) >= 0 AndAlso Math.Max(c1, c2) < grid.Cols.Count
            End Get
        End Property
        ' 範囲の全セルにスタイルを設定する
        Public Property Style As CellStyle
            Get
                Return grid.cell_style(Math.Min(r1, r2), Math.Min(c1, c2))
            End Get
            Set(ByVal value As CellStyle)
                For r As Integer = Math.Min(r1, r2) To Math.Max(r1, r2)
                    For c As Integer = Math.Min(c1, c2) To Math.Max(c1, c2)
                        If value Is Nothing Then grid.Rows(r).styles.Remove(grid.Cols(c)) Else grid.Rows(r).styles(grid.Cols(c)) = value
                    Next
                Next
                grid.Invalidate()
            End Set
        End Property
    End Structure
#End Region

#Region "イベント引数"
    Public Class RowColEventArgs
        Inherits EventArgs
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Col As Integer
        Public Sub New(ByVal r As Integer, ByVal c As Integer)
            Row = r
            Col = c
        End Sub
    End Class

    Public Class ValidateEditEventArgs
        Inherits RowColEventArgs
        Public Property Cancel As Boolean
        Public Sub New(ByVal r As Integer, ByVal c As Integer)
            MyBase.New(r, c)
        End Sub
    End Class

    Public Class OwnerDrawCellEventArgs
        Inherits EventArgs
        Private ReadOnly mgrid As C1FlexGrid
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Col As Integer
        Public ReadOnly Property Graphics As Graphics
        Public ReadOnly Property Bounds As Rectangle
        Public Property Style As CellStyle
        Public Property Text As String
        Public Property Image As Image
        Public Property Handled As Boolean
        ' 自動サイズ調整の計測中は描画イベントを起こさないので常に False
        Public ReadOnly Property Measuring As Boolean
        Friend Sub New(ByVal grid As C1FlexGrid, ByVal g As Graphics, ByVal r As Integer, ByVal c As Integer, ByVal rc As Rectangle,
                       ByVal st As CellStyle, ByVal txt As String, ByVal img As Image)
            mgrid = grid : Graphics = g : Row = r : Col = c : Bounds = rc : Style = st : Text = txt : Image = img
        End Sub
        ' 指定した部分を標準の方法で描く（描いたら処理済みとする）
        Public Sub DrawCell(ByVal flags As DrawCellFlags)
            mgrid.paint_cell(Me, flags)
            Handled = True
        End Sub
    End Class

    ''' <summary>
    ''' Type is only Cell or None, and header cells report Cell. C1FlexGrid distinguishes column
    ''' headers, row headers and other areas in its hit-test types.
    ''' </summary>
    Public Class HitTestInfo
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Public ReadOnly Property Type As HitTestTypeEnum
        Friend Sub New(ByVal r As Integer, ByVal c As Integer)
            Row = r
            Column = c
            Type = If(r >= 0 AndAlso c >= 0, HitTestTypeEnum.Cell, HitTestTypeEnum.None)
        End Sub
    End Class
#End Region

    Public Class C1FlexGrid
        Inherits ScrollableControl
        Implements ISupportInitialize

        Private ReadOnly mrows As RowCollection
        Private ReadOnly mcols As ColumnCollection
        Private ReadOnly mstyles As New CellStyleCollection
        Private mrow, mcol, manchor_r, manchor_c As Integer
        Private mupdate As Integer = 0
        Private mdata_source As Object
        Private meditor As Control
        Private medit_r, medit_c As Integer
        Private mhot_r As Integer = -1, mhot_c As Integer = -1
        Private mscroll_bars As ScrollBars = ScrollBars.Both

        Public Event AfterEdit(ByVal sender As Object, ByVal e As RowColEventArgs)
        Public Event LeaveEdit(ByVal sender As Object, ByVal e As RowColEventArgs)
        Public Event ValidateEdit(ByVal sender As Object, ByVal e As ValidateEditEventArgs)
        Public Event OwnerDrawCell(ByVal sender As Object, ByVal e As OwnerDrawCellEventArgs)
        Public Event MouseEnterCell(ByVal sender As Object, ByVal e As RowColEventArgs)
        Public Event MouseLeaveCell(ByVal sender As Object, ByVal e As RowColEventArgs)

        Public Sub New()
            mrows = New RowCollection(Me)
            mcols = New ColumnCollection(Me)
            mrows.Count = 50
            mcols.Count = 10
            BackColor = SystemColors.Window
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                     ControlStyles.Selectable Or ControlStyles.UserPaint, True)
            AutoScroll = True
        End Sub

#Region "設計時の設定"
        Public Property AllowAddNew As Boolean
        Public Property AllowDelete As Boolean
        Public Property AllowEditing As Boolean = True
        ''' <summary>
        ''' AllowDragging, AllowResizing and AllowSorting are only stored. This stub offers no mouse
        ''' dragging or resizing of rows and columns and no sorting on a header click, which
        ''' C1FlexGrid performs when they are enabled.
        ''' </summary>
        Public Property AllowDragging As AllowDraggingEnum
        Public Property AllowResizing As AllowResizingEnum
        Public Property AllowSorting As AllowSortingEnum
        Public Property AutoResize As Boolean
        Public Property BorderStyle As Util.BaseControls.BorderStyleEnum
        Public Property DragMode As DragModeEnum
        ''' <summary>Manual lets the grid take drops (DragOver/DragDrop come to the owner).</summary>
        Public Property DropMode As DropModeEnum
            Get
                Return If(AllowDrop, DropModeEnum.Manual, DropModeEnum.None)
            End Get
            Set(ByVal value As DropModeEnum)
                AllowDrop = (value = DropModeEnum.Manual)
            End Set
        End Property
        Public Property DrawMode As DrawModeEnum
        Public Property EditOptions As EditFlags
        Public Property ExtendLastCol As Boolean
        Public Property FocusRect As FocusRectEnum = FocusRectEnum.Light
        Public Property HighLight As HighLightEnum
        Public Property KeyActionEnter As KeyActionEnum = KeyActionEnum.MoveDown
        Public Property ScrollOptions As ScrollFlags
        Public Property SelectionMode As SelectionModeEnum
        Public Property ShowSortPosition As ShowSortPositionEnum
        Public Property ShowThemedHeaders As ShowThemedHeadersEnum
        ''' <summary>
        ''' Setting StyleInfo only keeps the string and changes no style, whereas C1FlexGrid parses
        ''' it into its Styles collection.
        ''' </summary>
        Public Property StyleInfo As String
        Public Property ScrollBars As ScrollBars
            Get
                Return mscroll_bars
            End Get
            Set(ByVal value As ScrollBars)
                mscroll_bars = value
                AutoScroll = value <> ScrollBars.None
                LayoutChanged()
            End Set
        End Property

        ' "列数,固定列数,,,,既定幅,Columns:" に続けて 番号{Name:"..";Caption:"..";Width:n;Visible:False;} をタブ区切りで並べる
        Private mcolumn_info As String = ""
        Public Property ColumnInfo As String
            Get
                Return mcolumn_info
            End Get
            Set(ByVal value As String)
                mcolumn_info = value
                Dim p As Integer = value.IndexOf("Columns:")
                Dim head As String() = If(p < 0, value, value.Substring(0, p)).Split(","c)
                If head.Length > 0 AndAlso IsNumeric(head(0)) Then Cols.Count = CInt(head(0))
                If head.Length > 1 AndAlso IsNumeric(head(1)) Then Cols.Fixed = CInt(head(1))
                If head.Length > 5 AndAlso IsNumeric(head(5)) Then Cols.DefaultSize = CInt(head(5))
                If p < 0 Then Return
                For Each m As Global.System.Text.RegularExpressions.Match In Global.System.Text.RegularExpressions.Regex.Matches(value.Substring(p + 8), "(\d+)\{([^}]*)\}")
                    Dim c As Integer = CInt(m.Groups(1).Value)
                    If c >= Cols.Count Then Continue For
                    ' Only Name, Caption, Width and Visible are read, and other keys in a column's
                    ' braces are skipped. C1FlexGrid restores further column settings from
                    ' ColumnInfo.
                    For Each kv In m.Groups(2).Value.Split(";"c)
                        Dim i As Integer = kv.IndexOf(":"c)
                        If i < 0 Then Continue For
                        Dim v As String = kv.Substring(i + 1).Trim(""""c)
                        Select Case kv.Substring(0, i).Trim
                            Case "Name" : Cols(c).Name = v
                            Case "Caption" : If Rows.Fixed > 0 Then SetData(0, c, v)
                            Case "Width" : Cols(c).Width = CInt(v)
                            Case "Visible" : Cols(c).Visible = CBool(v)
                        End Select
                    Next
                Next
            End Set
        End Property
#End Region

#Region "行・列・データ"
        Public ReadOnly Property Rows As RowCollection
            Get
                Return mrows
            End Get
        End Property
        Public ReadOnly Property Cols As ColumnCollection
            Get
                Return mcols
            End Get
        End Property
        Public ReadOnly Property Styles As CellStyleCollection
            Get
                Return mstyles
            End Get
        End Property

        Default Public Property Item(ByVal row As Integer, ByVal col As Integer) As Object
            Get
                Return GetData(row, col)
            End Get
            Set(ByVal value As Object)
                SetData(row, col, value)
            End Set
        End Property

        Public Function GetData(ByVal row As Integer, ByVal col As Integer) As Object
            Dim rw As Global.C1.Win.C1FlexGrid.Row = Rows(row), cl As Column = Cols(col)
            If rw.DataRow IsNot Nothing AndAlso cl.DataColumn IsNot Nothing AndAlso rw.DataRow.RowState <> DataRowState.Deleted Then
                Dim v As Object = rw.DataRow(cl.DataColumn)
                Return If(IsDBNull(v), Nothing, v)
            End If
            Dim o As Object = Nothing
            rw.values.TryGetValue(cl, o)
            Return o
        End Function

        Public Function SetData(ByVal row As Integer, ByVal col As Integer, ByVal value As Object) As Boolean
            Dim rw As Global.C1.Win.C1FlexGrid.Row = Rows(row), cl As Column = Cols(col)
            If cl.DataColumn IsNot Nothing AndAlso row >= Rows.Fixed Then
                If rw.DataRow Is Nothing Then
                    ' 追加行への入力でレコードを作る
                    rw.DataRow = cl.DataColumn.Table.NewRow()
                    cl.DataColumn.Table.Rows.Add(rw.DataRow)
                End If
                rw.DataRow(cl.DataColumn) = If(value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value).Length = 0 AndAlso cl.DataColumn.DataType IsNot GetType(String)), DBNull.Value, value)
            Else
                rw.values(cl) = value
            End If
            Invalidate()
            Return True
        End Function

        Public Sub SetCellImage(ByVal row As Integer, ByVal col As Integer, ByVal img As Image)
            If img Is Nothing Then Rows(row).images.Remove(Cols(col)) Else Rows(row).images(Cols(col)) = img
            Invalidate()
        End Sub

        Public Sub AddItem(ByVal item As Object)
            Dim rw = Rows.Add()
            Dim vals As Object() = If(TypeOf item Is String, CStr(item).Split(ControlChars.Tab), TryCast(item, Object()))
            If vals Is Nothing Then Return
            For c As Integer = 0 To Math.Min(vals.Length, Cols.Count) - 1
                If vals(c) IsNot Nothing AndAlso Not (TypeOf vals(c) Is String AndAlso CStr(vals(c)).Length = 0) Then SetData(rw.Index, c, vals(c))
            Next
        End Sub

        Public Sub Clear(Optional ByVal flags As ClearFlags = ClearFlags.All)
            For Each rw In Rows
                If (flags And ClearFlags.Content) <> 0 Then rw.values.Clear() : rw.images.Clear()
                If (flags And ClearFlags.Style) <> 0 Then rw.styles.Clear()
            Next
            Invalidate()
        End Sub

        ' DataTable を連結する（固定行に列名、固定列の後ろに各列）
        Public Property DataSource As Object
            Get
                Return mdata_source
            End Get
            Set(ByVal value As Object)
                mdata_source = value
                BeginUpdate()
                Dim dt As DataTable = TryCast(value, DataTable)
                For Each c In Cols
                    c.DataColumn = Nothing
                Next
                Rows.Count = Rows.Fixed
                For Each rw In Rows
                    rw.values.Clear()
                Next
                If dt IsNot Nothing Then
                    Cols.Count = Cols.Fixed + dt.Columns.Count
                    For i As Integer = 0 To dt.Columns.Count - 1
                        Dim c As Column = Cols(Cols.Fixed + i)
                        c.DataColumn = dt.Columns(i)
                        c.Name = dt.Columns(i).ColumnName
                        If Rows.Fixed > 0 Then Rows(0).values(c) = dt.Columns(i).Caption
                    Next
                    For Each dr As DataRow In dt.Rows
                        Rows.Add().DataRow = dr
                    Next
                    If AllowAddNew Then Rows.Add()
                End If
                EndUpdate()
            End Set
        End Property

        ' Excel のシートを読んで連結する（列名 F1, F2 …、シートの各行がデータ行）
        Public Sub LoadExcel(ByVal fileName As String, ByVal sheetName As String, ByVal flags As FileFlags)
            ' flags is ignored. The sheet becomes a DataTable bound through DataSource, so
            ' afterwards DataSource holds it and edits write into it, whereas C1FlexGrid's
            ' LoadExcel fills the grid's own cells.
            Dim want As String = sheetName.Trim("'"c, """"c).TrimEnd("$"c)
            Using fs As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Using rd As Global.ExcelDataReader.IExcelDataReader = Global.ExcelDataReader.ExcelReaderFactory.CreateReader(fs)
                    Do
                        If want.Length = 0 OrElse String.Equals(rd.Name, want, StringComparison.OrdinalIgnoreCase) Then
                            Dim dt As New DataTable(rd.Name)
                            Do While rd.Read()
                                Do While dt.Columns.Count < rd.FieldCount
                                    dt.Columns.Add("F" & (dt.Columns.Count + 1), GetType(Object))
                                Loop
                                Dim dr As DataRow = dt.NewRow()
                                For i As Integer = 0 To rd.FieldCount - 1
                                    dr(i) = If(rd.GetValue(i), DBNull.Value)
                                Next
                                dt.Rows.Add(dr)
                            Loop
                            DataSource = dt
                            Return
                        End If
                    Loop While rd.NextResult()
                End Using
            End Using
            Throw New ArgumentException("sheet not found: " & sheetName)
        End Sub

        Public Function IsCellFixed(ByVal row As Integer, ByVal col As Integer) As Boolean
            Return row < Rows.Fixed OrElse col < Cols.Fixed
        End Function

        Public Function GetCellRange(ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer) As CellRange
            Return New CellRange With {.r1 = r1, .c1 = c1, .r2 = r2, .c2 = c2, .grid = Me}
        End Function

        Friend Function cell_style(ByVal r As Integer, ByVal c As Integer) As CellStyle
            Dim s As CellStyle = Nothing
            Rows(r).styles.TryGetValue(Cols(c), s)
            Return s
        End Function

        Private Function display_text(ByVal r As Integer, ByVal c As Integer) As String
            Dim v As Object = GetData(r, c)
            Dim map As IDictionary = Cols(c).DataMap
            If v IsNot Nothing AndAlso map IsNot Nothing AndAlso map.Contains(v) Then v = map(v)
            Return If(v Is Nothing, "", v.ToString)
        End Function

        Private Function effective_style(ByVal r As Integer, ByVal c As Integer) As CellStyle
            Dim base As CellStyle = If(IsCellFixed(r, c), Styles.Fixed, Styles.Normal)
            Dim s As CellStyle = CellStyle.Merge({cell_style(r, c), Rows(r).Style, Cols(c).Style, base, Styles.Normal})
            If s.Font Is Nothing Then s.Font = Font
            If s.ForeColor.IsEmpty Then s.ForeColor = ForeColor
            If s.BackColor.IsEmpty Then s.BackColor = BackColor
            If IsCellFixed(r, c) AndAlso Cols(c).malign_fixed.HasValue Then s.TextAlign = Cols(c).TextAlignFixed
            Return s
        End Function
#End Region

#Region "カーソル・選択"
        Public Property Row As Integer
            Get
                If Rows.Count <= Rows.Fixed Then Return -1
                Return Math.Min(Math.Max(mrow, Rows.Fixed), Rows.Count - 1)
            End Get
            Set(ByVal value As Integer)
                mrow = value : manchor_r = value
                Invalidate()
            End Set
        End Property
        Public Property Col As Integer
            Get
                If Cols.Count <= Cols.Fixed Then Return -1
                Return Math.Min(Math.Max(mcol, Cols.Fixed), Cols.Count - 1)
            End Get
            Set(ByVal value As Integer)
                mcol = value : manchor_c = value
                Invalidate()
            End Set
        End Property

        Public ReadOnly Property Selection As CellRange
            Get
                Dim r As Integer = Row, c As Integer = Col
                Dim ar As Integer = Math.Min(Math.Max(manchor_r, Rows.Fixed), Rows.Count - 1)
                Dim ac As Integer = Math.Min(Math.Max(manchor_c, Cols.Fixed), Cols.Count - 1)
                Select Case SelectionMode
                    Case SelectionModeEnum.Cell : ar = r : ac = c
                    Case SelectionModeEnum.Row, SelectionModeEnum.RowRange
                        If SelectionMode = SelectionModeEnum.Row Then ar = r
                        ac = Cols.Fixed : c = Cols.Count - 1
                    Case SelectionModeEnum.Column, SelectionModeEnum.ColumnRange
                        If SelectionMode = SelectionModeEnum.Column Then ac = c
                        ar = Rows.Fixed : r = Rows.Count - 1
                End Select
                Return GetCellRange(Math.Min(r, ar), Math.Min(c, ac), Math.Max(r, ar), Math.Max(c, ac))
            End Get
        End Property

        Private Function is_selected(ByVal r As Integer, ByVal c As Integer) As Boolean
            If IsCellFixed(r, c) OrElse Row < 0 OrElse Col < 0 Then Return False
            If HighLight = HighLightEnum.Never OrElse (HighLight = HighLightEnum.WithFocus AndAlso Not ContainsFocus) Then Return False
            Dim s As CellRange = Selection
            Return r >= s.r1 AndAlso r <= s.r2 AndAlso c >= s.c1 AndAlso c <= s.c2
        End Function

        Private Sub move_cursor(ByVal r As Integer, ByVal c As Integer, ByVal extend As Boolean)
            If r < Rows.Fixed OrElse r >= Rows.Count OrElse c < Cols.Fixed OrElse c >= Cols.Count Then Return
            mrow = r : mcol = c
            If Not extend Then manchor_r = r : manchor_c = c
            ' カーソルのセルが見えるようにスクロールする
            Dim rc As Rectangle = cell_rect(r, c)
            Dim sp As Point = AutoScrollPosition
            Dim nx As Integer = -sp.X, ny As Integer = -sp.Y
            If rc.Bottom > ClientSize.Height Then ny += rc.Bottom - ClientSize.Height
            If rc.Top < 0 Then ny += rc.Top
            If rc.Right > ClientSize.Width Then nx += rc.Right - ClientSize.Width
            If rc.Left < 0 Then nx += rc.Left
            If nx <> -sp.X OrElse ny <> -sp.Y Then AutoScrollPosition = New Point(nx, ny)
            Invalidate()
        End Sub
#End Region

#Region "配置・描画"
        Public Sub BeginUpdate()
            mupdate += 1
        End Sub
        Public Sub EndUpdate()
            mupdate = Math.Max(0, mupdate - 1)
            LayoutChanged()
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            BeginUpdate()
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            EndUpdate()
        End Sub

        Friend Sub LayoutChanged()
            If mupdate > 0 OrElse mcols Is Nothing Then Return
            Dim w As Integer = 0, h As Integer = 0
            For Each c In Cols
                w += c.WidthDisplay
            Next
            For Each r In Rows
                h += r.HeightDisplay
            Next
            Dim sz As New Size(If(mscroll_bars = ScrollBars.Vertical, 0, w), If(mscroll_bars = ScrollBars.Horizontal, 0, h))
            If AutoScrollMinSize <> sz Then AutoScrollMinSize = sz
            Invalidate()
        End Sub

        ' 列の表示幅（ExtendLastCol なら最後の列を右端まで伸ばす）
        Private Function col_width(ByVal c As Integer) As Integer
            Dim w As Integer = Cols(c).WidthDisplay
            If ExtendLastCol AndAlso c = Cols.Count - 1 AndAlso w > 0 Then
                Dim r As Integer = Cols(c).Right
                If r < ClientSize.Width Then w += ClientSize.Width - r
            End If
            Return w
        End Function

        Private Function cell_rect(ByVal r As Integer, ByVal c As Integer) As Rectangle
            Dim p As Point = AutoScrollPosition
            Return New Rectangle(Cols(c).Left + p.X, Rows(r).Top + p.Y, col_width(c), Rows(r).HeightDisplay)
        End Function

        Public Function HitTest(ByVal pt As Point) As HitTestInfo
            Return HitTest(pt.X, pt.Y)
        End Function
        Public Function HitTest(ByVal x As Integer, ByVal y As Integer) As HitTestInfo
            Dim p As Point = AutoScrollPosition
            Dim hr As Integer = -1, hc As Integer = -1
            Dim pos As Integer = p.Y
            For r As Integer = 0 To Rows.Count - 1
                Dim h As Integer = Rows(r).HeightDisplay
                If y >= pos AndAlso y < pos + h Then hr = r : Exit For
                pos += h
            Next
            pos = p.X
            For c As Integer = 0 To Cols.Count - 1
                Dim w As Integer = col_width(c)
                If x >= pos AndAlso x < pos + w Then hc = c : Exit For
                pos += w
            Next
            If hr < 0 OrElse hc < 0 Then hr = -1 : hc = -1
            Return New HitTestInfo(hr, hc)
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If mupdate > 0 Then Return
            Dim g As Graphics = e.Graphics
            Dim clip As Rectangle = e.ClipRectangle
            g.Clear(BackColor)
            Dim p As Point = AutoScrollPosition
            ' Fixed rows and columns are drawn at scrolled positions like any other cell, so
            ' headers scroll out of view here. C1FlexGrid keeps them in place.
            Dim y As Integer = p.Y
            For r As Integer = 0 To Rows.Count - 1
                If y >= clip.Bottom Then Exit For
                Dim h As Integer = Rows(r).HeightDisplay
                If h > 0 AndAlso y + h > clip.Top Then
                    Dim x As Integer = p.X
                    For c As Integer = 0 To Cols.Count - 1
                        If x >= clip.Right Then Exit For
                        Dim w As Integer = col_width(c)
                        If w > 0 AndAlso x + w > clip.Left Then
                            Dim st As CellStyle = effective_style(r, c)
                            If is_selected(r, c) Then
                                st.BackColor = Styles.Highlight.BackColor
                                st.ForeColor = Styles.Highlight.ForeColor
                            End If
                            Dim img As Image = Nothing
                            Rows(r).images.TryGetValue(Cols(c), img)
                            Dim ev As New OwnerDrawCellEventArgs(Me, g, r, c, New Rectangle(x, y, w, h), st, display_text(r, c), img)
                            If DrawMode = DrawModeEnum.OwnerDraw Then OnOwnerDrawCell(ev)
                            If Not ev.Handled Then paint_cell(ev, DrawCellFlags.All)
                            If FocusRect <> FocusRectEnum.None AndAlso Focused AndAlso r = Row AndAlso c = Col Then
                                ControlPaint.DrawFocusRectangle(g, ev.Bounds)
                            End If
                        End If
                        x += w
                    Next
                End If
                y += h
            Next
        End Sub

        Friend Sub paint_cell(ByVal e As OwnerDrawCellEventArgs, ByVal flags As DrawCellFlags)
            Dim g As Graphics = e.Graphics, st As CellStyle = e.Style, rc As Rectangle = e.Bounds
            If (flags And DrawCellFlags.Background) <> 0 Then
                Using b As New SolidBrush(st.BackColor)
                    g.FillRectangle(b, rc)
                End Using
            End If
            If (flags And DrawCellFlags.Border) <> 0 Then
                ' Every cell's border comes from Styles.Normal.Border (fixed cells only switch
                ' colour), and Merge copies no Border. A Border set on a row, column or cell style
                ' therefore has no effect here, unlike in C1FlexGrid.
                Dim bd As CellBorder = Styles.Normal.Border
                If bd.Width > 0 Then
                    Using pn As New Pen(If(IsCellFixed(e.Row, e.Col), SystemColors.ControlDark, bd.Color), bd.Width)
                        If bd.Direction <> BorderDirEnum.Vertical Then g.DrawLine(pn, rc.Left, rc.Bottom - 1, rc.Right - 1, rc.Bottom - 1)
                        If bd.Direction <> BorderDirEnum.Horizontal Then g.DrawLine(pn, rc.Right - 1, rc.Top, rc.Right - 1, rc.Bottom - 1)
                    End Using
                End If
            End If
            If (flags And DrawCellFlags.Content) = 0 Then Return
            Dim inner As New Rectangle(rc.X + st.Margins.Left, rc.Y + st.Margins.Top,
                                       rc.Width - st.Margins.Left - st.Margins.Right, rc.Height - st.Margins.Top - st.Margins.Bottom)
            Dim col As Column = Cols(e.Col)
            Dim txt As String = If(e.Text, "")
            If e.Image IsNot Nothing Then
                Dim isz As Size = e.Image.Size
                Dim ir As Rectangle
                If col.ImageAlign = ImageAlignEnum.Stretch Then
                    ir = inner
                ElseIf col.ImageAlign = ImageAlignEnum.Scale Then
                    Dim k As Double = Math.Min(inner.Width / Math.Max(1, isz.Width), inner.Height / Math.Max(1, isz.Height))
                    isz = New Size(CInt(isz.Width * k), CInt(isz.Height * k))
                    ir = New Rectangle(inner.X + (inner.Width - isz.Width) \ 2, inner.Y + (inner.Height - isz.Height) \ 2, isz.Width, isz.Height)
                ElseIf col.ImageAndText AndAlso txt.Length > 0 Then
                    ir = New Rectangle(inner.X, inner.Y + (inner.Height - isz.Height) \ 2, isz.Width, isz.Height)
                Else
                    ir = align_rect(inner, isz, CInt(col.ImageAlign))
                End If
                g.DrawImage(e.Image, ir)
                If Not col.ImageAndText Then Return
                If ir.Right > inner.X AndAlso ir.Right < inner.Right AndAlso col.ImageAlign <> ImageAlignEnum.Scale Then
                    inner.Width -= ir.Right - inner.X
                    inner.X = ir.Right
                End If
            End If
            If txt.Length = 0 Then Return
            Dim a As Integer = CInt(st.TextAlign)
            Dim tf As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or
                {TextFormatFlags.Left, TextFormatFlags.HorizontalCenter, TextFormatFlags.Right}(a \ 3) Or
                {TextFormatFlags.Top, TextFormatFlags.VerticalCenter, TextFormatFlags.Bottom}(a Mod 3)
            If txt.Contains(vbLf) OrElse txt.Contains(vbCr) Then tf = tf Or TextFormatFlags.WordBreak Else tf = tf Or TextFormatFlags.SingleLine
            TextRenderer.DrawText(g, txt, st.Font, inner, st.ForeColor, tf)
        End Sub

        ' 配置番号（左上=0 … 右下=8）に従って矩形内に置く
        Private Shared Function align_rect(ByVal box As Rectangle, ByVal sz As Size, ByVal a As Integer) As Rectangle
            Dim x As Integer = box.X + {0, (box.Width - sz.Width) \ 2, box.Width - sz.Width}(a \ 3)
            Dim y As Integer = box.Y + {0, (box.Height - sz.Height) \ 2, box.Height - sz.Height}(a Mod 3)
            Return New Rectangle(x, y, sz.Width, sz.Height)
        End Function

        Protected Overridable Sub OnOwnerDrawCell(ByVal e As OwnerDrawCellEventArgs)
            RaiseEvent OwnerDrawCell(Me, e)
        End Sub

        Private Function measure_cell(ByVal r As Integer, ByVal c As Integer) As Size
            Dim st As CellStyle = effective_style(r, c)
            Dim txt As String = display_text(r, c)
            Dim sz As Size = If(txt.Length > 0, TextRenderer.MeasureText(txt, st.Font, Size.Empty, TextFormatFlags.NoPrefix), Size.Empty)
            Dim img As Image = Nothing
            If Rows(r).images.TryGetValue(Cols(c), img) Then sz = New Size(sz.Width + img.Width, Math.Max(sz.Height, img.Height))
            Return New Size(sz.Width + st.Margins.Left + st.Margins.Right + 1, sz.Height + st.Margins.Top + st.Margins.Bottom + 1)
        End Function

        Public Sub AutoSizeCols()
            AutoSizeCols(0, 0, Rows.Count - 1, Cols.Count - 1)
        End Sub
        Public Sub AutoSizeCols(ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer,
                                Optional ByVal extraSpace As Integer = 0, Optional ByVal flags As AutoSizeFlags = AutoSizeFlags.None)
            For c As Integer = Math.Max(c1, 0) To Math.Min(c2, Cols.Count - 1)
                Dim w As Integer = 0
                For r As Integer = Math.Max(r1, 0) To Math.Min(r2, Rows.Count - 1)
                    w = Math.Max(w, measure_cell(r, c).Width)
                Next
                If w > 0 Then Cols(c).msize = w + extraSpace
            Next
            LayoutChanged()
        End Sub
        Public Sub AutoSizeRows()
            AutoSizeRows(0, 0, Rows.Count - 1, Cols.Count - 1)
        End Sub
        Public Sub AutoSizeRows(ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer,
                                Optional ByVal extraSpace As Integer = 0, Optional ByVal flags As AutoSizeFlags = AutoSizeFlags.None)
            For r As Integer = Math.Max(r1, 0) To Math.Min(r2, Rows.Count - 1)
                Dim h As Integer = 0
                For c As Integer = Math.Max(c1, 0) To Math.Min(c2, Cols.Count - 1)
                    h = Math.Max(h, measure_cell(r, c).Height)
                Next
                If h > 0 Then Rows(r).msize = h + extraSpace
            Next
            LayoutChanged()
        End Sub
        Public Sub AutoSizeRow(ByVal row As Integer)
            AutoSizeRows(row, 0, row, Cols.Count - 1)
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            Invalidate()
        End Sub
#End Region

#Region "マウス・キー"
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            finish_edit(True)
            If Not Focused Then Focus()
            Dim ht As HitTestInfo = HitTest(e.X, e.Y)
            If ht.Type = HitTestTypeEnum.Cell AndAlso Not IsCellFixed(ht.Row, ht.Column) Then
                move_cursor(ht.Row, ht.Column, (ModifierKeys And Keys.Shift) <> 0)
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            Dim ht As HitTestInfo = HitTest(e.X, e.Y)
            If ht.Row <> mhot_r OrElse ht.Column <> mhot_c Then
                If mhot_r >= 0 Then RaiseEvent MouseLeaveCell(Me, New RowColEventArgs(mhot_r, mhot_c))
                mhot_r = ht.Row : mhot_c = ht.Column
                If mhot_r >= 0 Then OnMouseEnterCell(New RowColEventArgs(mhot_r, mhot_c))
                If e.Button = MouseButtons.Left AndAlso ht.Type = HitTestTypeEnum.Cell Then move_cursor(ht.Row, ht.Column, True)
            End If
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            If mhot_r >= 0 Then RaiseEvent MouseLeaveCell(Me, New RowColEventArgs(mhot_r, mhot_c))
            mhot_r = -1 : mhot_c = -1
            MyBase.OnMouseLeave(e)
        End Sub

        Protected Overridable Sub OnMouseEnterCell(ByVal e As RowColEventArgs)
            RaiseEvent MouseEnterCell(Me, e)
        End Sub

        Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
            MyBase.OnDoubleClick(e)
            If AllowEditing Then StartEditing()
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            Invalidate()
        End Sub
        Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
            MyBase.OnLostFocus(e)
            Invalidate()
        End Sub

        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Select Case keyData And Keys.KeyCode
                Case Keys.Up, Keys.Down, Keys.Left, Keys.Right, Keys.Enter
                    Return True
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function

        ' 高さ 0 の行は飛ばして次の行を探す
        Private Function next_row(ByVal r As Integer, ByVal d As Integer) As Integer
            Dim i As Integer = r + d
            Do While i >= Rows.Fixed AndAlso i < Rows.Count AndAlso Rows(i).HeightDisplay = 0
                i += d
            Loop
            Return i
        End Function

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.Handled Then Return
            Dim r As Integer = Row, c As Integer = Col
            ' Only the arrow keys, F2 and Enter are handled, so PageUp and PageDown do nothing
            ' here, unlike in C1FlexGrid.
            Select Case e.KeyCode
                Case Keys.Up : move_cursor(next_row(r, -1), c, e.Shift)
                Case Keys.Down : move_cursor(next_row(r, 1), c, e.Shift)
                Case Keys.Left : move_cursor(r, c - 1, e.Shift)
                Case Keys.Right : move_cursor(r, c + 1, e.Shift)
                Case Keys.F2 : If AllowEditing Then StartEditing()
                Case Keys.Enter : key_enter()
                Case Else : Return
            End Select
            e.Handled = True
        End Sub

        Private Sub key_enter()
            If KeyActionEnter = KeyActionEnum.MoveAcross Then
                If Col < Cols.Count - 1 Then move_cursor(Row, Col + 1, False) Else move_cursor(next_row(Row, 1), Cols.Fixed, False)
            ElseIf KeyActionEnter = KeyActionEnum.MoveDown Then
                move_cursor(next_row(Row, 1), Col, False)
            End If
        End Sub

        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If e.Handled OrElse Not AllowEditing OrElse Char.IsControl(e.KeyChar) Then Return
            StartEditing()
            Dim tb As TextBox = TryCast(meditor, TextBox)
            If tb IsNot Nothing Then
                tb.Text = e.KeyChar
                tb.SelectionStart = 1
            End If
            e.Handled = True
        End Sub
#End Region

#Region "編集"
        Public ReadOnly Property Editor As Control
            Get
                Return meditor
            End Get
        End Property

        ' カーソルのセルに編集用のテキストボックス（DataMap のある列はリスト）を置く
        Public Sub StartEditing()
            finish_edit(True)
            Dim r As Integer = Row, c As Integer = Col
            If r < 0 OrElse c < 0 OrElse IsCellFixed(r, c) Then Return
            move_cursor(r, c, False)
            Dim map As IDictionary = Cols(c).DataMap
            Dim st As CellStyle = effective_style(r, c)
            If map IsNot Nothing Then
                Dim cb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Font = st.Font}
                For Each v In map.Values
                    cb.Items.Add(v)
                Next
                cb.SelectedItem = display_text(r, c)
                meditor = cb
            Else
                meditor = New TextBox With {.Text = display_text(r, c), .Font = st.Font, .BorderStyle = System.Windows.Forms.BorderStyle.None}
                CType(meditor, TextBox).SelectAll()
            End If
            medit_r = r : medit_c = c
            Dim rc As Rectangle = cell_rect(r, c)
            meditor.SetBounds(rc.X + 1, rc.Y + 1, rc.Width - 2, rc.Height - 2)
            AddHandler meditor.KeyDown, AddressOf editor_KeyDown
            AddHandler meditor.Leave, AddressOf editor_Leave
            Controls.Add(meditor)
            meditor.Focus()
        End Sub

        Private Sub editor_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                finish_edit(True)
                key_enter()
            ElseIf e.KeyCode = Keys.Escape Then
                finish_edit(False)
            Else
                Return
            End If
            e.Handled = True
            e.SuppressKeyPress = True
        End Sub

        Private Sub editor_Leave(ByVal sender As Object, ByVal e As EventArgs)
            finish_edit(True)
        End Sub

        Private Sub finish_edit(ByVal commit As Boolean)
            If meditor Is Nothing Then Return
            Dim ed As Control = meditor, r As Integer = medit_r, c As Integer = medit_c
            If commit Then
                ' Setting Cancel in ValidateEdit here discards the typed text and still closes the
                ' editor. C1FlexGrid keeps the cell in edit mode instead.
                Dim ve As New ValidateEditEventArgs(r, c)
                RaiseEvent ValidateEdit(Me, ve)
                commit = Not ve.Cancel
            End If
            meditor = Nothing
            RaiseEvent LeaveEdit(Me, New RowColEventArgs(r, c))
            If commit Then
                Dim v As Object = ed.Text
                Dim map As IDictionary = Cols(c).DataMap
                Dim old As Object = GetData(r, c)
                If map IsNot Nothing Then
                    v = old
                    For Each k In map.Keys
                        If Equals(map(k), ed.Text) Then v = k
                    Next
                ElseIf old IsNot Nothing AndAlso Not TypeOf old Is String AndAlso TypeOf old Is IConvertible Then
                    Try
                        v = Convert.ChangeType(ed.Text, old.GetType)
                    Catch ex As Exception
                    End Try
                End If
                SetData(r, c, v)
                If AllowAddNew AndAlso r = Rows.Count - 1 Then Rows.Add()
                OnAfterEdit(New RowColEventArgs(r, c))
            End If
            RemoveHandler ed.Leave, AddressOf editor_Leave
            Controls.Remove(ed)
            ed.Dispose()
            Invalidate()
        End Sub

        Protected Overridable Sub OnAfterEdit(ByVal e As RowColEventArgs)
            RaiseEvent AfterEdit(Me, e)
        End Sub
#End Region
    End Class
End Namespace
