' A borderless pop-up editor for one layout field. Setup picks the editor that matches the field's
' type: a multi-line box or a column grid for text, a one-line box for barcodes, an image-list
' grid, or an RFID grid with retry and tag-select properties. It then sizes the form over the
' field and keeps it inside the monitor's working area. Change handlers set edit_flag, and
' property controls also set edit_property while the property tab shows. Every way of closing runs
' FormClosed, which writes edits back only when edit_flag is set and cancel_flag is not, asks the
' layout to redraw, then frees the fonts and editors.
Imports System.Runtime.InteropServices
Imports C1.Win.C1FlexGrid
Namespace Luna
''' <summary>
''' Setup must run before the form is shown, because Load applies the start_bounds that Setup
''' computes.
''' </summary>
Public Class frmFieldEdit
    ''' <summary>
    ''' Screen bounds from Setup: the field's corner, the editor area plus toolstrip height, shifted
    ''' into the working area; both Setup and Load apply it.
    ''' </summary>
    Private start_bounds As Rectangle
    ''' <summary>
    ''' Opacity passed to Setup; restored when Ctrl is released after a fade has begun.
    ''' </summary>
    Private form_opacity As Double
    ''' <summary>
    ''' Asked to redraw after an edit is written back; may be Nothing, which is checked before use.
    ''' </summary>
    Private mlayout As ctlLayout
    Private field As clsLayoutField
    ''' <summary>
    ''' These three font fields are created by this form and owned by it; FormClosed disposes each
    ''' one that is set, whether or not edits were saved.
    ''' </summary>
    Private text_font As Font = Nothing
    Private work_font As Font = Nothing
    Private column_font As Font() = Nothing
    ''' <summary>
    ''' True once Ctrl has been held long enough for the fade to start; KeyUp restores opacity only
    ''' then.
    ''' </summary>
    Private key_opacity As Boolean = False
    ''' <summary>
    ''' Set by any change in an editor; FormClosed writes back only when it is True.
    ''' </summary>
    Private edit_flag As Boolean = False
    ''' <summary>
    ''' Set when a property control is validated while the property tab shows; gates writing font
    ''' and RFID properties.
    ''' </summary>
    Private edit_property As Boolean = False
    ''' <summary>
    ''' Set by Escape and Cancel, so closing discards edits even when edit_flag is True.
    ''' </summary>
    Private cancel_flag As Boolean = False
    ''' <summary>
    ''' Becomes True only when FormClosed writes edits back.
    ''' </summary>
    Private update_flag As Boolean = False

    ''' <summary>
    ''' 更新内容があるかどうかを返します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsUpdate() As Boolean
        ' Meaningful only after the form has closed, since FormClosed is the only place that sets
        ' the flag.
        Return update_flag
    End Function

    ''' <summary>
    ''' プロパティボタンの可視状態
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ExpandVisible() As Boolean
        Set(ByVal value As Boolean)
            ' Setup hides this button for image-grid fields.
            Me.tsExpand.Visible = value
        End Set
        Get
            Return Me.tsExpand.Visible
        End Get
    End Property

    ''' <summary>
    ''' rc gives the field's reference position, and its width is used for barcodes. Returns False
    ''' for Block, Image and unlisted types; those add no editor and leave start_bounds empty,
    ''' though it is still clamped and applied.
    ''' </summary>
    Public Function Setup(ByVal parent As Form, ByVal layout As ctlLayout, ByVal fld As clsLayoutField, ByVal rc As Rectangle, Optional ByVal popacity As Double = 0.95) As Boolean
        ' Text and Barcode branches never change this, so they return True.
        Dim ret As Boolean = True
        Dim area_size As Rectangle 'テキスト項目が収まる枠の大きさ
        Dim dest_monitor As New Rectangle 'エディットコントロールが所属するモニター
        Dim form_height_add As Integer
        Dim form_location As Point
        ' Owner keeps the pop-up above the parent form; FormClosed clears it again.
        Me.Owner = parent
        Me.mlayout = layout
        Me.field = fld

        With Me.field
            ' Top-left of the form is rc's location offset by the field's outer area; rc at
            ' (100,200) with AreaOutside at (10,5) gives (110,205).
            form_location = Point.Add(rc.Location, New Size(.AreaOutside.Left, .AreaOutside.Top))
            ' Toolstrip height plus 2, added to the editor area's height when the form size is
            ' set.
            form_height_add = Me.tsProperty.Height + 2

            Select Case .Type
                Case clsLayoutField.enFieldType.Text
                    ' The multi-line box shows the preprocessed text while the one-line box keeps
                    ' the raw value; lblTemp measures the preprocessed text in the display font.
                    Dim ss As String = .PreProcessedText
                    Me.txtSingleLine.Text = Me.field.ValueString
                    Me.txtMultiLine.Text = ss
                    ' Pixel size never below 12: a field height that scales to 9 pixels is shown
                    ' at 12.
                    Dim fp As Single = Math.Max(.ScaleYtoPixel(.FontHeight), 12)
                    Me.text_font = New Font(.FontName, fp, FontStyle.Regular, GraphicsUnit.Pixel)
                    Me.lblTemp.Font = Me.text_font
                    Me.lblTemp.Text = ss
                    area_size.Location = New Point(2, 1)
                    ' Area is the larger of the field's outer size and the measured text, plus 12
                    ' wide and 4 high; field 100x20 and text 140x18 give 152x24, and then the
                    ' width is capped at the layout's width.
                    area_size.Size = New Size(Math.Max(.AreaOutside.Width, Me.lblTemp.DisplayRectangle.Width) + 12, Math.Max(.AreaOutside.Height, Me.lblTemp.DisplayRectangle.Height) + 4)
                    If area_size.Width > layout.Width Then
                        area_size.Width = layout.Width
                    End If
                    If .TextColumn = 0 Then 'テキストボックス
                        Me.pnEditText.Controls.Add(Me.txtMultiLine)
                        With Me.txtMultiLine
                            .Font = text_font
                            .WordWrap = True
                        End With
                    Else 'グリッド
                        Me.pnEditText.Controls.Add(Me.grdEdit)
                        Dim dt As System.Data.DataTable = Me.field.ToDataTable
                        With Me.grdEdit
                            .AutoResize = True
                            ' Column count comes from TextColumn and the row count is one more
                            ' than the table's rows, both set before the table is bound.
                            .Cols.Count = Me.field.TextColumn

                            .Rows.Count = dt.Rows.Count + 1
                            .Font = Me.text_font
                            .DataSource = dt

                            Dim cn As Integer = 0, aw As Integer
                            ' Each of the first fmt.Length columns gets its own style, named C0,
                            ' C1 and so on and copied from Normal, with that format's font and
                            ' alignment; columns beyond the formats keep the default style.
                            Dim fmt As clsLayoutFormat() = Me.field.TabFormat
                            If fmt IsNot Nothing AndAlso fmt.Length > 0 Then
                                ReDim Me.column_font(fmt.Length - 1)
                                For Each col As Column In .Cols
                                    ' When formats run out the loop is left; SkipLabel still
                                    ' applies the row styles and auto-sizing.
                                    If cn >= fmt.Length Then GoTo SkipLabel
                                    Dim st As CellStyle = .Styles.Add("C" & cn.ToString, .Styles.Item("Normal"))
                                    With fmt(cn)
                                        fp = Math.Max(Me.field.ScaleYtoPixel(.FontHeight), 12)
                                        ' A font that cannot be created leaves the column in the
                                        ' Normal font, and the alignment below is still applied.
                                        Try
                                            Me.column_font(cn) = New Font(.FontName, fp, FontStyle.Regular, GraphicsUnit.Pixel)
                                            st.Font = Me.column_font(cn)
                                        Catch ex As Exception

                                        End Try
                                        st.TextAlign = clsLayoutFormat.AlignToGridTextAlign(.TextAlignment)
                                    End With
                                    col.Style = st
                                    cn += 1
                                Next
SkipLabel:
                                ' Zero top and bottom margins on every row keep rows tight before
                                ' auto-sizing.
                                Dim rst As CellStyle = .Styles.Add("R1")
                                rst.Margins.Top = 0
                                rst.Margins.Bottom = 0
                                For rn As Integer = 0 To .Rows.Count - 1
                                    .Rows(rn).Style = rst
                                Next
                                ' Columns and rows are sized to content first, so the tab widths
                                ' below can only widen a column, never narrow it.
                                .AutoSizeCols(0, 0, .Rows.Count - 1, .Cols.Count - 1)
                                .AutoSizeRows(0, 0, .Rows.Count - 1, .Cols.Count - 1)
                                cn = 0
                                'タブ幅
                                For Each col As Column In .Cols
                                    If cn >= fmt.Length Then GoTo SkipWidth
                                    ' TabWidth scaled to pixels and rounded up; a column already
                                    ' wider keeps its auto-sized width.
                                    aw = Math.Ceiling(Me.field.ScaleYtoPixel(fmt(cn).TabWidth))
                                    If col.WidthDisplay < aw Then
                                        col.WidthDisplay = aw
                                    End If
                                    cn += 1
                                Next
                            End If
' Also reached when there are no formats, so the area is always taken from the grid.
SkipWidth:
                            ' Width is the last column's right edge plus 2; height is the last
                            ' row's bottom plus the first row's height plus 4.
                            area_size.Size = New Size(.Cols(.Cols.Count - 1).Right + 2, .Rows(.Rows.Count - 1).Bottom + .Rows(0).Height + 4)
                        End With
                    End If

                Case clsLayoutField.enFieldType.Barcode
                    With Me.txtSingleLine
                        Me.pnEditText.Controls.Add(Me.txtSingleLine)
                        .ImeMode = Windows.Forms.ImeMode.Off
                        .Text = Me.field.ValueString
                        ' IME is off for barcode input; the area is as wide as rc and 1.2 times
                        ' the box's display height plus 4, so a 20-pixel display height gives 28.
                        area_size = New Rectangle(5, 2, rc.Width, CType(Me.txtSingleLine.DisplayRectangle.Height * 1.2, Integer) + 4)
                    End With

                Case clsLayoutField.enFieldType.Block
                    ret = False


                Case clsLayoutField.enFieldType.GridImage
                    With Me.grdImageListEdit
                        Me.pnEditText.Controls.Add(Me.grdImageListEdit)
                        ' The image grid reports its own view size, which becomes the area; the
                        ' property button is hidden for this type.
                        .Setup(Me.field.GridImageList, Me.field.GridGroupName, Me.field.GridKeyEdit)
                        area_size.Size = .ViewSize
                        Me.ExpandVisible = False
                        ret = True
                    End With

                Case clsLayoutField.enFieldType.Image
                    ret = False

                Case clsLayoutField.enFieldType.Rfid
                    With Me.grdRfid
                        Me.pnEditText.Controls.Add(Me.grdRfid)
                        .SuspendLayout()
                        ' Header texts and row labels pass through clsMessage.Text; rows 1 to 6
                        ' hold one memory area each, and FormClosed reads them back by the same
                        ' row numbers.
                        .Rows(0)(1) = clsMessage.Text("内容")
                        .Rows(0)(2) = clsMessage.Text("ロック")
                        .Rows(0)(3) = clsMessage.Text("差込項目")
                        .Rows(1)(0) = clsMessage.Text("EPC")
                        .Rows(2)(0) = clsMessage.Text("ユーザーデータ")
                        .Rows(3)(0) = clsMessage.Text("タグID")
                        .Rows(4)(0) = clsMessage.Text("リザーブデータ")
                        .Rows(5)(0) = clsMessage.Text("アクセスパスワード")
                        .Rows(6)(0) = clsMessage.Text("キルパスワード")


                        ' The lock column shows each enFieldRfIdLock value's display name while
                        ' the cells keep the enum value itself.
                        Dim list As New SortedList(Of clsLayoutField.enFieldRfIdLock, String)
                        For Each ival As clsLayoutField.enFieldRfIdLock In [Enum].GetValues(GetType(clsLayoutField.enFieldRfIdLock))
                            list.Add(ival, EnumDisplayNameAttribute.GetDisplayName(GetType(clsLayoutField.enFieldRfIdLock), ival))
                        Next
                        .Cols("ColLock").DataMap = list

                        .Rows(1)("ColData") = fld.RfidEPC
                        .Rows(2)("ColData") = fld.RfidUserData
                        .Rows(3)("ColData") = fld.RfidTID
                        .Rows(4)("ColData") = fld.RfidReserved
                        .Rows(5)("ColData") = fld.RfidAccessPassword
                        .Rows(6)("ColData") = fld.RfidKillPassword
                        .Rows(1)("ColLock") = fld.RfidEPCLock
                        .Rows(2)("ColLock") = fld.RfidUserDataLock
                        .Rows(3)("ColLock") = fld.RfidTIDLock
                        .Rows(4)("ColLock") = fld.RfidReservedLock
                        .Rows(5)("ColLock") = fld.RfidAccessPasswordLock
                        .Rows(6)("ColLock") = fld.RfidKillPasswordLock
                        .Rows(1)("ColImport") = fld.RfidImportEPCItemName
                        .Rows(2)("ColImport") = fld.RfidImportUserDataItemName
                        .Rows(3)("ColImport") = fld.RfidImportTIDItemName
                        .Rows(4)("ColImport") = fld.RfidImportReservedItemName
                        .Rows(5)("ColImport") = fld.RfidImportAccessPasswordItemName
                        .Rows(6)("ColImport") = fld.RfidImportKillPasswordItemName
                        .AutoSizeCols()
                        .AutoSizeRows()
                        ' Lock column kept at least 90 pixels wide after auto-sizing.
                        If .Cols("ColLock").Width < 90 Then
                            .Cols("ColLock").Width = 90
                        End If
                        .ResumeLayout()
                        ' Width is the last column's right edge plus 4; height is the last row's
                        ' bottom plus a horizontal scroll bar's height plus 4.
                        area_size.Size = New Size(.Cols(.Cols.Count - 1).Right + 4, .Rows(.Rows.Count - 1).Bottom + SystemInformation.HorizontalScrollBarHeight + 4)

                    End With
                    With Me.txtRfidRetry
                        .Text = fld.RfidRetryCount.ToString
                    End With
                    ' pos stays -1 when the field's RfidSelect matches no enum value, so no item
                    ' ends up selected.
                    Dim pos As Integer = -1
                    Dim idx As Integer = 0
                    For Each ival As clsLayoutField.enFieldRfIdSelect In [Enum].GetValues(GetType(clsLayoutField.enFieldRfIdSelect))
                        If ival = fld.RfidSelect Then
                            pos = idx
                        End If
                        ' Each item pairs the enum value with its display name; DisplayMember
                        ' shows the name, and FormClosed reads Key back.
                        Dim itm As New KeyValuePair(Of clsLayoutField.enFieldRfIdSelect, String)( _
                                ival, EnumDisplayNameAttribute.GetDisplayName(GetType(clsLayoutField.enFieldRfIdSelect), ival))
                        Me.cbxRfidTagSelect.Items.Add(itm)
                        idx += 1
                    Next
                    Me.cbxRfidTagSelect.DisplayMember = "Value"
                    Me.cbxRfidTagSelect.SelectedIndex = pos

                    ret = True

                Case Else
                    ret = False

            End Select
            ' The form is at least 120 wide; a narrower panel is widened to reach the form's right
            ' edge, so an area 100 wide at left 2 gives a 120 form and a 118 panel.
            If ret Then
                Me.start_bounds.Location = form_location
                Me.start_bounds.Size = New Size(Math.Max(area_size.Width, 120), area_size.Height + form_height_add)
                Me.form_opacity = popacity
                With Me.pnEditText
                    .Bounds = area_size
                    If .Width < Me.start_bounds.Width Then
                        .Width = Me.start_bounds.Width - .Left
                    End If
                    ' Every branch that returns True adds exactly one editor, so Controls(0) is
                    ' that editor, made to fill the panel.
                    With .Controls(0)
                        .Dock = DockStyle.Fill
                        .Visible = True
                    End With
                    .Visible = True
                End With
            End If
        End With

        ' Working area of the monitor under the top-left corner; the form is moved, never resized.
        ' Right and bottom are checked last, so a form wider than the area ends aligned to its
        ' right edge. With an area from 0 to 1920, x at 1850 and width 200 gives a right edge of
        ' 2050, so x becomes 1720.
        dest_monitor = Screen.GetWorkingArea(Me.start_bounds.Location) 'エディットコントロールが所属するモニター
        If Not dest_monitor.Contains(Me.start_bounds) Then
            Dim rc2 As Rectangle = Me.start_bounds
            If rc2.X < dest_monitor.Left Then
                rc2.X = dest_monitor.Left
            End If
            If rc2.Y < dest_monitor.Top Then
                rc2.Y = dest_monitor.Top
            End If
            If rc2.Right > dest_monitor.Right Then
                rc2.X = dest_monitor.Right - rc2.Width
            End If
            If rc2.Bottom > dest_monitor.Bottom Then
                rc2.Y = dest_monitor.Bottom - rc2.Height
            End If
            Me.start_bounds.Location = rc2.Location
        End If
        Me.Bounds = Me.start_bounds
        Me.Opacity = Me.form_opacity
        Return ret
    End Function

    Private Sub frmFieldEdit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Select Case e.KeyChar
            ' Escape closes with cancel_flag set, so FormClosed discards edits.
            Case ChrW(27)
                e.Handled = True
                cancel_flag = True
                Me.Close()

            Case Else

        End Select
    End Sub

    Private Sub frmTextEdit_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Bounds = Me.start_bounds
        ' A caption drawn although the form has none (Mono) is added to the height, so the editors stay in view.
        Me.Height += (Me.Height - Me.ClientSize.Height) - (Me.Width - Me.ClientSize.Width)
    End Sub

    ''' <summary>
    ''' Filling the controls in Setup raised TextChanged and set edit_flag; clearing both flags here
    ''' means only the user's changes count.
    ''' </summary>
    Private Sub frmFieldEdit_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Me.edit_flag = False
        Me.edit_property = False
    End Sub

    ''' <summary>
    ''' Losing activation closes the form, which saves edits just as OK does.
    ''' </summary>
    Private Sub frmFieldEdit_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub frmFieldEdit_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed

        Dim dt As System.Data.DataTable
        Dim gne As String
        ' OK, Enter in the one-line box and deactivation all reach this with cancel_flag False, so
        ' they save.
        If Not cancel_flag AndAlso Me.edit_flag Then
            Me.update_flag = True
            With field
                Select Case .Type
                    Case clsLayoutField.enFieldType.Text
                        If Me.txtMultiLine.Visible Then
                            .ValueString = Me.txtMultiLine.Text
                            ' Font name and size are written only after the property tab has been
                            ' used.
                            If Me.edit_property Then
                                With Me.field
                                    .FontName = Me.cbxTextFont.Text
                                    ' A size box text that is not a number leaves the size as it was.
                                    Dim font_size As Single
                                    If Single.TryParse(Me.cbxTextFontSize.Text, font_size) Then .FontHeight = font_size
                                End With
                            End If
                        Else
                            If Me.grdEdit.Visible Then
                                dt = CType(Me.grdEdit.DataSource, System.Data.DataTable)
                                ' The grid's bound table, edited in place, is handed back to the
                                ' field.
                                .FromDataTable(dt)
                            End If
                        End If
                    Case clsLayoutField.enFieldType.Barcode
                        .ValueString = Me.txtSingleLine.Text
                    Case clsLayoutField.enFieldType.GridImage
                        ' With GridKeyDigit 0 the separator is a tab if GridKey contains one, else
                        ' a comma; a nonzero GridKeyDigit passes an empty separator along with it.
                        If .GridKeyDigit = 0 Then
                            gne = If(.GridKey.IndexOf(vbTab) >= 0, vbTab, ",")
                        Else
                            gne = ""
                        End If
                        .ValueString = Me.grdImageListEdit.EditValue(gne, .GridKeyDigit)

                    Case clsLayoutField.enFieldType.Rfid
                        With Me.grdRfid
                            ' Rows 1 to 6 follow the order in which Setup filled them.
                            Me.field.RfidEPC = .Rows(1)("ColData").ToString
                            Me.field.RfidUserData = .Rows(2)("ColData").ToString
                            Me.field.RfidTID = .Rows(3)("ColData").ToString
                            Me.field.RfidReserved = .Rows(4)("ColData").ToString
                            Me.field.RfidAccessPassword = .Rows(5)("ColData").ToString
                            Me.field.RfidKillPassword = .Rows(6)("ColData").ToString

                            Me.field.RfidEPCLock = CType(.Rows(1)("ColLock"), clsLayoutField.enFieldRfIdLock)
                            Me.field.RfidUserDataLock = CType(.Rows(2)("ColLock"), clsLayoutField.enFieldRfIdLock)
                            Me.field.RfidTIDLock = CType(.Rows(3)("ColLock"), clsLayoutField.enFieldRfIdLock)
                            Me.field.RfidReservedLock = CType(.Rows(4)("ColLock"), clsLayoutField.enFieldRfIdLock)
                            Me.field.RfidAccessPasswordLock = CType(.Rows(5)("ColLock"), clsLayoutField.enFieldRfIdLock)
                            Me.field.RfidKillPasswordLock = CType(.Rows(6)("ColLock"), clsLayoutField.enFieldRfIdLock)

                            Me.field.RfidImportEPCItemName = .Rows(1)("ColImport").ToString
                            Me.field.RfidImportUserDataItemName = .Rows(2)("ColImport").ToString
                            Me.field.RfidImportTIDItemName = .Rows(3)("ColImport").ToString
                            Me.field.RfidImportReservedItemName = .Rows(4)("ColImport").ToString
                            Me.field.RfidImportAccessPasswordItemName = .Rows(5)("ColImport").ToString
                            Me.field.RfidImportKillPasswordItemName = .Rows(6)("ColImport").ToString
                        End With
                        If Me.edit_property Then
                            ' Val reads only the leading number of the text and gives 0 when there
                            ' is none; "3x" gives 3.
                            Me.field.RfidRetryCount = Val(Me.txtRfidRetry.Text)
                            Me.field.RfidSelect = CType(Me.cbxRfidTagSelect.SelectedItem, KeyValuePair(Of clsLayoutField.enFieldRfIdSelect, String)).Key
                        End If
                End Select
                ' Field marked as updated, then the layout redraws without the argument's True
                ' option.
                Me.edit_flag = False
                .UpdateFlag = True
            End With
            If Not Me.mlayout Is Nothing Then
                Me.mlayout.LayoutUpdate(False)
            End If
        End If
        ' Fonts are freed on every close, saved or not.
        If Not Me.text_font Is Nothing Then
            text_font.Dispose()
            Me.text_font = Nothing
        End If
        If Not Me.work_font Is Nothing Then
            work_font.Dispose()
            Me.work_font = Nothing
        End If
        If Not Me.column_font Is Nothing Then
            For i As Integer = 0 To Me.column_font.Length - 1 Step 1
                If Not Me.column_font(i) Is Nothing Then
                    Me.column_font(i).Dispose()
                    Me.column_font(i) = Nothing
                End If
            Next
        End If
        ' The editors are disposed (a detached one would still be painted, with the fonts freed
        ' above); if a disposal throws, the loop stops, because the count would no longer fall.
        With Me.pnEditText
            ' Disposing the first control removes it from the panel, so index 0 moves on to the
            ' next one each pass.
            Do While .Controls.Count > 0
                Try
                    .Controls(0).Dispose()
                Catch ex As Exception
                    Exit Do
                End Try
            Loop
        End With
        ' Clears the link set in Setup.
        If Me.Owner IsNot Nothing Then
            Me.Owner = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Toggles the property tab, growing or shrinking the form by the tab's height minus 2. For a
    ''' text box the field's font name and size are loaded into the boxes before the tab shows.
    ''' </summary>
    Private Sub tsExpand_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsExpand.Click
        With Me.tabProperty
            If .Visible Then
                .Visible = False
                Me.Height -= (.Height - 2)
            Else
                ' A 1 by 1 item size shrinks the tab headers so mostly the page itself shows.
                .ItemSize = New Drawing.Size(1, 1)
                Me.Height += (.Height - 2)
                Me.pnEditText.BringToFront()
                Select Case Me.field.Type
                    Case clsLayoutField.enFieldType.Text
                        If Me.grdEdit.Visible Then
                            .SelectedTab = Me.tabPageFieldGridText
                        Else
                            Me.cbxTextFont.Text = Me.field.FontName
                            Me.cbxTextFontSize.Text = Me.field.FontHeight.ToString
                            .SelectedTab = Me.tabPageFieldText
                        End If
                    Case clsLayoutField.enFieldType.Barcode
                        .SelectedTab = Me.tabPageFieldBarcode
                    Case clsLayoutField.enFieldType.GridImage
                        .SelectedTab = Me.tabPageFieldGridImage
                    Case clsLayoutField.enFieldType.Rfid
                        .SelectedTab = Me.tabPageFieldRfid
                    Case Else
                        Exit Sub
                End Select

                .Visible = True
            End If
        End With
    End Sub

    ''' <summary>
    ''' Closes without touching cancel_flag, so FormClosed saves any edits.
    ''' </summary>
    Private Sub tsOkButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsOkButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub tsCancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsCancelButton.Click
        Me.edit_flag = False
        ' Clearing edit_flag and setting cancel_flag both stop FormClosed from writing back.
        Me.cancel_flag = True
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub txtSingleLine_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSingleLine.KeyPress
        Select Case e.KeyChar
            ' Enter closes the form and saves; Handled keeps the key from reaching the box.
            Case vbCr
                e.Handled = True
                Me.Close()
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Any text change marks the form edited; for the multi-line box the form may also grow.
    ''' </summary>
    Private Sub txt_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSingleLine.TextChanged, txtMultiLine.TextChanged

        Me.edit_flag = True

        If sender Is Me.txtMultiLine Then
            Dim yy As Integer = 0
            With CType(sender, TextBox)
                ' A first character above the box means the text has scrolled up; the form and
                ' panel grow by that offset plus 2, so y at -15 grows both by 17.
                Dim y As Integer = .GetPositionFromCharIndex(0).Y
                If y < 0 Then
                    yy = Math.Abs(y)
                ElseIf y > .Height Then
                    yy = 65536 - y
                End If
            End With
            If yy > 0 Then
                yy += 2
                Me.SuspendLayout()
                Me.Height += yy
                Me.pnEditText.Height += yy
                Me.ResumeLayout()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A committed grid cell edit marks the form edited; the console line only traces the cell.
    ''' </summary>
    Private Sub grdEdit_AfterEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles grdEdit.AfterEdit
        Me.edit_flag = True
        Console.WriteLine(String.Format("grdEdit_AfterEdit {0},{1}", e.Row, e.Col))
    End Sub

    ''' <summary>
    ''' Previews the chosen font in the text box at the box's current size while the property tab
    ''' shows. The previous preview font is disposed first, and a name that cannot make a font
    ''' leaves the box's font unset.
    ''' </summary>
    Private Sub cbxTextFont_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbxTextFont.SelectedValueChanged
        If Me.tabProperty.Visible Then
            With CType(sender, ComboBox)
                If Me.work_font IsNot Nothing Then
                    Me.work_font.Dispose()
                    Me.work_font = Nothing
                End If
                Try
                    Me.work_font = New Font(.Text, Me.txtMultiLine.Font.Size, FontStyle.Regular, GraphicsUnit.Pixel)
                    Me.txtMultiLine.Font = work_font
                Catch ex As Exception
                    Exit Try
                End Try
            End With
        End If
    End Sub
    ''' <summary>
    ''' Property edits count only while the property tab shows, so values loaded into these controls
    ''' while it is hidden mark nothing.
    ''' </summary>
    Private Sub cbxTextFont_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbxTextFont.Validated, cbxTextFontSize.Validated _
                                                , txtRfidRetry.Validated, cbxRfidTagSelect.Validated
        If Me.tabProperty.Visible Then
            Me.edit_flag = True
            Me.edit_property = True
        End If
    End Sub

    ''' <summary>
    ''' Any change reported by the image grid marks the form edited.
    ''' </summary>
    Private Sub grdImageListEdit_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdImageListEdit.ValueChanged
        Me.edit_flag = True
    End Sub


    ''' <summary>
    ''' Holding Ctrl starts a 200 ms wait before the fade begins.
    ''' </summary>
    Private Sub frmFieldEdit_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.Control Then
            Me.timerOpacity.Interval = 200
            Me.timerOpacity.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Any key release stops both timers; opacity is restored only when Ctrl is released after the
    ''' fade has begun.
    ''' </summary>
    Private Sub frmFieldEdit_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Me.timerOpacity2.Enabled = False
        Me.timerOpacity.Enabled = False
        If e.KeyCode = Keys.ControlKey AndAlso Me.key_opacity Then
            Me.Opacity = Me.form_opacity
            Me.key_opacity = False
        End If
    End Sub

    ''' <summary>
    ''' Fires once: it stops itself, records that the fade has started and begins 50 ms fade steps.
    ''' </summary>
    Private Sub timerOpacity_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerOpacity.Tick
        With CType(sender, Timer)
            .Enabled = False
            Me.key_opacity = True
            Me.timerOpacity2.Interval = 50
            Me.timerOpacity2.Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Each step lowers opacity by 0.2 until it is 0.3 or less, then settles at 0.1; from 0.95 this
    ''' runs 0.75, 0.55, 0.35, 0.15, then 0.1.
    ''' </summary>
    Private Sub timerOpacity2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerOpacity2.Tick
        With CType(sender, Timer)
            If Me.Opacity > 0.3 Then
                Me.Opacity -= 0.2
            Else
                Me.Opacity = 0.1
                .Enabled = False
            End If
        End With
    End Sub

    Private Sub tsProperty_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tsProperty.MouseDown
        ' Posted rather than sent, so the form's window handles the message after this mouse-down
        ' handler has returned.
        API.PostMessage(Me.Handle, &HA1, New IntPtr(2), New IntPtr(0))
    End Sub

    Private Sub grdRfid_ValidateEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.ValidateEditEventArgs) Handles grdRfid.ValidateEdit
        Dim grid As C1FlexGrid = CType(sender, C1FlexGrid)
        With grid
            ' Chooses by the name of the column being edited.
            Select Case .Cols(.Col).Name
                Case "ColData"
                    ' Data is accepted only when CheckRfidHexString approves the editor text for
                    ' the row label in column 0; otherwise the edit is cancelled and edit_flag
                    ' stays as it was.
                    If Me.field.CheckRfidHexString(.Rows(.Row)(0).ToString, grid.Editor.Text, True) Then
                        Me.edit_flag = True
                    Else
                        e.Cancel = True
                    End If
                ' Lock and import edits are always accepted and mark the form edited.
                Case "ColLock"
                    Me.edit_flag = True
                Case "ColImport"
                    Me.edit_flag = True
                Case Else

            End Select
        End With
    End Sub

    Private Sub grdEdit_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdEdit.Leave
        ' Only writes a trace line to the console; no state changes here or in the two handlers
        ' below.
        Console.WriteLine("grdEdit_Leave")
    End Sub

    Private Sub grdEdit_LeaveEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles grdEdit.LeaveEdit
        Console.WriteLine("grdEdit_LeaveEdit")
    End Sub

    Private Sub grdEdit_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdEdit.LostFocus
        Console.WriteLine("grdEdit_LostFocus")
    End Sub

End Class
End Namespace
