' Splits per-row quantities from a DataTable into pages of MapEven slots each, where one row may
' fill one or several slots and each page has a single print count. The constructor builds a
' source list sorted by quantity, then MapExecuteStyle30 or MapExecuteStyle40 rebuilds m_map_page
' through add_map_page, which draws each slot's count from a record's Remain and tallies any
' shortfall as loss. Style30 runs grouping passes over widening ranges and ends with auto_map7 to
' place whatever is left. Style40 cuts the sorted list into runs and packs each run with
' auto_map_pack. MapPage and MapRecord read the result once an execute method has run.
Option Strict On
Option Explicit On

Namespace Luna
Public Class clsHanMapAuto
    Implements IDisposable

    ''' <summary>
    ''' One source row: Index is the DataTable row number, Count is its quantity plus spare, and
    ''' Remain is the part not yet placed on a page. add_map_page lowers Remain and Reset restores
    ''' it.
    ''' </summary>
    Public Class clsMapRecord
        Public Property Index As Integer = -1
        Public Property Count As Integer = 0
        Public Property Remain As Integer = 0
        Public Sub New(ByVal idx As Integer, ByVal cnt As Integer)
            Index = idx
            Count = cnt
            Remain = cnt
        End Sub
        Public Sub Reset()
            Remain = Count
        End Sub
        ''' <summary>
        ''' Comparison for List.Sort: larger Count first, equal Counts by ascending Index, and
        ''' Nothing after everything else. E.g. count 5 at row 3, 9 at row 1 and 5 at row 0 sort as
        ''' row 1, row 0, row 3.
        ''' </summary>
        Public Shared Function CompareRecord(ByVal x As clsMapRecord, ByVal y As clsMapRecord) As Integer
            If x Is Nothing AndAlso y Is Nothing Then
                Return 0
            ElseIf x Is Nothing Then
                Return 1
            ElseIf y Is Nothing Then
                Return -1
            End If
            If x.Count = y.Count Then
                Return x.Index.CompareTo(y.Index)
            Else
                Return -x.Count.CompareTo(y.Count)
            End If
        End Function
    End Class
    ''' <summary>
    ''' One output page; Record holds one entry per slot, possibly with the same Index several
    ''' times, and add_map_page fills in the counts.
    ''' </summary>
    Public Class clsMapPage
        Public Property Mark As Boolean = False
        Public Property PrintCount As Integer = 0
        Public Property FinishCount As Integer = 0
        Public Property LossCount As Integer = 0
        Public Property Record As New List(Of clsMapRecord)
        Public Function AddItem(ByVal idx As Integer, ByVal count As Integer) As Boolean
            Dim rec As New clsMapRecord(idx, count)
            Record.Add(rec)
        End Function
    End Class
    ''' <summary>
    ''' Sum of the positive raw quantities, without spare; it is only tested against zero.
    ''' </summary>
    Private m_total_count As Integer = 0
    ''' <summary>
    ''' Sorted by descending Count; all paging code addresses records by their position in this
    ''' list, not by row number.
    ''' </summary>
    Private m_map_source As List(Of clsMapRecord) = Nothing
    ''' <summary>
    ''' Nothing until an execute method runs; each run replaces it.
    ''' </summary>
    Private m_map_page As List(Of clsMapPage) = Nothing
    ''' <summary>
    ''' Slots per page: every page the mapping builds has exactly this many entries, and both
    ''' execute methods throw below 2.
    ''' </summary>
    Public Property MapEven As Integer = 0
    ''' <summary>
    ''' Largest difference in Remain or Count still treated as similar when grouping.
    ''' </summary>
    Public Property MapThreshold As Integer = 0
    ''' <summary>
    ''' Rows whose value is not positive or fails CInt are skipped, so Index keeps the original row
    ''' numbers with gaps. spare is added to each kept Count but not to m_total_count.
    ''' </summary>
    Public Sub New(ByVal sdata As DataTable, ByVal cindex As Integer, ByVal spare As Integer)
        Dim i As Integer, c As Integer
        Dim e As clsMapRecord
        m_total_count = 0
        m_map_source = New List(Of clsMapRecord)
        For i = 0 To sdata.Rows.Count - 1
            Try
                c = CInt(sdata.Rows(i)(cindex))
                If c > 0 Then
                    e = New clsMapRecord(i, c + spare)
                    m_map_source.Add(e)
                    m_total_count += c
                End If
            Catch ex As Exception
                Continue For
            End Try
        Next
        If m_total_count > 0 Then
            m_map_source.Sort(AddressOf clsMapRecord.CompareRecord)
        End If
    End Sub
    ''' <summary>
    ''' Dropping both lists makes MapPageCount return -1 afterwards.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                m_map_source = Nothing
                m_map_page = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub
#Region " IDisposable Support "
    Private disposedValue As Boolean
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    Public Function MapPageCount() As Integer
        ' -1 tells an unmapped or disposed instance apart from a mapping with zero pages.
        If m_map_page Is Nothing Then Return -1
        Return m_map_page.Count
    End Function
    ''' <summary>
    ''' m_map_page is Nothing until an execute method runs, so both readers need one to have run; an
    ''' index past the end gives Nothing.
    ''' </summary>
    Public Function MapPage(ByVal page_index As Integer) As clsMapPage
        Dim ret As clsMapPage = Nothing
        If m_map_page.Count > page_index Then
            ret = m_map_page(page_index)
        End If
        Return ret
    End Function
    Public Function MapRecord(ByVal page_index As Integer, ByVal item_index As Integer) As clsMapRecord
        Dim ret As clsMapRecord = Nothing
        If m_map_page.Count > page_index Then
            With m_map_page(page_index)
                If .Record.Count > item_index Then
                    ret = .Record(item_index)
                End If
            End With
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Lets a repeated execute start again from the full counts.
    ''' </summary>
    Private Sub reset_source()
        For Each c As clsMapRecord In m_map_source
            c.Reset()
        Next
    End Sub
    Public Function MapExecuteStyle30() As Boolean
        If Me.MapEven < 2 OrElse m_map_source Is Nothing OrElse m_total_count = 0 Then
            Throw New Exception(clsMessage.Text("自動割り付け条件設定が無効"))
        End If
        Dim i As Integer, inc As Integer
        m_map_page = New List(Of clsMapPage)
        reset_source()
        ' First grouping pass at the full threshold, then split-fill groups needing at least two
        ' small records, then those needing one.
        auto_map1(Me.MapThreshold)
        auto_map3(Me.MapThreshold, 2)
        auto_map3(Me.MapThreshold, 1)
        ' Step for the sweeps below: threshold 25 gives inc 10, so the passes run at ranges 1, 11
        ' and 21; threshold 0 skips them.
        Select Case Me.MapThreshold
            Case Is < 10
                inc = 1
            Case Is < 100
                inc = 10
            Case Else
                inc = 100
        End Select
        For i = 1 To Me.MapThreshold Step inc
            auto_map1(i)
        Next
        For i = 1 To Me.MapThreshold Step inc
            auto_map3(i, 2)
        Next
        For i = 1 To Me.MapThreshold Step inc
            auto_map3(i, 1)
        Next
        ' auto_map7 runs last and leaves every Remain at zero.
        auto_map5(Me.MapThreshold, 2)
        auto_map7()
    End Function
    Public Function MapExecuteStyle40() As Boolean
        If Me.MapEven < 2 OrElse m_map_source Is Nothing OrElse m_total_count = 0 Then
            Throw New Exception(clsMessage.Text("自動割り付け条件設定が無効"))
        End If
        m_map_page = New List(Of clsMapPage)
        reset_source()
        ' left is the first position of the current run of consecutive sorted records.
        Dim left As Integer = 0
        Dim i As Integer, c As Integer, d As Integer
        With m_map_source
            For i = 1 To .Count - 1
                c = i - left + 1
                ' A run closes before record i when adding it would exceed MapEven records, or
                ' when its Count is more than MapThreshold below the run's first Count. E.g.
                ' MapEven 3, threshold 10, counts 50, 45, 38: 38 is 12 below 50, so 50 and 45 are
                ' packed and 38 starts a new run.
                If c <= Me.MapEven Then
                    d = .Item(left).Count - .Item(i).Count
                    If d > Me.MapThreshold Then
                        auto_map_pack(left, i - 1)
                        left = i
                    End If
                Else
                    auto_map_pack(left, i - 1)
                    left = i
                End If
            Next
            ' After the loop i equals the list count, or 1 for a single record, so this packs the
            ' last run.
            If left < i Then
                auto_map_pack(left, i - 1)
            End If
        End With
    End Function
    ''' <summary>
    ''' Each record with Remain left acts as an anchor and collects the following records within
    ''' range of the anchor's Remain, stopping at the first one outside it. Only a full set of
    ''' MapEven becomes a page, printed at the anchor's Remain. E.g. MapEven 4, range 5, Remain 100,
    ''' 98, 96, 95: one page at 100, loss 2+4+5 = 11.
    ''' </summary>
    Private Sub auto_map1(ByVal range As Integer)
        Dim c1 As Integer, c2 As Integer, i As Integer()
        Dim page As New List(Of Integer)
        For idx As Integer = 0 To m_map_source.Count - 1
            c1 = m_map_source(idx).Remain
            If c1 > 0 Then
                page.Clear()
                page.Add(idx)
                For h As Integer = idx + 1 To m_map_source.Count - 1
                    c2 = m_map_source(h).Remain
                    If c2 > 0 Then
                        If map_cmp(c1, c2, range) = False Then
                            Exit For
                        End If
                        page.Add(h)
                        If page.Count >= Me.MapEven Then
                            i = page.ToArray
                            add_map_page(i, 0)
                            Exit For
                        End If
                    End If
                Next h
            End If
        Next
    End Sub
    ''' <summary>
    ''' Walks from the smallest records toward larger ones. An anchor gathers up to MapEven-2
    ''' earlier records within range; the remaining k slots go to one larger record whose Remain is
    ''' within range of k times the last gathered Remain, split k ways. nmin is the fewest gathered
    ''' records accepted.
    ''' </summary>
    Private Sub auto_map3(ByVal range As Integer, ByVal nmin As Integer)
        Dim k As Integer, cur As Integer, prt As Integer, c As Integer, f As Integer
        Dim h As Integer
        Dim page As New List(Of Integer)
        If Me.MapEven >= 3 Then
            For idx As Integer = m_map_source.Count - 1 To 1 Step -1
                cur = m_map_source(idx).Remain
                If cur > 0 Then
                    f = cur
                    page.Clear()
                    page.Add(idx)
                    For h = idx - 1 To 0 Step -1
                        If page.Count >= Me.MapEven - 2 Then Exit For
                        prt = m_map_source(h).Remain
                        If prt > 0 Then
                            If map_cmp(cur, prt, range) = False Then
                                Exit For
                            End If
                            page.Add(h)
                            f = prt
                        End If
                    Next h
                    If page.Count >= nmin AndAlso page.Count < Me.MapEven - 1 Then
                        k = Me.MapEven - page.Count
                        c = f * k
                        ' Resumes at the first record not yet examined, or at the one that failed
                        ' the range test; if gathering passed position 0, h is -1 and nothing is
                        ' searched.
                        For h = h To 0 Step -1
                            prt = m_map_source(h).Remain
                            If prt > 0 AndAlso map_cmp(c, prt, range) Then
                                ' Share per slot, rounded up. E.g. MapEven 4, Remain 50 and 52
                                ' gathered (f 52), k 2, c 104: a record with 106 gives 53 per
                                ' slot, and the page prints at 53.
                                prt = (prt + (k - 1)) \ k
                                Dim c2 As Integer, c3 As Integer, p(Me.MapEven - 1) As Integer
                                Array.Copy(page.ToArray, p, page.Count)
                                c2 = page.Count
                                For i As Integer = 0 To k - 1
                                    p(c2) = h
                                    c2 += 1
                                Next i
                                c3 = (If(f > prt, f, prt))
                                add_map_page(p, c3)
                                Exit For
                            End If
                        Next h
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Gathers every following record within range of the anchor. When the group size divides
    ''' MapEven, each record fills MapEven/size slots at the anchor's Remain divided by that number
    ''' and rounded up. Groups larger than MapEven leave a remainder and are skipped. E.g. MapEven 4
    ''' with Remain 30 and 28 gives slots 15, 15, 15, 13 and loss 2.
    ''' </summary>
    Private Sub auto_map5(ByVal range As Integer, ByVal nmin As Integer)
        Dim main1 As Integer, ic1 As Integer, ic2 As Integer, c As Integer, nc As Integer, i As Integer, j As Integer
        Dim page As New List(Of Integer)
        For h As Integer = 0 To m_map_source.Count - 1
            ic1 = m_map_source(h).Remain
            If ic1 > 0 Then
                page.Clear()
                page.Add(h)
                For h2 As Integer = h + 1 To m_map_source.Count - 1
                    ic2 = m_map_source(h2).Remain
                    If ic2 > 0 Then
                        If Not map_cmp(ic1, ic2, range) Then
                            Exit For
                        End If
                        page.Add(h2)
                    End If
                Next h2
                If page.Count >= nmin Then
                    c = Me.MapEven Mod page.Count
                    If c = 0 Then
                        main1 = Me.MapEven \ page.Count
                        nc = (ic1 + (main1 - 1)) \ main1
                        With New List(Of Integer)
                            For i = 0 To main1 - 1
                                For j = 0 To page.Count - 1
                                    .Add(page.Item(j))
                                Next j
                            Next i
                            Dim pag As Integer() = .ToArray
                            ' Puts each record's repeated slots next to each other.
                            Array.Sort(pag)
                            add_map_page(pag, nc)
                        End With
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Each record still holding Remain gets a page of its own: MapEven slots at Remain/MapEven
    ''' rounded up, which always empties it. E.g. Remain 10, MapEven 4 gives 3, 3, 3, 1 with loss 2.
    ''' </summary>
    Private Sub auto_map7()
        Dim i As Integer, icount As Integer, c As Integer, j As Integer
        For i = 0 To m_map_source.Count - 1
            icount = m_map_source(i).Remain
            If icount > 0 Then
                c = (icount + (Me.MapEven - 1)) \ Me.MapEven
                With New List(Of Integer)
                    For j = 0 To Me.MapEven - 1
                        .Add(i)
                    Next
                    add_map_page(.ToArray, c)
                End With
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds one page from positions idx1..idx2. A run of exactly MapEven gets one slot each with
    ''' c 0, a single record fills every slot, and otherwise slots go out from the smallest record
    ''' upward in proportion to Count.
    ''' </summary>
    Private Sub auto_map_pack(ByVal idx1 As Integer, ByVal idx2 As Integer)
        Dim c As Integer = 0
        Dim itemp As New List(Of Integer)
        If idx2 - idx1 + 1 = Me.MapEven Then
            For i As Integer = idx1 To idx2
                itemp.Add(i)
            Next
        Else
            With m_map_source
                Dim cct As Integer, h As Integer, pc As Integer, fq As Boolean
                Dim p_res As Integer, p_rem As Integer, p_cal As Double, p_cnt As Integer, p_con As Integer
                If idx2 - idx1 = 0 Then
                    For h = 0 To Me.MapEven - 1
                        itemp.Add(idx1)
                    Next
                    ' E.g. Count 10, MapEven 4 prints 3 per slot.
                    c = CInt(Math.Ceiling(.Item(idx1).Count / Me.MapEven))
                Else
                    p_res = 0
                    p_rem = 0
                    For h = idx1 To idx2
                        p_res += .Item(h).Count
                    Next
                    p_cnt = idx2
                    p_con = 0
                    fq = False
                    ' Each record gets ceil(Count / (remaining total / remaining slots)) slots,
                    ' and c keeps the largest per-slot count. E.g. MapEven 4, counts 60 and 20: 20
                    ' gets 1 slot at 20, then 60 gets 3 slots at 20, so the page prints 20 with no
                    ' loss.
                    For cct = 0 To Me.MapEven - 1
                        If p_con > 0 Then
                            itemp.Add(p_cnt)
                            p_con -= 1
                        Else
                            ' The first slot stays on idx2; later moves go to the next larger
                            ' record and wrap back to idx2 after idx1.
                            If fq = True Then
                                If p_cnt > idx1 Then
                                    p_cnt -= 1
                                Else
                                    p_cnt = idx2
                                End If
                            End If
                            ' Once the whole total is assigned, any further slot is added without
                            ' changing c.
                            If p_res > 0 Then
                                pc = .Item(p_cnt).Count
                                p_cal = p_res / (Me.MapEven - cct)
                                If p_cal > 0 Then
                                    p_con = CInt(Math.Ceiling(pc / p_cal))
                                Else
                                    p_con = 0
                                End If
                                Dim cc As Integer
                                If p_con > 0 Then
                                    cc = CInt(Math.Ceiling((pc / p_con)))
                                Else
                                    cc = 1
                                End If
                                If c < cc Then c = cc
                                p_res -= pc
                                p_con -= 1
                            End If
                            fq = True
                            itemp.Add(p_cnt)
                        End If
                    Next cct
                End If
            End With
        End If
        itemp.Sort()
        Dim pag As Integer() = itemp.ToArray
        add_map_page(pag, c)
    End Sub
    ''' <summary>
    ''' recs holds positions in m_map_source, one per slot. A positive count fixes the print count;
    ''' 0 uses the first slot's Remain. Each slot takes the smaller of that and the current Remain,
    ''' so a repeated record is drawn down slot by slot. The page keeps the largest slot, the sum of
    ''' slots and the total shortfall.
    ''' </summary>
    Private Sub add_map_page(ByVal recs As Integer(), ByVal count As Integer)
        Dim tcount As Integer, fcount As Integer, r As Integer, ic As Integer
        Dim page As New clsMapPage
        Dim prt As Integer
        If count = 0 Then
            prt = m_map_source(recs(0)).Remain
        ElseIf count > 0 Then
            prt = count
        End If
        tcount = 0
        fcount = 0
        r = 0
        For Each i As Integer In recs
            With m_map_source(i)
                If .Remain < prt Then
                    ic = .Remain
                    r += prt - .Remain
                Else
                    ic = prt
                End If
                .Remain -= ic
                ' The page stores the DataTable row number, not the list position.
                page.AddItem(.Index, ic)
            End With
            If tcount < ic Then tcount = ic
            fcount += ic
        Next
        With page
            .PrintCount = tcount
            .FinishCount = fcount
            .LossCount = r
        End With
        m_map_page.Add(page)
    End Sub
    ''' <summary>
    ''' True when d1 and d2 differ by at most range; with range 5, 50 matches 55 but not 56.
    ''' </summary>
    Private Function map_cmp(ByVal d1 As Integer, ByVal d2 As Integer, ByVal range As Integer) As Boolean
        If d1 < d2 - range OrElse d1 > d2 + range Then Return False
        Return True
    End Function
End Class
End Namespace
