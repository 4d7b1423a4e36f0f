' Holds one layer of a face's layout: a list of clsLayoutField objects plus the settings used to
' render them, such as bounds, scale, dpi, background colour, culture and draw flags. The editor
' methods act on the fields whose SelectFlag is set. SelectedFields and FieldsAreaMM supply the
' selection and its bounding box, and the alignment, spacing and copy operations build on them.
' Search walks the list in a round-robin from a stored index, so repeated hits at one point cycle
' through overlapping fields. Disposing the layer disposes every field it holds, and the nested
' clsLayoutBlock does the same with its own list.
Imports System.ComponentModel

Namespace Luna
<Serializable()>
Public Class clsLayout
    Implements IDisposable

#Region "レイヤー"
    ''' <summary>
    ''' Marked XmlIgnore below, like the other render-time settings, so it is not written when the
    ''' layer is XML-serialized.
    ''' </summary>
    Private mface_index As Integer  '面の番号
    Private mlayer_index As clsLabel.enLayer    'レイヤー番号{Case 0 'なし ,1 '通常,2 '月・日 ,3 '最上面
    Private mvisible As Boolean         '表示有無
    ''' <summary>
    ''' The setter does no range check; the constructor starts it at 100.
    ''' </summary>
    Private mopacity As Integer         '不透明度(0～100%)
    ''' <summary>
    ''' The layer owns these fields: Dispose and Delete call Dispose on them.
    ''' </summary>
    Private mfields As List(Of clsLayoutField)
    Private mbounds As Rectangle         '描画範囲
    ''' <summary>
    ''' AdjustSpaceV/H divide mbounds by this to get the limit that moved positions are checked
    ''' against; the constructor sets (1,1) so the division has a non-zero divisor by default.
    ''' </summary>
    Private mscale As PointF              '描画スケール
    Private mdpi As SizeF                 '描画解像度
    Private mbackcolor As Color
    Private mculture As Globalization.CultureInfo
    ''' <summary>
    ''' DrawAll tests the ActualRect and Printing bits of this value.
    ''' </summary>
    Private mdraw_flag As clsLayoutField.enDrawFlag
    ''' <summary>
    ''' Kept between Search calls so the next search resumes after the last field examined.
    ''' </summary>
    Private msearch_index As Integer    '検索開始インデックス
    <Description("面のインデックス"), Category("レイヤー"), System.Xml.Serialization.XmlIgnore(), Browsable(False)>
    Public Property FaceIndex() As Integer
        Get
            Return mface_index
        End Get
        Set(ByVal value As Integer)
            mface_index = value
        End Set
    End Property


    <Description("レイヤー番号"), Category("レイヤー"), Browsable(False)>
    Public Property LayerIndex() As clsLabel.enLayer
        Get
            Return mlayer_index
        End Get
        Set(ByVal value As clsLabel.enLayer)
            mlayer_index = value
        End Set
    End Property
    <Description("不透明度(0～100%)"), Category("レイヤー"), Browsable(False)>
    Public Property Opacity As Integer
        Get
            Return mopacity
        End Get
        Set(value As Integer)
            mopacity = value
        End Set
    End Property
    <Description("表示有無"), Category("レイヤー"), Browsable(False)>
    Public Property Visible() As Boolean
        Get
            Return mvisible
        End Get
        Set(ByVal value As Boolean)
            mvisible = value
        End Set
    End Property


    ''' <summary>
    ''' XmlArrayItem names clsLayoutField as the element type so the serializer can read and write
    ''' the list items.
    ''' </summary>
    <Description("全フィールド(clsLayoutField)"), Category("レイヤー"), System.Xml.Serialization.XmlArrayItem(GetType(clsLayoutField)), Browsable(False)>
    Public Property Fields() As List(Of clsLayoutField)
        Get
            Return mfields
        End Get
        Set(ByVal value As List(Of clsLayoutField))
            mfields = value
        End Set
    End Property

    <Description("描画範囲"), Category("レイヤー"), System.Xml.Serialization.XmlIgnore(), Browsable(False)>
    Public Property Bounds As Rectangle
        Get
            Return mbounds
        End Get
        Set(ByVal value As Rectangle)
            mbounds = value
        End Set
    End Property
    <Description("描画スケール"), Category("レイヤー"), System.Xml.Serialization.XmlIgnore(), Browsable(False)>
    Public Property Scale As PointF
        Get
            Return mscale
        End Get
        Set(ByVal value As PointF)
            mscale = value
        End Set
    End Property
    <Description("描画解像度"), Category("レイヤー"), System.Xml.Serialization.XmlIgnore(), Browsable(False)>
    Public Property Dpi As SizeF
        Get
            Return mdpi
        End Get
        Set(ByVal value As SizeF)
            mdpi = value
        End Set
    End Property
    ''' <summary>
    ''' Auto-property; nothing in this class reads it.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore(), Browsable(False)>
    Public Property TargetDpi As Single
    <Description("描画背景色"), Category("レイヤー"), System.Xml.Serialization.XmlIgnore(), Browsable(False)>
    Public Property BackColor As Color
        Get
            Return mbackcolor
        End Get
        Set(value As Color)
            mbackcolor = value
        End Set
    End Property


    <Description("面ごとの国情報をレイアウトで参照するために保持する"), Category("レイヤー"), PropertyDisplayName("言語")> _
    <System.Xml.Serialization.XmlIgnore()> _
    <Browsable(False)> _
    Public Property Culture() As Globalization.CultureInfo
        Get
            Return mculture
        End Get
        Set(ByVal value As Globalization.CultureInfo)
            mculture = value
        End Set
    End Property

    <Description("描画フラグ"), Category("レイヤー"), System.Xml.Serialization.XmlIgnore(), Browsable(False)>
    Public Property DrawFlag As clsLayoutField.enDrawFlag
        Get
            Return mdraw_flag
        End Get
        Set(ByVal value As clsLayoutField.enDrawFlag)
            mdraw_flag = value
        End Set
    End Property
    ''' <summary>
    ''' Callers can set this to 0 to restart the Search cycle from the first field.
    ''' </summary>
    <Description("検索開始インデックス"), Category("レイヤー"), System.Xml.Serialization.XmlIgnore()> _
    Public Property SearchIndex As Integer
        Get
            Return msearch_index
        End Get
        Set(value As Integer)
            msearch_index = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Starts visible, fully opaque, with unit scale and an empty field list.
    ''' </summary>
    Public Sub New()
        mfields = New List(Of clsLayoutField)
        mvisible = True
        mopacity = 100
        mscale = New PointF(1, 1)
    End Sub

    Public Sub New(ByVal layer As clsLabel.enLayer)
        ' Runs the parameterless constructor first so the field list and defaults exist before the
        ' layer is set.
        Me.New()
        mlayer_index = layer
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The guard makes a second Dispose call do nothing; the fields are disposed only once.
        If Not Me.disposedValue Then
            If disposing Then
                For Each clsfld As clsLayoutField In mfields
                    clsfld.Dispose()
                Next
                ' Emptied after disposing so the layer no longer hands out disposed fields through
                ' Fields or Search.
                mfields.Clear()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    ''' <summary>
    ''' Tests at most Count fields, starting at msearch_index and wrapping to 0. Example: with 3
    ''' fields and index 1, it checks 1, then 2, then 0. If field 2 hits, it is returned and the
    ''' index becomes 3, so the next call wraps and starts at 0. It returns Nothing when the list is
    ''' empty or nothing visible contains pt.
    ''' </summary>
    Public Function Search(ByVal g As Graphics, ByVal pt As Point) As clsLayoutField
        Dim clstmp As clsLayoutField = Nothing
        For ii As Integer = 0 To mfields.Count - 1
            ' Checked inside the loop so an index left past the end, for example after deletions,
            ' wraps back to 0 before the list is indexed.
            If (Me.msearch_index >= mfields.Count) Then
                Me.msearch_index = 0
            End If
            Dim fld As clsLayoutField = mfields(Me.msearch_index)
            ' Advanced before the hit test, so the index also moves past the field being returned.
            msearch_index += 1
            If (fld.Visible AndAlso fld.PtInField(g, pt) = True) Then
                clstmp = fld
                Exit For
            End If
        Next
        Return clstmp
    End Function


#Region "レイアウトエディタ用メソッド"

    ''' <summary>
    ''' すべてのフィールドを描画
    ''' </summary>
    Public Function DrawAll(ByVal g As Graphics) As Integer
        ' Returns how many fields reported a successful Draw, not how many are in the list.
        Dim cnt As Integer = 0
        If (Nothing IsNot mfields) Then
            ' The graphics state is saved and restored so the unit and transform changes below do
            ' not leak to the caller.
            Dim gs As Drawing2D.GraphicsState = g.Save()
            ' Without the ActualRect bit, fields draw in pixels with an identity transform; with
            ' it, the caller's unit and transform apply.
            If (CBool(mdraw_flag And clsLayoutField.enDrawFlag.ActualRect) = False) Then
                g.PageUnit = GraphicsUnit.Pixel
                g.ResetTransform()
            End If

            For Each efld As clsLayoutField In mfields
                With efld
                    ' While printing, fields whose Print is False are skipped and not counted.
                    If (CBool(Me.DrawFlag And clsLayoutField.enDrawFlag.Printing)) Then
                        If (efld.Print = False) Then
                            Continue For
                        End If
                    End If

                    ' Passes this layer as the first argument, so a field draws with access to the
                    ' layer it belongs to.
                    If (efld.Draw(Me, g, Nothing)) Then
                        cnt += 1
                    End If
                End With
            Next
            g.Restore(gs)
        End If
        Return cnt
    End Function


    ''' <summary>
    ''' すべてを選択解除
    ''' </summary>
    ''' <remarks>選択解除されたフィールド数</remarks>
    Public Function SelectAll(ByVal sel As Boolean) As Integer
        ' Counts only fields whose flag actually changed. Example: with 5 fields and 2 already
        ' selected, SelectAll(True) returns 3. Passing False deselects.
        Dim cnt As Integer = 0
        For Each efld As clsLayoutField In mfields
            If (efld.SelectFlag <> sel) Then
                efld.SelectFlag = sel
                cnt += 1
            End If
        Next
        Return cnt
    End Function
    ''' <summary>
    ''' 選択逆転
    ''' </summary>
    ''' <returns>選択逆転数</returns>
    Public Function SelectRev() As Integer
        ' Every field is toggled, so the result always equals the field count.
        Dim cnt As Integer = 0

        For Each efld As clsLayoutField In mfields
            With efld
                .SelectFlag = Not (.SelectFlag)
                cnt += 1
            End With
        Next
        Return cnt
    End Function

    ''' <summary>
    ''' 選択されたフィールドを削除
    ''' </summary>
    ''' <remarks>削除されたフィールド数</remarks>
    Public Function Delete() As Integer
        Dim cnt As Integer = 0

        ' Runs backwards so RemoveAt does not shift the indexes still to be visited; selected but
        ' locked fields are kept.
        For ii As Integer = mfields.Count - 1 To 0 Step -1
            Dim efld As clsLayoutField = mfields(ii)
            With efld
                If (.SelectFlag) Then
                    If (.IsLocked = False) Then
                        ' Disposed before removal so its resources are released while the layer
                        ' still holds the only list reference.
                        mfields(ii).Dispose()
                        mfields.RemoveAt(ii)
                        cnt += 1
                    End If
                End If
            End With
        Next
        Return cnt
    End Function

    ''' <summary>
    ''' フィールドのグループ化(なし)
    ''' </summary>
    Public Function Group(ByVal flag As Boolean) As Integer
        Dim cnt As Integer = 0
        If (flag AndAlso Me.SelectedCount > 1) Then
        End If
        Return cnt
    End Function


    ''' <summary>
    ''' フィールドの水平方向配置
    ''' </summary>
    Public Function AlignmentH(ByVal typ As clsLayoutFormat.enAlignment, ByVal rc As RectangleF, ByRef pt As PointF) As Integer
        ' The target position comes from the selection's bounding box and falls back to the edge
        ' or centre of rc when it lies outside rc. Example: selection spans 10..50 and rc spans
        ' 0..100. LeftCenter gives pos 10, and CenterCenter gives pos 30. Any other typ leaves pos
        ' at 0 and moves no field, but each field is still flagged and counted.
        Dim cnt As Integer = 0
        Dim rcf As RectangleF = Me.FieldsAreaMM
        Dim pos As Single = 0
        Select Case typ
            Case clsLayoutFormat.enAlignment.LeftCenter
                pos = rcf.Left
                If (pos < rc.Left OrElse pos > rc.Right) Then
                    pos = rc.Left
                End If
            Case clsLayoutFormat.enAlignment.CenterCenter
                pos = rcf.Left + rcf.Width / 2
                If (pos < rc.Left OrElse pos > rc.Right) Then
                    pos = rc.Left + rc.Width / 2
                End If
            Case clsLayoutFormat.enAlignment.RightCenter
                pos = rcf.Right
                If (pos < rc.Left OrElse pos > rc.Right) Then
                    pos = rc.Right
                End If
        End Select
        ' The rounded box is used only for the point reported back through pt.
        rcf = Rectangle.Round(rcf)

        For Each efld As clsLayoutField In SelectedFields()
            With efld
                ' This is the field's X offset from its outer area, rounded. Example: X 12 and
                ' area left 10 give 2. With CenterCenter, pos 30 and area width 8, the new X is
                ' 30-4+2 = 28.
                Dim pos1 As Single = CSng(Math.Round(.X - .AreaOutsideMM.X, 0))
                Select Case typ
                    Case clsLayoutFormat.enAlignment.LeftCenter
                        .X = pos + pos1
                    Case clsLayoutFormat.enAlignment.CenterCenter
                        .X = pos - .AreaOutsideMM.Width / 2 + pos1
                    Case clsLayoutFormat.enAlignment.RightCenter
                        .X = pos - .AreaOutsideMM.Width + pos1
                End Select
                .UpdateFlag = True
                cnt += 1
            End With
        Next
        ' pt receives the alignment line and the middle of the rounded selection on the other
        ' axis.
        pt.X = pos
        pt.Y = rcf.Y + rcf.Height / 2
        Return cnt
    End Function
    ''' <summary>
    ''' フィールドの垂直方向配置
    ''' </summary>
    Public Function AlignmentV(ByVal typ As clsLayoutFormat.enAlignment, ByVal rc As RectangleF, ByRef pt As PointF) As Integer
        ' Mirrors AlignmentH on the vertical axis, using CenterTop, CenterCenter and CenterBottom,
        ' with the same fallback to rc.
        Dim cnt As Integer = 0
        Dim rcf As RectangleF = Me.FieldsAreaMM
        Dim pos As Single = 0
        Select Case typ
            Case clsLayoutFormat.enAlignment.CenterTop
                pos = rcf.Top
                If (pos < rc.Top OrElse pos > rc.Bottom) Then
                    pos = rc.Top
                End If
            Case clsLayoutFormat.enAlignment.CenterCenter
                pos = rcf.Top + rcf.Height / 2
                If (pos < rc.Top OrElse pos > rc.Bottom) Then
                    pos = rc.Top + rc.Height / 2
                End If
            Case clsLayoutFormat.enAlignment.CenterBottom
                pos = rcf.Bottom
                If (pos < rc.Top OrElse pos > rc.Bottom) Then
                    pos = rc.Bottom
                End If
        End Select
        rcf = Rectangle.Round(rcf)

        For Each efld As clsLayoutField In SelectedFields()
            With efld
                Dim pos1 As Single = CSng(Math.Round(.Y - .AreaOutsideMM.Y, 0))
                Select Case typ
                    Case clsLayoutFormat.enAlignment.CenterTop
                        .Y = pos + pos1
                    Case clsLayoutFormat.enAlignment.CenterCenter
                        .Y = pos - .AreaOutsideMM.Height / 2 + pos1
                    Case clsLayoutFormat.enAlignment.CenterBottom
                        .Y = pos - .AreaOutsideMM.Height + pos1
                End Select
                .UpdateFlag = True
                cnt += 1
            End With
        Next
        ' Here pt.Y is the alignment line, and pt.X is the horizontal middle of the rounded
        ' selection.
        pt.Y = pos
        pt.X = rcf.X + rcf.Width / 2
        Return cnt
    End Function
    ''' <summary>
    ''' フィールドの縦間の自動調整(間隔揃え)
    ''' </summary>
    ''' <remarks>移動されたフィールド数</remarks>
    Public Function AdjustSpaceV(ByVal gap As Single) As Integer
        ' Needs at least two selected fields. The top field stays put and each next field's top is
        ' placed at the previous top plus its height plus gap. Example: tops 10 (h5), 20 (h4), 30
        ' (h8) with gap 2 become 10, 17 and 23.
        Dim cnt As Integer = 0
        Dim cnt1 As Integer = Me.SelectedCount
        If (cnt1 > 1) Then
            Dim efld As clsLayoutField() = SelectedFields.ToArray()
            Array.Sort(efld, New cls_field_sort_top)
            Dim tp As Single = efld(0).AreaOutsideMM.Top
            For Each fld As clsLayoutField In efld
                With fld
                    ' Stops with a message once a top would reach the layer height divided by
                    ' scale; fields already moved keep their new places and are counted.
                    If (tp >= mbounds.Height / mscale.Y) Then
                        MsgBox(clsMessage.Text("移動後の座標がパターンのサイズを超えます"), MsgBoxStyle.Critical, clsMessage.Text("縦間隔揃え"))
                        Exit For
                    End If
                    ' Keeps the field's own offset between Location.Y and its outer-area top, so
                    ' only the outer area is lined up.
                    .Location = New PointF(.Location.X, tp + (.Location.Y - .AreaOutsideMM.Top))
                    tp += .AreaOutsideMM.Height + gap
                    .UpdateFlag = True
                    cnt += 1
                End With
            Next
        End If
        Return cnt
    End Function
    ''' <summary>
    ''' フィールドの横間の自動調整(間隔揃え)
    ''' </summary>
    ''' <remarks>移動されたフィールド数</remarks>
    Public Function AdjustSpaceH(ByVal gap As Single) As Integer
        ' Horizontal twin of AdjustSpaceV: fields are sorted by left edge and packed rightwards
        ' with gap between outer areas.
        Dim cnt As Integer = 0
        Dim cnt1 As Integer = Me.SelectedCount
        If (cnt1 > 1) Then
            Dim efld As clsLayoutField() = SelectedFields.ToArray()
            Array.Sort(efld, New cls_field_sort_left)
            Dim lf As Single = efld(0).AreaOutsideMM.Left
            For Each fld As clsLayoutField In efld
                With fld
                    ' Compares against the layer width divided by the X scale and aborts the
                    ' remaining moves with a message.
                    If (lf >= mbounds.Width / mscale.X) Then
                        MsgBox(clsMessage.Text("移動後の座標がパターンのサイズを超えます"), MsgBoxStyle.Critical, clsMessage.Text("横間隔揃え"))
                        Exit For
                    End If
                    .Location = New PointF(lf + (.Location.X - .AreaOutsideMM.Left), .Location.Y)
                    lf += .AreaOutsideMM.Width + gap
                    .UpdateFlag = True
                    cnt += 1
                End With
            Next
        End If
        Return cnt
    End Function

    ''' <summary>
    ''' フィールドの回転(印字方向)
    ''' </summary>
    Public Function RotateDirection(ByVal siz As SizeF, ByVal dir As clsPrinterInfo.enPrinterDirection) As Integer
        ' Turns all non-Empty fields, not just selected ones, by a quarter, half or three-quarter
        ' turn within siz. Example: siz 100x60 and location (10,20) become (80,10) at +90, (90,40)
        ' at +180, or (20,50) at +270. A dir outside these three cases moves nothing but still
        ' counts each field.
        Dim cnt As Integer = 0
        For Each efld As clsLayoutField In mfields
            With efld
                If (.Type <> clsLayoutField.enFieldType.Empty) Then
                    Select Case dir
                        Case clsPrinterInfo.enPrinterDirection.Dir1
                            Dim pt As PointF = .Location
                            .Location = New PointF(siz.Width - pt.Y, pt.X)
                            ' Mod 360 keeps the angle below 360 after the addition.
                            .Angle = (.Angle + 90) Mod 360
                            .UpdateFlag = True
                        Case clsPrinterInfo.enPrinterDirection.Dir2
                            Dim pt As PointF = .Location
                            .Location = New PointF(siz.Width - pt.X, siz.Height - pt.Y)
                            .Angle = (.Angle + 180) Mod 360
                            .UpdateFlag = True
                        Case clsPrinterInfo.enPrinterDirection.Dir3
                            Dim pt As PointF = .Location
                            .Location = New PointF(pt.Y, siz.Height - pt.X)
                            .Angle = (.Angle + 270) Mod 360
                            .UpdateFlag = True
                    End Select
                    cnt += 1
                End If
            End With
        Next
        Return cnt
    End Function

    ''' <summary>
    ''' Non-generic comparer for Array.Sort, ordering by outer-area top; Math.Sign turns the float
    ''' difference into -1, 0 or 1.
    ''' </summary>
    Private Class cls_field_sort_top
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim clsX As clsLayoutField = CType(x, clsLayoutField)
            Dim clsY As clsLayoutField = CType(y, clsLayoutField)
            Return Math.Sign(clsX.AreaOutsideMM.Top - clsY.AreaOutsideMM.Top)
        End Function
    End Class
    ''' <summary>
    ''' Same as above, but orders by outer-area left edge, for AdjustSpaceH.
    ''' </summary>
    Private Class cls_field_sort_left
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim clsX As clsLayoutField = CType(x, clsLayoutField)
            Dim clsY As clsLayoutField = CType(y, clsLayoutField)
            Return Math.Sign(clsX.AreaOutsideMM.Left - clsY.AreaOutsideMM.Left)
        End Function

    End Class


    ''' <summary>
    ''' Returns Nothing when the list is missing or idx is not below Count; only the upper bound is
    ''' tested before indexing.
    ''' </summary>
    Public Function Field(ByVal idx As Integer) As clsLayoutField
        Dim clstmp As clsLayoutField = Nothing
        If (Nothing IsNot mfields) Then
            If (mfields.Count > idx) Then
                clstmp = mfields(idx)
            End If
        End If
        Return clstmp
    End Function
    ''' <summary>
    ''' Exact name match is tried first, then, if wcard is set, VB Like patterns such as * and ?. A
    ''' field is added at most once, and the results keep list order.
    ''' </summary>
    Public Function SearchFields(ByVal fnames() As String, Optional ByVal wcard As Boolean = False) As List(Of clsLayoutField)
        Dim clstmp As New List(Of clsLayoutField)
        For Each efld As clsLayoutField In mfields
            '完全一致
            If (fnames.Contains(efld.Name)) Then
                clstmp.Add(efld)
            Else
                'ワイルドカード検索
                If (wcard) Then
                    For Each strw As String In fnames
                        If (efld.Name Like strw) Then
                            clstmp.Add(efld)
                            Exit For
                        End If
                    Next
                End If
            End If
        Next
        Return clstmp
    End Function

    Public Function SelectedCount() As Integer
        Dim cnt As Integer = 0
        For Each efld As clsLayoutField In mfields
            If (efld.SelectFlag) Then
                cnt += 1
            End If
        Next
        Return cnt
    End Function
    ''' <summary>
    ''' Returns a new list holding the same field objects, in list order; editing them edits the
    ''' layer's fields.
    ''' </summary>
    Public Function SelectedFields() As List(Of clsLayoutField)
        Dim clstmp As New List(Of clsLayoutField)
        For Each efld As clsLayoutField In mfields
            If (efld.SelectFlag) Then
                clstmp.Add(efld)
            End If
        Next
        Return clstmp
    End Function
    ''' <summary>
    ''' 選択フィールド
    ''' </summary>
    Public Function SelectedFields(ByVal flock As Boolean) As List(Of clsLayoutField)
        ' flock picks which selected fields are returned: True keeps only locked ones, False only
        ' unlocked ones.
        Dim clstmp As New List(Of clsLayoutField)
        For Each efld As clsLayoutField In mfields
            With efld
                If (.SelectFlag AndAlso .IsLocked = flock) Then
                    clstmp.Add(efld)
                End If
            End With
        Next
        Return clstmp
    End Function
    ''' <summary>
    ''' 選択フィールドのコピーを生成
    ''' </summary>
    ''' <param name="ofs">特定の座標を対象にする場合</param>
    ''' <param name="sel_flag">選択状態を引き継ぐ場合</param>
    ''' <param name="upd_flag">更新フラグを引き継ぐ場合</param>
    Public Function SelectedFields(ByVal flock As Boolean, ByVal ofs As SizeF, Optional ByVal sel_flag As Boolean = False, Optional ByVal upd_flag As Boolean = False) As List(Of clsLayoutField)
        ' Builds duplicates of the matching selected fields, shifted by ofs. The originals are
        ' untouched, and the copies are not added to the layer.
        Dim clsdup As clsLayoutField
        Dim clstmp As New List(Of clsLayoutField)
        For Each efld As clsLayoutField In mfields
            With efld
                If (.SelectFlag AndAlso .IsLocked = flock) Then
                    clsdup = efld.Duplicate
                    With clsdup
                        .Location = PointF.Add(.Location, ofs)
                        .SelectFlag = sel_flag
                        .UpdateFlag = upd_flag
                        Dim pt As PointF = efld.AreaOutsideMM.Location
                        ' The copy's outer area is set from the original's outer area moved by
                        ' ofs, so it matches the shifted location.
                        .AreaOutsideMM = New RectangleF(PointF.Add(pt, ofs), efld.AreaOutsideMM.Size)
                    End With
                    clstmp.Add(clsdup)
                End If
            End With
        Next
        Return clstmp
    End Function
    ''' <summary>
    ''' Union of the selected fields' outer areas; RectangleF.Empty when nothing is selected.
    ''' </summary>
    Public Function FieldsAreaMM() As RectangleF
        Return Me.FieldsAreaMM(SelectedFields)
    End Function

    Public Function FieldsAreaMM(ByVal fields As List(Of clsLayoutField)) As RectangleF
        Dim rc As RectangleF = RectangleF.Empty
        For Each efld As clsLayoutField In fields
            With efld
                ' While the running box is still empty (zero width or height), the next area
                ' replaces it instead of being unioned with it.
                If (rc.IsEmpty) Then
                    rc = .AreaOutsideMM
                Else
                    rc = RectangleF.Union(rc, .AreaOutsideMM)
                End If
            End With
        Next
        Return rc
    End Function
#End Region


    ''' <summary>
    ''' Holds a size and its own field list, owned the same way as the layer's list.
    ''' </summary>
    Public Class clsLayoutBlock
        Implements IDisposable
        Private msize As SizeF = SizeF.Empty
        Private mfields As List(Of clsLayoutField) = New List(Of clsLayoutField)
        Public Property Size As SizeF
            Get
                Return msize
            End Get
            Set(ByVal value As SizeF)
                msize = value
            End Set
        End Property
        Public Property Fields As List(Of clsLayoutField)
            Get
                Return mfields
            End Get
            Set(ByVal value As List(Of clsLayoutField))
                mfields = value
            End Set
        End Property


#Region "IDisposable Support"
        Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If mfields IsNot Nothing Then
                        For Each clsfld As clsLayoutField In mfields
                            clsfld.Dispose()
                        Next
                        ' The list is set to Nothing after disposal, so Fields returns Nothing
                        ' afterwards.
                        mfields = Nothing
                    End If
                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Visual Basic によってこのコードが追加されました。正しい実装を利用して、破棄可能パターンを実装してください。
        Public Sub Dispose() Implements IDisposable.Dispose
            ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
#End Region

    End Class
End Class
End Namespace
