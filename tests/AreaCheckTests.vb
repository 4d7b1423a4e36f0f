' 範囲外検査: 出力のために描かれた、面からはみ出すフィールドがパターンのエラーに載る
Public Class AreaCheckTests

    Public Sub New()
        TestSettings.EnsureLoaded()
    End Sub

    ''' <summary>
    ''' Builds a filled-box shape field with AreaCheck switched on and puts it in the Layout layer
    ''' of face 0, the only place the test reads from.
    ''' </summary>
    Private Shared Sub add(ByVal lab As clsLabel, ByVal name As String, ByVal rc As Drawing.RectangleF)
        Dim fld As New clsLayoutField(lab, clsLayoutField.enFieldType.Shape, clsLayoutField.enFieldShapeType.BoxFill)
        fld.Name = name
        fld.Location = rc.Location
        fld.Size = rc.Size
        fld.AreaCheck = True
        lab.Label(0)(clsLabel.enLayer.Layout).Fields.Add(fld)
    End Sub

    <Fact> Public Sub FieldOutsideTheFaceIsListed()
        Using lab As New clsLabel(New Drawing.SizeF(50, 30), Drawing.Color.White)
            lab.ErrorMessageEnable = False
            ' The face is 50 by 30, so IN, at 40,20 and 10 by 10, ends exactly on the right and
            ' bottom edges and must not be listed, while OUT ends at 55,35 and must be.
            add(lab, "IN", New Drawing.RectangleF(40, 20, 10, 10))
            add(lab, "OUT", New Drawing.RectangleF(45, 25, 10, 10))
            Using ctl As New ctlLayout(lab, 0, New Drawing.SizeF(200, 200))
                ' The fields are checked only while the print image is drawn, so the error list is
                ' read after this call.
                ctl.LayoutMakePrintImage(False)
            End Using
            ' Each error entry is tab-separated with the field name in its second column, so this
            ' checks that OUT is the only field listed.
            Assert.Equal({"OUT"}, lab.ErrorList.Select(Function(e) e.Split(ControlChars.Tab)(1)).ToArray)
        End Using
    End Sub
End Class
