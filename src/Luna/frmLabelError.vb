' Shows the error lines of one source, taken in this order of precedence: a label, a sheet info or
' a print info, whichever property the caller set. On load, the chosen source sets the window
' title and the leading columns. Each tab-separated error line then becomes a list view row,
' coloured by an optional category prefix. The buttons close the form with distinct dialog
' results: Ignore after clearing the source's errors, OK unless printing is blocked, and Abort to
' cancel printing.
Option Explicit On
Option Strict On

Imports System.Text

Namespace Luna
Public Class frmLabelError
    Inherits clsBaseForm

    '   display control
    '----------------------------------------------------------------
    '
    '----------------------------------------------------------------

    '   member
    '----------------------------------------------------------------
    '   Mé‚ÌéŒ¾
    Private mlabel As clsLabel = Nothing
    ''' <summary>
    ''' Set by the caller before the form loads; it is consulted only when no label was set.
    ''' </summary>
    Private mhan_info As clsHanSheet.clsHanSheetInfo = Nothing
    Private mprint_info As clsLabelPrint.clsLabelPrintInfo = Nothing

    ''' <summary>
    ''' The raw lines as read from the source; the display loop works on split copies, so copying
    ''' later yields the lines unchanged, prefixes included.
    ''' </summary>
    Private merrorlist As List(Of String) = Nothing             'مSỒŠi[
    ''' <summary>
    ''' Becomes True once any line carries category 3; it is never reset while the form is open.
    ''' </summary>
    Private mprint_prohibit As Boolean = False                  'Œó‚Ì‚ª‘¶Ý‚µ‚½ê‡True

    '   property
    '----------------------------------------------------------------
    '@label@ŽÀ‘istance‚Ì•ÛŽ
    Public Property Label() As clsLabel
        Get
            Return mlabel
        End Get
        Set(ByVal value As clsLabel)
            mlabel = value
        End Set
    End Property
    '@happuri_info@ŽÀ‘istance‚Ì•ÛŽ
    Public Property HanInfo() As clsHanSheet.clsHanSheetInfo
        Get
            Return mhan_info
        End Get
        Set(ByVal value As clsHanSheet.clsHanSheetInfo)
            mhan_info = value
        End Set
    End Property
    '@print_info@ŽÀ‘istance‚Ì•ÛŽ
    Public Property PrintInfo() As clsLabelPrint.clsLabelPrintInfo
        Get
            Return mprint_info
        End Get
        Set(ByVal value As clsLabelPrint.clsLabelPrintInfo)
            mprint_info = value
        End Set
    End Property
    '   initalize
    Private Sub frmLabelError_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '   GuCxg‚ð‰Šú‰»
        If (mlabel IsNot Nothing) Then
            ' ÌŽ®ƒ‰ƒxƒ‹ƒeƒvƒŒ[ƒg
            Me.Text = String.Format(clsMessage.Text("ラベルエラー - {0}"), Label.LabelFile)
            ' Label sources add two leading columns and no toggle checkbox.
            merrorlist = Label.ErrorList()
            With lvError
                .Clear()
                .Columns.Add(clsMessage.Text("パターン"), 20, HorizontalAlignment.Left)
                .Columns.Add(clsMessage.Text("フィールド"), 20, HorizontalAlignment.Left)
            End With
        ElseIf (mhan_info IsNot Nothing) Then
            ' happuri_info
            Me.Text = clsMessage.Text("版割り付けエラー")
            merrorlist = mhan_info.ErrorList
            With lvError
                .Clear()
                .Columns.Add(clsMessage.Text("行/パターン"), 20, HorizontalAlignment.Left)
                .Columns.Add("", 20, HorizontalAlignment.Left)
            End With
            ' Checked means the source's errors are switched off, the inverse of ErrorListEnable;
            ' setting it here also fires cbErrorOff_CheckedChanged, which writes back the same
            ' value.
            cbErrorOff.Visible = True
            cbErrorOff.Checked = (mhan_info.ErrorListEnable = False)
        ElseIf (mprint_info IsNot Nothing) Then
            Me.Text = clsMessage.Text("差込印刷割り付けエラー")
            merrorlist = mprint_info.ErrorList
            With lvError
                .Clear()
                .Columns.Add(clsMessage.Text("行/パターン"), 20, HorizontalAlignment.Left)
                .Columns.Add("", 20, HorizontalAlignment.Left)
            End With
            cbErrorOff.Visible = True
            cbErrorOff.Checked = (mprint_info.ErrorListEnable = False)
        Else
            ' With no source set, the loop adds no rows and copying puts nothing on the clipboard.
            merrorlist = New List(Of String)
        End If

        With Me.lvError
            'Èì‚³‚ðˆê’U¢X‚µ‚Ä‚µ‚Ü‚¤
            Dim fa As New Font(.Font.Name, .Font.Size, FontStyle.Bold)
            ' These come after the two source-specific columns, so a line's third tab field lands
            ' under the error column.
            .Columns.Add(clsMessage.Text("エラー"), 120, HorizontalAlignment.Left)
            .Columns.Add(clsMessage.Text("内容"), 90, HorizontalAlignment.Left)
            For Each Line As String In merrorlist
                Dim word() As String = Line.Split(CChar(vbTab))

                '   col”ˆê’v‚³‚¹‚é
                Do While (.Columns.Count < word.Length)
                    .Columns.Add("", 60, HorizontalAlignment.Left)
                Loop

                Dim cate As Integer = 0
                Dim message As String = word(2)
                ' The pattern matches '&', one digit, '&', then anything; for example "&3&Bad
                ' value" gives cate 3 and shows "Bad value", since the first Substring takes the
                ' digit and the second drops the three-character prefix.
                If (message Like "&#&*") Then
                    cate = CInt(message.Substring(1, 1))
                    word(2) = message.Substring(3)
                End If

                Dim item As New ListViewItem(word)

                ' Category 0, or any digit other than 1 to 3, keeps default colours; 2 and 3 look
                ' alike, but only 3 blocks printing.
                Select Case cate
                    Case 1 'ˆ—‘Ώœƒoƒbƒ`
                        item.BackColor = Color.PaleGreen
                        item.Font = fa
                    Case 2 '×ƒGƒ‰[ˆÈ‰º
                        item.ForeColor = Color.White
                        item.BackColor = Color.Red
                        item.Font = fa
                    Case 3 '‘z’èŠO“ü—Íƒ`ƒFƒbƒN
                        item.ForeColor = Color.White
                        item.BackColor = Color.Red
                        item.Font = fa
                        mprint_prohibit = True
                End Select

                .Items.Add(item)
            Next
            ' Content-based sizing replaces the initial widths given above.
            .AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
        End With


    End Sub
    '   new
    '       clear
    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        ' Clears the same source that Load chose, using the same precedence.
        If (Me.mlabel IsNot Nothing) Then
            mlabel.ErrorListClear()
        ElseIf (Me.mhan_info IsNot Nothing) Then
            mhan_info.ErrorListClear()
        ElseIf (Me.mprint_info IsNot Nothing) Then
            mprint_info.ErrorListClear()
        End If
        '@elist clear‚µ‚½–Ú‚½‚µ‚Ü‚·
        Me.DialogResult = System.Windows.Forms.DialogResult.Ignore
        Me.Close()
    End Sub
    '       ok
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        ' Blocking applies only when the caller has shown the cancel-print button; the form then
        ' stays open after the warning, so the user must cancel printing instead.
        If (cmdCancelPrint.Visible = True AndAlso mprint_prohibit = True) Then
            '   ˆó“ü‚ð‚Å‚«‚È‚¢.
            MessageBox.Show(Me, "パターンの内容に問題があるため印刷できません", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    '       ˆóŽüŽÀsƒLƒƒƒ“ƒZƒ‹
    Private Sub cmdCancelPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancelPrint.Click
        ' Abort lets the caller tell a cancelled print apart from OK and from the Ignore result
        ' that follows clearing.
        Me.DialogResult = System.Windows.Forms.DialogResult.Abort
        Me.Close()
    End Sub
    '       “à—eƒRƒs[
    Private Sub cmdCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCopy.Click
        Dim str As New StringBuilder()
        For Each v As String In Me.merrorlist
            str.AppendLine(v)
        Next
        ' An empty list leaves the clipboard untouched.
        If str.Length > 0 Then
            Clipboard.SetText(str.ToString)
        End If
    End Sub
    '       elist visible
    Private Sub cbErrorOff_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbErrorOff.CheckedChanged
        Dim cb As CheckBox = CType(sender, CheckBox)
        ' A label source has no enable flag, so toggling does nothing in that case.
        If mlabel IsNot Nothing Then

        ElseIf mhan_info IsNot Nothing Then
            mhan_info.ErrorListEnable = (cb.Checked = False)
        ElseIf mprint_info IsNot Nothing Then
            mprint_info.ErrorListEnable = (cb.Checked = False)
        End If
    End Sub

    '   ˆóŽüŽÀsƒLƒƒƒ“ƒZƒ‹ƒ{ƒ^ƒ“‚ÌŽg—p
    Public Property cmdCancelPrintVisible As Boolean
        Set(ByVal value As Boolean)
            ' Showing this button turns the form into a pre-print check, in which category-3
            ' errors refuse OK.
            cmdCancelPrint.Visible = value
        End Set
        Get
            Return cmdCancelPrint.Visible
        End Get
    End Property
End Class

End Namespace
