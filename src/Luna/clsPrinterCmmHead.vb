Namespace Luna
''' <summary>
''' CMM プリンターの印字ヘッドごとの設定 (clsPrinterInfo.HeadInfo の要素)
''' </summary>
<Serializable>
Public Class clsPrinterCmmHead

    ''' <summary>
    ''' XmlSerializer needs a parameterless constructor; this one gives a black head.
    ''' </summary>
    Public Sub New()
        Me.New(Color.Black)
    End Sub

    Public Sub New(ByVal head_color As Color)
        mhead_color = head_color
    End Sub

    ''' <summary>
    ''' Backing field shared by HeadColor and HeadColorName, so both always show the same colour.
    ''' </summary>
    Private mhead_color As Color

    ''' <summary>HeadInfo 内の位置 (0～)</summary>
    <System.ComponentModel.Browsable(False)>
    Public Property HeadNo As Integer

    ''' <summary>
    ''' The display-name and description attributes label these properties in the PropertyGrid of
    ''' clsHeadStyleEditor; HeadEnable defaults to True, so a new head is in use until switched off.
    ''' </summary>
    <PropertyDisplayName("使用"), System.ComponentModel.Description("このヘッドを使用します")>
    Public Property HeadEnable As Boolean = True

    <PropertyDisplayName("位置調整"), System.ComponentModel.Description("ヘッドの印字位置の調整 (mm)")>
    Public Property HeadAdjust As Single

    <PropertyDisplayName("副走査方向調整"), System.ComponentModel.Description("副走査(ヘッドに垂直)方向の調整 (mm)")>
    Public Property HeadXadjust As Single

    <PropertyDisplayName("エネルギー"), System.ComponentModel.Description("ヘッドエネルギーレベル")>
    Public Property HeadEnergy As Integer

    <PropertyDisplayName("印字履歴"), System.ComponentModel.Description("印字履歴タイプ")>
    Public Property HeadHistory As Integer

    <PropertyDisplayName("アップダウンチェック"), System.ComponentModel.Description("ヘッドのアップダウンをチェックします")>
    Public Property HeadUpDown As Boolean

    ''' <summary>
    ''' XmlIgnore keeps the Color out of the XML; HeadColorName carries it instead.
    ''' </summary>
    <PropertyDisplayName("色"), System.ComponentModel.Description("ヘッドの印字色"), Xml.Serialization.XmlIgnore()>
    Public Property HeadColor As Color
        Get
            Return mhead_color
        End Get
        Set(ByVal value As Color)
            mhead_color = value
        End Set
    End Property

    ''' <summary>HeadColor を XML に保存するための名前</summary>
    <System.ComponentModel.Browsable(False)>
    Public Property HeadColorName As String
        Get
            ' Named colours are written by name, such as "Black", and others as "#RRGGBB", e.g.
            ' FromArgb(255, 0, 0) gives "#FF0000"; alpha is not kept.
            Return ColorTranslator.ToHtml(mhead_color)
        End Get
        Set(ByVal value As String)
            ' FromHtml reads either form written by the getter, restoring the colour on
            ' deserialization.
            mhead_color = ColorTranslator.FromHtml(value)
        End Set
    End Property

    ''' <summary>
    ''' プロパティグリッドからヘッドの設定を編集する。写しを編集し、OK のときだけ写しを返す
    ''' </summary>
    Public Class clsHeadStyleEditor
        Inherits Drawing.Design.UITypeEditor

        ''' <summary>
        ''' Modal gives the property a button that opens the dialog built in EditValue.
        ''' </summary>
        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Drawing.Design.UITypeEditorEditStyle
            Return Drawing.Design.UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Dim head As clsPrinterCmmHead = TryCast(value, clsPrinterCmmHead)
            ' Anything that is not a head is returned unchanged.
            If head Is Nothing Then Return value
            ' The grid edits a shallow copy, so the original is untouched until OK; every field
            ' here is a value type, so the copy shares nothing with it.
            Dim edit As clsPrinterCmmHead = CType(head.MemberwiseClone(), clsPrinterCmmHead)

            Using frm As New Form
                Dim grid As New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False, .SelectedObject = edit}
                Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
                Dim cmd_cancel As New Button With {.Text = clsMessage.Text("キャンセル"), .DialogResult = DialogResult.Cancel}
                Dim cmd_ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
                ' In right-to-left flow the first control added is the rightmost, so Cancel sits
                ' to the right of OK.
                pnl.Controls.AddRange({cmd_cancel, cmd_ok})
                frm.Controls.AddRange({grid, pnl})
                ' HeadNo counts from 0, so head 0 gets the title for head 1.
                frm.Text = String.Format(clsMessage.Text("ヘッド{0}設定"), head.HeadNo + 1)
                ' Enter presses OK and Esc presses Cancel.
                frm.AcceptButton = cmd_ok
                frm.CancelButton = cmd_cancel
                frm.FormBorderStyle = FormBorderStyle.SizableToolWindow
                frm.StartPosition = FormStartPosition.CenterParent
                frm.ClientSize = New Size(320, 280)

                Dim svc As Windows.Forms.Design.IWindowsFormsEditorService = Nothing
                ' Inside a PropertyGrid the editor service shows the dialog for the grid; without
                ' a provider or service the form is shown on its own.
                If provider IsNot Nothing Then svc = TryCast(provider.GetService(GetType(Windows.Forms.Design.IWindowsFormsEditorService)), Windows.Forms.Design.IWindowsFormsEditorService)
                Dim res As DialogResult = If(svc IsNot Nothing, svc.ShowDialog(frm), frm.ShowDialog())
                ' Returning the copy hands the edited head to the caller; on Cancel or close the
                ' original instance is returned as is.
                If res = DialogResult.OK Then Return edit
            End Using
            Return value
        End Function
    End Class

End Class
End Namespace
