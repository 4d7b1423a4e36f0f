''' <summary>
''' Tests clsHanMapAuto, which takes a table of item quantities and lays the items out on pages.
''' Each test builds its table with Counts, sets MapEven and MapThreshold, runs one execute style,
''' and then reads the pages and records back. Counts always adds one row whose quantity is not a
''' number, so every run also sees a bad row.
''' </summary>
Public Class HanMapAutoTests
    Private Shared Function Counts(ParamArray values As Integer()) As DataTable
        Dim t As New DataTable
        t.Columns.Add("name")
        t.Columns.Add("qty")
        For i As Integer = 0 To values.Length - 1
            t.Rows.Add("item" & i, values(i))
        Next
        t.Rows.Add("bad", "x")
        Return t
    End Function

    <Fact> Public Sub Style40GroupsNeighboursWithinTheThreshold()
        Using m As New clsHanMapAuto(Counts(100, 95, 10), 1, 0)
            m.MapEven = 2
            m.MapThreshold = 10
            m.MapExecuteStyle40()
            Assert.Equal(2, m.MapPageCount())
            Assert.Equal(100, m.MapPage(0).PrintCount)
            ' 100 and 95 differ by 5, which is inside the threshold of 10. So they share page 0,
            ' printed 100 times, and the 95 item carries a loss of 5.
            Assert.Equal(5, m.MapPage(0).LossCount)
            Assert.Equal(2, m.MapRecord(1, 0).Index)
            ' Item 10 is alone on page 1. Its 5 prints and its finish count of 10 agree with it
            ' filling both of the MapEven 2 slots.
            Assert.Equal(5, m.MapPage(1).PrintCount)
            Assert.Equal(10, m.MapPage(1).FinishCount)
        End Using
    End Sub

    <Fact> Public Sub Style30PlacesEveryPieceWithItsSpare()
        Using m As New clsHanMapAuto(Counts(100, 95, 10), 1, 1)
            m.MapEven = 2
            m.MapThreshold = 10
            m.MapExecuteStyle30()
            Dim placed(2) As Integer
            For p As Integer = 0 To m.MapPageCount() - 1
                For Each r As clsHanMapAuto.clsMapRecord In m.MapPage(p).Record
                    ' placed only has slots for indices 0 to 2, so a record for the bad row would
                    ' throw here.
                    placed(r.Index) += r.Count
                Next
            Next
            ' Each expected total is the quantity plus one spare: 100+1, 95+1 and 10+1.
            Assert.Equal(New Integer() {101, 96, 11}, placed)
        End Using
    End Sub

    <Fact> Public Sub TooFewSlotsIsRefused()
        Using m As New clsHanMapAuto(Counts(5), 1, 0)
            m.MapEven = 1
            Assert.ThrowsAny(Of Exception)(Sub() m.MapExecuteStyle40())
        End Using
    End Sub
End Class
