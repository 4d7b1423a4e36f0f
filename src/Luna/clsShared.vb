' Shared helpers for the UI layer: a settings object held for the whole application with a lookup
' that swallows errors, overriding the default UI font in My.Settings, splitting text on line
' breaks, swapping two values, scaling a size to fit a box while keeping its aspect ratio, and
' expanding or collapsing PropertyGrid categories by matching their labels. The only shared state
' is the settings object, assigned through ParentSetting and read by ParentSettingItem.
Imports System.Configuration

Namespace Luna
Public Class clsShared
  ''' <summary>
  ''' Assigned from outside through ParentSetting; it stays Nothing until then.
  ''' </summary>
  Private Shared luna_my_setting As ApplicationSettingsBase
  Public Shared Property ParentSetting() As ApplicationSettingsBase
    Get
      Return luna_my_setting
    End Get
    Set(ByVal Value As ApplicationSettingsBase)
      luna_my_setting = Value
    End Set
  End Property
  ''' <summary>
  ''' Any exception, such as an unknown setting name or no settings object assigned yet, is caught,
  ''' and Nothing is returned instead.
  ''' </summary>
  Public Shared Function ParentSettingItem(ByVal nm As String) As Object
    Dim obj As Object = Nothing
    Try
      obj = luna_my_setting(nm)
    Catch ex As Exception
    End Try
    Return obj
  End Function
  ''' <summary>
  ''' Windows描画関係のデフォルトフォントを上書きする
  ''' </summary>
  ''' <param name="fname"></param>
  ''' <param name="fsize"></param>
  ''' <remarks></remarks>
  Public Shared Sub UiFontOverride(ByVal fname As String, ByVal fsize As String)
    ' An empty argument leaves that setting as it is; the size is stored as the string it was
    ' given.
    If fname.Length > 0 Then My.Settings.uiDefaultFontName = fname
    If fsize.Length > 0 Then My.Settings.uiDefaultFontSize = fsize
  End Sub
  ''' <summary>
  ''' 「改行」を含む文字列わ分解する(vbCrLf/vbLF)
  ''' </summary>
  ''' <param name="txt"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function TextSplitCrLf(ByVal txt As String) As String()
    ' CRLF is first reduced to LF so that a pair gives one break, not an empty extra element.
    ' Example: "a" CRLF "b" LF "c" gives {"a","b","c"}; a lone CR is not treated as a break.
    Return txt.Replace(vbCrLf, vbLf).Split(vbLf)
  End Function
  ''' <summary>
  ''' 値の入れ替え
  ''' </summary>
  ''' <typeparam name="T"></typeparam>
  ''' <param name="LeftParam"></param>
  ''' <param name="RightParam"></param>
  ''' <remarks></remarks>
  Public Shared Sub Swap(Of T)(ByRef LeftParam As T, ByRef RightParam As T)
    Dim tmp As T = LeftParam
    LeftParam = RightParam
    RightParam = tmp
  End Sub
  ''' <summary>
  ''' 指定された幾何情報の中に収まるサイズを返す
  ''' </summary>
  ''' <param name="orgsize"></param>
  ''' <param name="fitsize"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function ImageSizeFit(ByVal orgsize As SizeF, ByVal fitsize As SizeF) As SizeF
    Dim rX As Double = fitsize.Width / orgsize.Width
    Dim rY As Double = fitsize.Height / orgsize.Height
    ' The smaller ratio makes both sides fit and keeps the aspect ratio. Example: 400x200 into
    ' 100x100 gives ratios 0.25 and 0.5, so the result is 100x50; a larger box enlarges the size.
    Dim rBase As Double = Math.Min(rX, rY)
    Return New SizeF(CType(orgsize.Width * rBase, Single), CType(orgsize.Height * rBase, Single))
  End Function
  ''' <summary>
  ''' 指定された幾何情報の中に収まるサイズを返す
  ''' </summary>
  ''' <param name="orgsize"></param>
  ''' <param name="fitsize"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function ImageSizeFit(ByVal orgsize As Size, ByVal fitsize As Size) As Size
    ' VB's / on integers gives a Double, so the ratio is not truncated. Example: 640x480 into
    ' 100x100 gives the ratio 0.15625 and, after CInt rounding, 100x75.
    Dim rX As Double = fitsize.Width / orgsize.Width
    Dim rY As Double = fitsize.Height / orgsize.Height
    Dim rBase As Double = Math.Min(rX, rY)
    Return New Size(CInt(orgsize.Width * rBase), CInt(orgsize.Height * rBase))
  End Function
  ''' <summary>
  ''' プロパティグリッドの見出しのExpanded操作
  ''' </summary>
  ''' <param name="prg"></param>
  ''' <param name="cate"></param>
  ''' <param name="cond"></param>
  ''' <param name="first_time"></param>
  ''' <remarks></remarks>
  Public Shared Sub PropertyGridCollapse(ByVal prg As PropertyGrid, ByVal cate As String, ByVal cond As String, ByRef first_time As Boolean)
    If prg.SelectedGridItem Is Nothing = True Then Exit Sub
    Dim pgi As GridItem = prg.SelectedGridItem
    Dim root As GridItem = Nothing
    While True
      If pgi.GridItemType = GridItemType.Root Then
        root = pgi
        Exit While
      End If
      pgi = pgi.Parent
    End While
    Dim root_sub As GridItem
    Dim expflg As Boolean
    Dim ccnt As Integer
    If root Is Nothing = False Then
      ' After the first call, an expanded matching category means the grid is left as it is, so an
      ' expansion made between calls is kept.
      If first_time = False Then
        For Each root_sub In root.GridItems
          With root_sub
            If .GridItemType = GridItemType.Category Then
              ccnt = .Label.IndexOf(cate)
              expflg = False
              Select Case cond
                Case "="
                  expflg = (ccnt = 0)
                Case "<"
                  expflg = (ccnt < 0)
                Case ">="
                  expflg = (ccnt >= 0)
                Case "<>"
                  expflg = (ccnt <> 0)
              End Select
              If expflg And .Expanded = True Then Return
            End If
          End With
        Next
      End If
      For Each root_sub In root.GridItems
        With root_sub
          If .GridItemType = GridItemType.Category Then
            ccnt = .Label.IndexOf(cate)
            expflg = False
            Select Case cond
              Case "="
                expflg = (ccnt = 0)
              Case "<"
                expflg = (ccnt < 0)
              Case ">="
                expflg = (ccnt >= 0)
              Case "<>"
                expflg = (ccnt <> 0)
            End Select
            If expflg = True Then
              .Expanded = False
            Else
              .Expanded = True
            End If
          End If
        End With
      Next
      ' Cleared only after a root was found and the categories were set, so the next call runs the
      ' early-return check above.
      first_time = False
    End If
  End Sub
  ''' <summary>
  ''' プロパティグリッドの見出しのExpanded操作
  ''' </summary>
  ''' <param name="prg"></param>
  ''' <param name="cate"></param>
  ''' <param name="match"></param>
  ''' <param name="expand"></param>
  ''' <remarks></remarks>
  Public Shared Sub PropertyGridExpand(ByVal prg As PropertyGrid, ByVal cate As String, ByVal match As Boolean, ByVal expand As Boolean)
    ' With no selection there is no path to the root, so the grid is left unchanged.
    If prg.SelectedGridItem Is Nothing = True Then Exit Sub
    Dim pgi As GridItem = prg.SelectedGridItem
    Dim root As GridItem = Nothing
    While True
      If pgi.GridItemType = GridItemType.Root Then
        root = pgi
        Exit While
      End If
      pgi = pgi.Parent
    End While
    Dim root_sub As GridItem
    Dim expflg As Boolean
    Dim ccnt As Integer
    If root Is Nothing = False Then
      For Each root_sub In root.GridItems
        With root_sub
          If .GridItemType = GridItemType.Category Then
            ccnt = .Label.IndexOf(cate)
            expflg = False
            ' match True acts on categories whose label contains cate, match False on those that
            ' don't; expand is applied only to the categories selected, and the others keep their
            ' state.
            If ccnt >= 0 AndAlso match <> False Then
              expflg = True
            ElseIf ccnt < 0 AndAlso match = False Then
              expflg = True
            End If
            If expflg = True Then
              .Expanded = expand
            End If
          End If
        End With
      Next
    End If
  End Sub
End Class
End Namespace
