Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

' Forms, dialogs and controls under Xvfb: shown with Show (never modal), driven through their handlers.
Public Class FormsTests : Implements IDisposable
    ''' <summary>
    ''' Each test instance gets its own temporary folder, created in the constructor and deleted
    ''' with all its contents in Dispose.
    ''' </summary>
    Private ReadOnly mdir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly mhost As New Form
    Private ReadOnly mlayout As New DropLayout

    ' ctlLayout with its drop handler reachable
    Private Class DropLayout : Inherits ctlLayout
        ''' <summary>
        ''' Calls the protected OnDragDrop directly with a DataObject wrapping obj and a Copy
        ''' effect, so a drop needs no real mouse drag.
        ''' </summary>
        Sub Drop(ByVal obj As Object)
            OnDragDrop(New DragEventArgs(New DataObject(obj), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        End Sub
    End Class
    Private Class ClickGrid : Inherits ctlFlexGrid
        Sub ClickRow(ByVal r As Integer)
            ' Aims 2 pixels inside the left of column 1 and the top of row r, and sends MouseDown
            ' before MouseClick, as a real click would.
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, Cols(1).Left + 2, Rows(r).Top + 2, 0)
            OnMouseDown(e) : OnMouseClick(e)
        End Sub
    End Class
    ''' <summary>
    ''' Minimal descriptor context that carries only a PropertyDescriptor; Container and Instance
    ''' stay Nothing, and GetService returns Nothing for every type.
    ''' </summary>
    Private Class Ctx : Implements ITypeDescriptorContext
        Public Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
        Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
        Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub
        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        Public Function GetService(ByVal t As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Each test gets a shown host form filled by the drop-enabled layout, with a fresh 60 by 40
    ''' white label.
    ''' </summary>
    Public Sub New()
        TestSettings.EnsureLoaded()
        Directory.CreateDirectory(mdir)
        mlayout.Dock = DockStyle.Fill
        mhost.Controls.Add(mlayout)
        mhost.Show()
        mlayout.Label = New clsLabel(New SizeF(60, 40), Color.White)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mhost.Dispose()
        Directory.Delete(mdir, True)
    End Sub

    ''' <summary>
    ''' Adds a field of the given type with the text 元の文字 at 5,5, size 40 by 10, to the Layout
    ''' layer, and refreshes so the layout redraws with it.
    ''' </summary>
    Private Function add_field(ByVal typ As clsLayoutField.enFieldType) As clsLayoutField
        Dim fld As New clsLayoutField(mlayout.Label, typ, 0)
        fld.ValueString = "元の文字"
        fld.Location = New PointF(5, 5)
        fld.Size = New SizeF(40, 10)
        mlayout(clsLabel.enLayer.Layout).Fields.Add(fld)
        mlayout.Refresh()
        Return fld
    End Function

    <Fact> Public Sub FieldEditKeepsOkAndDropsCancel()
        Dim fld As clsLayoutField = add_field(clsLayoutField.enFieldType.Text)
        ' Cancel runs first with other text, then OK; the final check that only the OK text is
        ' left proves that the cancel did not change the field.
        For Each ok As Boolean In {False, True}
            Dim frm As New frmFieldEdit
            Assert.True(frm.Setup(mhost, mlayout, fld, mlayout.RectangleToScreen(mlayout.ClientRectangle)))
            frm.Show()
            ' Lets the shown form handle its pending messages before its controls are changed.
            Application.DoEvents()
            frm.txtMultiLine.Text = If(ok, "新しい文字", "取消す文字")
            If ok Then frm.tsOkButton.PerformClick() Else frm.tsCancelButton.PerformClick()
            Assert.Equal(ok, frm.IsUpdate)
        Next
        Assert.Equal("新しい文字", fld.ValueString)
        ' プロパティのページで数でない文字の大きさを入れて閉じても、文字は入り大きさは元のまま
        Dim size As Single = fld.FontHeight
        Dim edit As New frmFieldEdit
        Assert.True(edit.Setup(mhost, mlayout, fld, mlayout.RectangleToScreen(mlayout.ClientRectangle)))
        edit.Show()
        Application.DoEvents()
        edit.tsExpand.PerformClick()
        edit.txtMultiLine.Text = "大きさ不明"
        ' The size box gets text that is not a number, and focus is moved into it and out again,
        ' so whatever runs when focus leaves the box has run before OK.
        edit.cbxTextFontSize.Text = "大"
        edit.cbxTextFontSize.Focus()
        edit.txtMultiLine.Focus()
        Dim thrown As Exception = Nothing
        ' Exceptions from the form's handlers that reach Application.ThreadException are caught
        ' here, so Assert.Null can show that OK raised none.
        Dim on_error As Threading.ThreadExceptionEventHandler = Sub(s, e) thrown = e.Exception
        AddHandler Application.ThreadException, on_error
        edit.tsOkButton.PerformClick()
        RemoveHandler Application.ThreadException, on_error
        Assert.Null(thrown)
        Assert.Equal("大きさ不明", fld.ValueString)
        Assert.Equal(size, fld.FontHeight)
    End Sub

    <Fact> Public Sub ToolboxPageSavedLoadedAndDroppedAsField()
        ' The page shipped in the output folder is saved to the temporary folder and loaded again,
        ' so the checks below test the saved copy: one Category item followed by three Fields
        ' items.
        Dim page As clsFieldToolPage = clsFieldToolPage.LoadPage(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Page00.LNFX"))
        Dim fn As String = Path.Combine(mdir, "Page01.LNFX")
        Assert.True(page.SavePage(fn))
        page = clsFieldToolPage.LoadPage(fn)
        Assert.Equal({clsFieldToolItem.enToolItemType.Category, clsFieldToolItem.enToolItemType.Fields, clsFieldToolItem.enToolItemType.Fields, clsFieldToolItem.enToolItemType.Fields},
                     page.Items.Select(Function(i) i.Type).ToArray)
        Using grd As New ctlFieldToolGrid With {.ToolPage = page}
            ' With two columns UpdatePage yields 4 rows, one per item.
            grd.Cols.Count = 2
            grd.UpdatePage()
            Assert.Equal(4, grd.Rows.Count)
        End Using
        Dim itm As clsFieldToolItem = page.Items(2)
        ' Drops the third item's duplicated fields with a copy of its preview image; Single then
        ' requires that exactly one field, a Barcode, was added.
        mlayout.Drop(New clsDragDropObject(clsDragDropObject.enDdObject.LayoutFields, itm.FieldsDuplicate, New Bitmap(itm.PreviewImage)))
        Assert.Equal(clsLayoutField.enFieldType.Barcode, mlayout(clsLabel.enLayer.Layout).Fields.Single.Type)
    End Sub

    <Fact> Public Sub LabelErrorListsAndClears()
        Dim lab As clsLabel = mlayout.Label
        ' The error is tied to a newly added text field; the list view shows its message in the
        ' third column, and Clear closes with Ignore and empties the label's list.
        lab.ErrorListAdd(False, add_field(clsLayoutField.enFieldType.Text), "文字がはみ出しています", "詳細")
        Using frm As New frmLabelError With {.Label = lab}
            frm.Show()
            Assert.Equal("文字がはみ出しています", frm.lvError.Items.Cast(Of ListViewItem).Single.SubItems(2).Text)
            frm.cmdClear.PerformClick()
            Assert.Equal(DialogResult.Ignore, frm.DialogResult)
        End Using
        Assert.Empty(lab.ErrorList)
    End Sub

    <Fact> Public Sub FlexGridSelectsMultiTableItems()
        Dim mt As New clsMultiTable(clsMultiTable.enTableType.tblText)
        mt.GetDataTable.Rows.Add("赤", "あか")
        mt.GetDataTable.Rows.Add("青", "あお")
        Using grd As New ClickGrid With {.SelectiontMultiTable = clsMultiTable.enTableType.tblText, .SelectionMultiItems = {"Text"}, .Size = New Size(300, 200)}
            mhost.Controls.Add(grd)
            grd.DataSource = mt.GetDataTable
            ' The table holds 赤/あか and 青/あお, so the expected あお shows that row 2 is the second
            ' added row.
            grd.ClickRow(2)
            Assert.Equal("あお", grd.SelectionObject)
            ' A master item built from the same grid position turns into a field whose value is
            ' that same selection.
            Dim fld As clsLayoutField = New clsMasterItem("", "", grd, 2, 2).ToField(mlayout.Label)
            Assert.Equal("あお", fld.ValueString)
        End Using
        ' 読めない表ファイルは空の表として渡さない
        Assert.Throws(Of IOException)(Function() New clsMultiTable(clsMultiTable.enTableType.tblText, Path.Combine(mdir, "none.LNTX")))
    End Sub

    <Fact> Public Sub PropertyGridShowsFieldTypeProperties()
        ' Asks the converter for the properties of a new field of type t and returns their display
        ' names, so that the property sets of two field types can be compared.
        Dim names As Func(Of clsLayoutField.enFieldType, List(Of String)) =
            Function(t) TypeDescriptor.GetConverter(GetType(clsLayoutField)).GetProperties(Nothing, New clsLayoutField(mlayout.Label, t, 0), Nothing).
                Cast(Of PropertyDescriptor).Select(Function(p) p.DisplayName).ToList
        Dim txt As List(Of String) = names(clsLayoutField.enFieldType.Text), bar As List(Of String) = names(clsLayoutField.enFieldType.Barcode)
        ' カラム数 belongs to Text fields only, and 幅(mm) comes last in the Text list.
        Assert.Contains("カラム数", txt)
        Assert.DoesNotContain("カラム数", bar)
        Assert.Equal("幅(mm)", txt.Last)
        Dim pd As PropertyDescriptor = TypeDescriptor.GetProperties(GetType(clsLayoutField))("TextGridLine")
        Dim ctx As New Ctx With {.PropertyDescriptor = pd}
        ' The TextGridLine converter, reached through the minimal context, maps True to あり and なし
        ' back to False.
        Assert.Equal("あり", pd.Converter.ConvertTo(ctx, Nothing, True, GetType(String)))
        Assert.Equal(False, pd.Converter.ConvertFrom(ctx, Nothing, "なし"))
    End Sub
End Class
