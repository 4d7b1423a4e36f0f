Namespace Luna
''' <summary>
''' レイアウト表示コントロール
''' </summary>
''' <remarks>パターンの1つの面を指定の解像度で表示、印刷イメージ、サムネイルに描画する</remarks>
Public Class ctlLayout
    Inherits UserControl

    ''' <summary>
    ''' レイアウト表示の設定(面ごとにシリアライズして保存)
    ''' </summary>
    <Serializable()> _
    Public Class ctlLayoutInfo
        ''' <summary>
        ''' Smoothing and text hint used both for painting and for bitmaps; each face keeps its own
        ''' instance through LayoutSetting.
        ''' </summary>
        Public Property SmoothingMode As Drawing2D.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Public Property TextRenderingHint As Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
    End Class

    '描画フラグ
    Private Const DRAW_BASE As clsLayoutField.enDrawFlag = clsLayoutField.enDrawFlag.AntiAlias Or clsLayoutField.enDrawFlag.Draw Or _
        clsLayoutField.enDrawFlag.Escape Or clsLayoutField.enDrawFlag.Grid Or clsLayoutField.enDrawFlag.MeasureString
    ''' <summary>
    ''' DRAW_IMAGE adds Field and NoHandle to the screen flags and is used for print images,
    ''' thumbnails and drag previews.
    ''' </summary>
    Private Const DRAW_IMAGE As clsLayoutField.enDrawFlag = DRAW_BASE Or clsLayoutField.enDrawFlag.Field Or clsLayoutField.enDrawFlag.NoHandle

    Private mlabel As clsLabel = Nothing
    Private mface As Integer = 0
    ''' <summary>
    ''' Starts at 96 dpi; while autosize is on, fit_dpi replaces it from the control size.
    ''' </summary>
    Private mdpi As New SizeF(96, 96)
    Private mautosize As Boolean = True
    Private minfo As New ctlLayoutInfo
    ''' <summary>
    ''' make_image and SelectedDragObject also set this after drawing into a bitmap, since they
    ''' leave the layers set up for that bitmap.
    ''' </summary>
    Private mredraw As Boolean = True      '次の描画でフィールドを描き直す
    Private mdrag As Boolean = False       '選択フィールドを押している(ドラッグで移動)
    Private mdrag_start As Point            'ドラッグの開始位置
    ''' <summary>
    ''' Offset already applied during the current drag, so each move adds only the difference to the
    ''' new total.
    ''' </summary>
    Private mdrag_ofs As SizeF = SizeF.Empty    '移動した量(mm)
    Private mdrag_hit As clsLayoutField = Nothing   '選択済みで押したフィールド(動かさずに離せばこれだけを選択)

#Region "構築"
    Public Sub New()
        MyBase.New()
        ' DoubleBuffered paints through an off-screen buffer; AllowDrop lets OnDragDrop receive
        ' fields.
        Me.DoubleBuffered = True
        Me.AllowDrop = True
    End Sub

    ''' <summary>
    ''' 印刷用
    ''' </summary>
    Public Sub New(ByVal label As clsLabel, ByVal face As Integer, ByVal dpi As SizeF)
        Me.New()
        ' Autosize is turned off before Label is set, so LayoutUpdate sizes the control to the
        ' face at the given dpi instead of fitting the dpi to the control.
        mautosize = False
        mdpi = dpi
        Me.Label = label
        Me.ActiveFaceIndex = face
    End Sub
#End Region

#Region "プロパティ"
    Public Property Label() As clsLabel
        Get
            Return mlabel
        End Get
        Set(ByVal value As clsLabel)
            mlabel = value
            mface = 0
            Dim f As clsLabel.clsLabelFace = ActiveFace()
            ' Face 0's saved setting, if any, becomes minfo before ActiveFaceIndex runs, so faces
            ' without a setting then receive this same instance.
            If f IsNot Nothing AndAlso f.LayoutSetting IsNot Nothing Then minfo = f.LayoutSetting
            ActiveFaceIndex = 0
        End Set
    End Property

    Public Property ActiveFaceIndex() As Integer
        Get
            Return mface
        End Get
        Set(ByVal value As Integer)
            mface = value
            Dim f As clsLabel.clsLabelFace = ActiveFace()
            ' A face without its own setting gets the current minfo by reference, so later changes
            ' made through Info apply to it too.
            If f IsNot Nothing AndAlso f.LayoutSetting Is Nothing Then f.LayoutSetting = minfo
            LayoutUpdate(False)
        End Set
    End Property

    Public Function ActiveFace() As clsLabel.clsLabelFace
        ' Nothing when there is no label or the index is out of range, e.g. index 2 on a two-face
        ' label.
        If mlabel Is Nothing OrElse mface < 0 OrElse mface >= mlabel.LabelFaceCount Then Return Nothing
        Return mlabel(mface)
    End Function

    ''' <summary>
    ''' 表示中の面のレイヤー
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal layer As clsLabel.enLayer) As clsLayout
        Get
            ' Needs a face to be shown; callers check ActiveFace first.
            Return ActiveFace()(layer)
        End Get
    End Property

    ''' <summary>
    ''' True=コントロールの大きさに合わせて解像度を決める
    ''' </summary>
    Public Property LayoutAutosize() As Boolean
        Get
            Return mautosize
        End Get
        Set(ByVal value As Boolean)
            mautosize = value
            LayoutUpdate(False)
        End Set
    End Property

    Public Property LayoutDPI() As SizeF
        Get
            Return mdpi
        End Get
        Set(ByVal value As SizeF)
            mdpi = value
            LayoutUpdate(False)
        End Set
    End Property

    ''' <summary>
    ''' 縦横共通の解像度
    ''' </summary>
    Public Property LayoutDPICommon() As Single
        Get
            Return mdpi.Width
        End Get
        Set(ByVal value As Single)
            ' Goes through LayoutDPI so the display is updated.
            LayoutDPI = New SizeF(value, value)
        End Set
    End Property

    ''' <summary>
    ''' 面の描画範囲(ピクセル、原点0,0)
    ''' </summary>
    Public ReadOnly Property LayoutBounds() As Rectangle
        Get
            Dim f As clsLabel.clsLabelFace = ActiveFace()
            If f Is Nothing Then Return Rectangle.Empty
            ' Face size in mm converted at mdpi, e.g. a 100 × 50 mm face at 96 dpi gives about 378
            ' × 189 px.
            Return New Rectangle(Point.Empty, clsPrinter.MmToPixel(mdpi, f.Size))
        End Get
    End Property

    Public ReadOnly Property Info() As ctlLayoutInfo
        Get
            Return minfo
        End Get
    End Property
#End Region

#Region "描画"
    ''' <summary>
    ''' 各レイヤーに描画範囲、スケール、解像度などを設定
    ''' </summary>
    Public Sub LayerSetup(ByVal rc As Rectangle, ByVal flag As clsLayoutField.enDrawFlag)
        Dim f As clsLabel.clsLabelFace = ActiveFace()
        If f Is Nothing Then Return
        For Each lay As clsLayout In f.Layers
            With lay
                .FaceIndex = mface
                .Bounds = rc
                ' Scale is pixels per mm: at 96 dpi, 96 / 25.4 ≈ 3.78.
                .Scale = New PointF(mdpi.Width / 25.4F, mdpi.Height / 25.4F)
                .Dpi = mdpi
                .TargetDpi = mlabel.TargetDpi()
                .BackColor = f.BackColor
                ' The face's culture wins; a face with none uses the label's culture.
                .Culture = If(f.Culture, mlabel.LabelInfo.Culture)
                .DrawFlag = flag
            End With
        Next
    End Sub

    ''' <summary>
    ''' 表示するレイヤーを下から順に描画
    ''' </summary>
    Public Function LayerDraw(ByVal g As Graphics, ByVal rc As Rectangle, ByVal flag As clsLayoutField.enDrawFlag) As Integer
        Dim cnt As Integer = 0
        Dim f As clsLabel.clsLabelFace = ActiveFace()
        If f Is Nothing Then Return cnt
        For Each lay As clsLayout In f.Layers
            ' Hidden layers are skipped; the result is the sum of DrawAll over the visible layers.
            If lay.Visible Then cnt += lay.DrawAll(g)
        Next
        Return cnt
    End Function

    ''' <summary>
    ''' 表示を更新
    ''' </summary>
    ''' <param name="all">True=すべてのフィールドを更新</param>
    Public Sub LayoutUpdate(ByVal all As Boolean)
        Dim f As clsLabel.clsLabelFace = ActiveFace()
        If f Is Nothing Then Return
        ' all marks every field of every layer for update, including hidden layers.
        If all Then
            For Each lay As clsLayout In f.Layers
                For Each fld As clsLayoutField In lay.Fields
                    fld.UpdateFlag = True
                Next
            Next
        End If
        mredraw = True
        ' With autosize the dpi follows the control; without it the control takes the face's pixel
        ' size, as the print constructor needs.
        If mautosize Then
            fit_dpi()
        Else
            Me.Size = LayoutBounds.Size
        End If
        Invalidate()
    End Sub

    ''' <summary>
    ''' 印刷用に各フィールドのイメージを作る
    ''' </summary>
    ''' <param name="bgvisible">背景レイヤーを印刷する</param>
    Public Sub LayoutMakePrintImage(ByVal bgvisible As Boolean)
        If ActiveFace() Is Nothing Then Return
        ' Background layers follow bgvisible and grid and guide are hidden; these visibility
        ' settings remain on the layers afterwards.
        Me(clsLabel.enLayer.BackGroundImage).Visible = bgvisible
        Me(clsLabel.enLayer.BackGroundMask).Visible = bgvisible
        Me(clsLabel.enLayer.Grid).Visible = False
        Me(clsLabel.enLayer.Guide).Visible = False
        ' Only the drawing matters here: every field is drawn with the Printing flag, and the
        ' bitmap is discarded at once.
        Using bmp As Bitmap = make_image(DRAW_IMAGE Or clsLayoutField.enDrawFlag.Printing)
        End Using
    End Sub

    ''' <summary>
    ''' 面のイメージをファイルに保存(形式は拡張子、既定はJPEG)
    ''' </summary>
    Public Function LayoutThumbnail(ByVal fn As String) As Boolean
        If ActiveFace() Is Nothing Then Return False
        Using bmp As Bitmap = make_image(DRAW_IMAGE)
            ' The format comes from the extension; when ImageExtToFormat returns Nothing, JPEG is
            ' used.
            bmp.Save(fn, If(modImage.ImageExtToFormat(fn), Imaging.ImageFormat.Jpeg))
        End Using
        Return True
    End Function

    Private Function make_image(ByVal flag As clsLayoutField.enDrawFlag) As Bitmap
        Dim rc As Rectangle = LayoutBounds
        ' Width and height are kept at least 1, since Bitmap rejects a zero size, e.g. for an
        ' empty face.
        Dim bmp As New Bitmap(Math.Max(rc.Width, 1), Math.Max(rc.Height, 1))
        ' The bitmap carries the layout dpi, so a saved image keeps the face's physical size.
        bmp.SetResolution(mdpi.Width, mdpi.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = minfo.SmoothingMode
            g.TextRenderingHint = minfo.TextRenderingHint
            g.Clear(ActiveFace().BackColor)
            LayerSetup(rc, flag)
            LayerDraw(g, rc, flag)
        End Using
        ' The layers were set up for the bitmap, so the next paint must draw the fields again for
        ' the screen.
        mredraw = True
        Return bmp
    End Function

    Private Sub fit_dpi()
        Dim f As clsLabel.clsLabelFace = ActiveFace()
        ' Needs a face; nothing changes when the face or client size is zero or negative, which
        ' avoids dividing by zero and a zero dpi.
        If f.Size.Width <= 0 OrElse f.Size.Height <= 0 OrElse ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Return
        ' The smaller fit is used so the whole face shows: a 100 × 50 mm face in a 400 × 300 px
        ' client gives min(4, 6) × 25.4 = 101.6 dpi.
        Dim d As Single = Math.Min(ClientSize.Width / f.Size.Width, ClientSize.Height / f.Size.Height) * 25.4F
        mdpi = New SizeF(d, d)
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        If mautosize AndAlso ActiveFace() IsNot Nothing Then
            fit_dpi()
            mredraw = True
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim f As clsLabel.clsLabelFace = ActiveFace()
        If f Is Nothing Then Return
        Dim rc As Rectangle = LayoutBounds
        Dim flag As clsLayoutField.enDrawFlag = DRAW_BASE
        ' Field is added only after LayoutUpdate, a resize or bitmap drawing; other paints, such
        ' as after a selection change, pass DRAW_BASE alone.
        If mredraw Then flag = flag Or clsLayoutField.enDrawFlag.Field
        mredraw = False
        With e.Graphics
            .SmoothingMode = minfo.SmoothingMode
            .TextRenderingHint = minfo.TextRenderingHint
            Using br As New SolidBrush(f.BackColor)
                ' Only the face's bounds are filled; the rest of the control keeps the control's
                ' own background.
                .FillRectangle(br, rc)
            End Using
        End With
        ' Layers are set up on every paint, since bitmap drawing may have left other bounds and
        ' dpi on them.
        LayerSetup(rc, flag)
        LayerDraw(e.Graphics, rc, flag)
    End Sub
#End Region

#Region "選択とドロップ"
    ''' <summary>
    ''' クリックしたフィールドを選択(Ctrlで追加・解除)、選択済みのフィールドを押したときは選択のままドラッグで移動
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left OrElse ActiveFace() Is Nothing Then Return
        Dim ctrl As Boolean = (Control.ModifierKeys And Keys.Control) <> 0
        Dim hit As clsLayoutField = Nothing
        Using g As Graphics = CreateGraphics()
            ' Searches from the top layer down to Layout, so where fields overlap the one on the
            ' higher layer is hit.
            For layer As clsLabel.enLayer = clsLabel.enLayer.Layout4 To clsLabel.enLayer.Layout Step -1
                If Me(layer).Visible Then hit = Me(layer).Search(g, e.Location)
                If hit IsNot Nothing Then Exit For
            Next
        End Using
        ' Set only for a plain click on an already selected field: the selection is kept so the
        ' group can be dragged, and OnMouseUp narrows it to this field if nothing moved.
        mdrag_hit = If(Not ctrl AndAlso hit IsNot Nothing AndAlso hit.SelectFlag, hit, Nothing)
        ' A plain click on empty space or on an unselected field clears all selections first.
        If Not ctrl AndAlso mdrag_hit Is Nothing Then
            For layer As clsLabel.enLayer = clsLabel.enLayer.Layout To clsLabel.enLayer.Layout4
                Me(layer).SelectAll(False)
            Next
        End If
        ' Ctrl on a selected field deselects it; every other hit ends up selected.
        If hit IsNot Nothing Then hit.SelectFlag = Not (ctrl AndAlso hit.SelectFlag)
        ' A drag only starts when the pressed field is selected after the click.
        mdrag = hit IsNot Nothing AndAlso hit.SelectFlag
        mdrag_start = e.Location
        mdrag_ofs = SizeF.Empty
        Invalidate()
    End Sub

    ''' <summary>
    ''' ドラッグ：選択フィールド(ロックされていないもの)をポインタの移動量(mm)だけ動かす。
    ''' 見えているレイアウトの外に出たら元の位置に戻し、選択フィールドのコピーをドラッグする(ツールボックスへ)
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not mdrag OrElse e.Button <> MouseButtons.Left Then Return
        ' vis is the part of the control that shows inside the parent's client area.
        Dim vis As Rectangle = If(Parent Is Nothing, ClientRectangle, Rectangle.Intersect(ClientRectangle, RectangleToClient(Parent.RectangleToScreen(Parent.ClientRectangle))))
        ' Pointer movement converted to mm, e.g. 96 px at 96 dpi is 25.4 mm.
        Dim ofs As New SizeF((e.X - mdrag_start.X) * 25.4F / mdpi.Width, (e.Y - mdrag_start.Y) * 25.4F / mdpi.Height)
        ' Outside vis the total offset becomes zero, which moves the fields back to where the drag
        ' started.
        If Not vis.Contains(e.Location) Then ofs = SizeF.Empty
        For layer As clsLabel.enLayer = clsLabel.enLayer.Layout To clsLabel.enLayer.Layout4
            For Each fld As clsLayoutField In Me(layer).SelectedFields(False)
                ' Each move applies only ofs - mdrag_ofs, e.g. a 3 mm total after 2 mm already
                ' applied moves the fields 1 mm more.
                fld.Location = PointF.Add(fld.Location, ofs - mdrag_ofs)
            Next
        Next
        mdrag_ofs = ofs
        Invalidate()
        If vis.Contains(e.Location) Then Return
        mdrag = False
        mdrag_hit = Nothing
        ' The fields are already back at their start, so the dragged copy is built from the
        ' original positions; DoDragDrop returns only when the drop ends.
        DoDragDrop(SelectedDragObject(), DragDropEffects.Copy)
    End Sub

    ''' <summary>
    ''' 動かしたら1回のUndoに保存、動かさずに離したら押したフィールドだけを選択
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        ' A drag that moved the fields marks the label edited; a press that ends with no offset
        ' goes to the next branch.
        If mdrag AndAlso Not mdrag_ofs.IsEmpty Then
            mlabel.EditFlag = True
        ElseIf mdrag_hit IsNot Nothing Then
            For layer As clsLabel.enLayer = clsLabel.enLayer.Layout To clsLabel.enLayer.Layout4
                Me(layer).SelectAll(False)
            Next
            mdrag_hit.SelectFlag = True
            Invalidate()
        End If
        mdrag = False
        mdrag_hit = Nothing
        MyBase.OnMouseUp(e)     'この後でプロパティに新しい位置を表示
    End Sub

    ''' <summary>
    ''' すべてのレイヤーの選択フィールド
    ''' </summary>
    Public Function SelectedFields() As List(Of clsLayoutField)
        Dim sel As New List(Of clsLayoutField)
        For layer As clsLabel.enLayer = clsLabel.enLayer.Layout To clsLabel.enLayer.Layout4
            sel.AddRange(Me(layer).SelectedFields())
        Next
        Return sel
    End Function

    ''' <summary>
    ''' 選択フィールドのコピー(外接矩形の左上を原点に)とそのプレビュー画像(表示の解像度)をドラッグするオブジェクトにする
    ''' </summary>
    Public Function SelectedDragObject() As clsDragDropObject
        make_image(DRAW_IMAGE).Dispose()    '外接矩形(AreaOutsideMM)を今の位置で測り直す(動かした後はまだ描かれていない)
        ' rc is the bounding box in mm of all selected fields, measured through the Layout layer.
        Dim rc As RectangleF = Me(clsLabel.enLayer.Layout).FieldsAreaMM(SelectedFields())
        Dim flds As New List(Of clsLayoutField)
        For layer As clsLabel.enLayer = clsLabel.enLayer.Layout To clsLabel.enLayer.Layout4
            ' Copies are shifted by -rc.X, -rc.Y so the box's top-left becomes 0,0: a field at
            ' 30,20 in a box starting at 10,5 becomes 20,15.
            flds.AddRange(Me(layer).SelectedFields(False, New SizeF(-rc.X, -rc.Y)))
            flds.AddRange(Me(layer).SelectedFields(True, New SizeF(-rc.X, -rc.Y)))
        Next
        ' Preview size at the screen dpi, at least 1 px: a 50 × 20 mm box at 96 dpi gives 189 × 76
        ' px.
        Dim bmp As New Bitmap(Math.Max(CInt(rc.Width * mdpi.Width / 25.4F), 1), Math.Max(CInt(rc.Height * mdpi.Height / 25.4F), 1))
        bmp.SetResolution(mdpi.Width, mdpi.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = minfo.SmoothingMode
            g.TextRenderingHint = minfo.TextRenderingHint
            g.Clear(ActiveFace().BackColor)
            ' Layers take the preview's bounds so the shifted copies draw relative to its origin.
            LayerSetup(New Rectangle(Point.Empty, bmp.Size), DRAW_IMAGE)
            For Each fld As clsLayoutField In flds
                ' Every copy is drawn with the Layout layer's settings, whatever layer it came
                ' from.
                fld.Draw(Me(clsLabel.enLayer.Layout), g, Nothing)
            Next
        End Using
        mredraw = True
        Return New clsDragDropObject(clsDragDropObject.enDdObject.LayoutFields, flds, bmp)
    End Function

    Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
        MyBase.OnDragEnter(e)
        ' Only a clsDragDropObject on a shown face is accepted, and only as a copy.
        If ActiveFace() IsNot Nothing AndAlso e.Data.GetDataPresent(GetType(clsDragDropObject)) Then e.Effect = DragDropEffects.Copy
    End Sub

    ''' <summary>
    ''' ドロップされたものをフィールドにしてレイアウト1に置く(左上をドロップ位置に)
    ''' </summary>
    Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
        MyBase.OnDragDrop(e)
        If ActiveFace() Is Nothing OrElse Not e.Data.GetDataPresent(GetType(clsDragDropObject)) Then Return
        Dim ddobj As clsDragDropObject = DirectCast(e.Data.GetData(GetType(clsDragDropObject)), clsDragDropObject)
        Dim flds As List(Of clsLayoutField) = ddobj.ToFields(mlabel)
        If flds Is Nothing OrElse flds.Count = 0 Then Return
        ' e.X and e.Y are screen coordinates, so they are converted to client pixels first.
        Dim pt As Point = PointToClient(New Point(e.X, e.Y))
        ' org is the smallest X and the smallest Y over the dropped fields' locations.
        Dim org As New PointF(flds.Min(Function(fl) fl.Location.X), flds.Min(Function(fl) fl.Location.Y))
        ' ofs moves that corner to the drop point, e.g. a drop at 96,48 px at 96 dpi puts it at
        ' 25.4,12.7 mm.
        Dim ofs As New SizeF(pt.X * 25.4F / mdpi.Width - org.X, pt.Y * 25.4F / mdpi.Height - org.Y)
        Dim lay As clsLayout = Me(clsLabel.enLayer.Layout)
        ' The previous selection on Layout is cleared, so only the dropped fields end up selected
        ' there.
        lay.SelectAll(False)
        For Each fld As clsLayoutField In flds
            fld.ParentLabel = mlabel
            fld.Location = PointF.Add(fld.Location, ofs)
            fld.SelectFlag = True
            fld.UpdateFlag = True
            lay.Fields.Add(fld)
        Next
        ' Marks the label edited after the fields are added.
        mlabel.EditFlag = True
        Invalidate()
    End Sub
#End Region

End Class
End Namespace
