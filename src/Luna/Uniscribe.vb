' Lays out one line of text as wrapped character cells using Uniscribe script-string analysis.
' ParseLine analyzes the text once and reads back the string size, the output character count and
' the per-character logical attributes. It turns the caret stops into a list of split points. It
' then walks consecutive split points to give each character a rectangle, starting a new line
' whenever the width would be exceeded, and calls back_to_breakable to pull back characters
' already placed. The results are read through GetInfo and AreaRect after ParseLine. The analysis
' handle in m_ssa is released by the next ParseLine or by Dispose.
Imports System.Runtime.InteropServices

Namespace Luna
Public Class Uniscribe
  Implements IDisposable
#Region "Win32対応"
  ''' <summary>
  ''' HRESULT success value; every Uniscribe call here is tested against it.
  ''' </summary>
  Private Const S_OK As Integer = 0
  ' ScriptStringAnalyse
  Private Const SSA_FALLBACK As UInteger = &H20&
  Private Const SSA_BREAK As UInteger = &H40&
  Private Const SSA_GLYPHS As UInteger = &H80&
  Private Const SSA_HOTKEY As UInteger = &H400&
  Private Const SSA_HIDEHOTKEY As UInteger = &H2000&
  Private Const SSA_HOTKEYONLY As UInteger = (SSA_HOTKEY Or SSA_HIDEHOTKEY)
  ''' <summary>
  ''' Stores a handle in pssa that must be released with ScriptStringFree; the pointers returned by
  ''' the ScriptString_p* getters point into data owned by that handle.
  ''' </summary>
  Public Declare Auto Function ScriptStringAnalyse Lib "usp10.dll" ( _
ByVal hdc As IntPtr, ByVal cString As String, ByVal nString As Integer, _
ByVal cGlyphs As Integer, ByVal iCharset As Integer, _
ByVal dwFlags As UInteger, ByVal iReqWidth As Integer, _
ByRef psControl As UInteger, ByRef psState As UInteger, _
ByVal piDx As IntPtr, ByVal pTabdef As IntPtr, ByVal pbInClass As IntPtr, _
ByRef pssa As IntPtr) As Integer
  Public Declare Auto Function ScriptStringFree Lib "usp10.dll" (ByRef pssa As IntPtr) As IntPtr
  Public Declare Auto Function ScriptStringCPtoX Lib "usp10.dll" ( _
ByVal ssa As IntPtr, _
ByVal icp As Integer, _
ByVal fTrailing As Boolean, _
ByRef pX As Integer) As Integer
  Public Declare Auto Function ScriptStringXtoCP Lib "usp10.dll" ( _
ByVal ssa As IntPtr, ByVal iX As Integer, _
ByRef iCh As Integer, ByRef iTrailing As Integer) As Integer
  Public Declare Auto Function ScriptString_pSize Lib "usp10.dll" (ByVal pssa As IntPtr) As IntPtr
  Public Declare Auto Function ScriptString_pLogAttr Lib "usp10.dll" (ByVal pssa As IntPtr) As IntPtr
  Public Declare Auto Function ScriptString_pcOutChars Lib "usp10.dll" (ByVal pssa As IntPtr) As IntPtr

  ''' <summary>
  ''' One byte per character, matching the SCRIPT_LOGATTR bits; fCharStop marks the split points,
  ''' and fWordStop and fWhiteSpace decide where a wrapped line may be pulled back.
  ''' </summary>
  <Flags()> _
  Public Enum enLogAttributes As Byte
    fSoftBreak = &H1
    fWhiteSpace = &H2
    fCharStop = &H4
    fWordStop = &H8
    fInvalid = &H10
    fReserved1 = &H20
    fReserved2 = &H40
    fReserved3 = &H80
  End Enum
#End Region
  ''' <summary>
  ''' Serves two roles: a split point (idx, xpos, atr) in m_char_split, or a placed character (idx,
  ''' chr, atr, rct, xadd) in m_char_info.
  ''' </summary>
  Public Structure strUniscribeCharInfo
    Public idx As Integer
    Public chr As String
    Public xpos As Integer
    Public atr As enLogAttributes
    Public rct As Drawing.Rectangle
    Public xadd As Single
    ''' <summary>
    ''' Constructor for placed characters; xpos stays 0 because the position is held in rct, and
    ''' xadd is the centering offset used in fixed-pitch mode.
    ''' </summary>
    Public Sub New(ByVal pidx As Integer, ByVal pchr As String, ByVal patr As enLogAttributes, ByVal prct As Rectangle, ByVal pxadd As Single)
      Me.idx = pidx
      Me.chr = pchr
      Me.xpos = 0
      Me.atr = patr
      Me.rct = prct
      Me.xadd = pxadd
    End Sub
    ''' <summary>
    ''' Constructor for split points: only the caret x position and attributes are known at this
    ''' stage.
    ''' </summary>
    Public Sub New(ByVal pidx As Integer, ByVal px As Integer, ByVal patr As enLogAttributes)
      Me.New(pidx, "", patr, Rectangle.Empty, 0)
      Me.xpos = px
    End Sub
  End Structure
  ''' <summary>
  ''' Layout settings copied into the class at construction; ParseLine reads width, line_height,
  ''' line_gap, char_pitch, char_gap, kinsoku and itemize_header.
  ''' </summary>
  Public Structure strUniscribeFormatInfo
    Public width As Integer
    Public line_height As Single
    Public line_gap As Single
    ''' <summary>
    ''' Zero selects proportional layout using measured widths plus char_gap; a nonzero value puts
    ''' each character in a cell of this fixed width.
    ''' </summary>
    Public char_pitch As Single
    Public char_gap As Single
    Public kinsoku As clsKinsoku
    ''' <summary>
    ''' Characters which, when first on the first line, set the indent used by every following
    ''' wrapped line.
    ''' </summary>
    Public itemize_header As String
    Public fold_position1 As Single
    Public fold_position2 As Single
    Public fold_crlf As Boolean
  End Structure

  Private m_format_info As strUniscribeFormatInfo
  ''' <summary>
  ''' Analysis handle, owned by this instance; it is replaced on each ParseLine.
  ''' </summary>
  Private m_ssa As IntPtr
  Private m_area_size As Size
  Private m_outchar As Integer
  ''' <summary>
  ''' Character index and caret x for each character stop; consecutive entries bound one character
  ''' cluster.
  ''' </summary>
  Private m_char_split As List(Of strUniscribeCharInfo)
  Private m_char_attr() As enLogAttributes
  ''' <summary>
  ''' Created once and cleared by each ParseLine, so any reference obtained from GetInfo sees the
  ''' new contents.
  ''' </summary>
  Private m_char_info As List(Of strUniscribeCharInfo)

  Public Sub New(ByVal param As strUniscribeFormatInfo)
    m_format_info = param
    m_ssa = IntPtr.Zero
    m_area_size = Size.Empty
    m_outchar = 0
    m_char_split = Nothing
    m_char_attr = Nothing
    m_char_info = New List(Of strUniscribeCharInfo)
  End Sub
  ' IDisposable
  Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

  ' リソースはこの Sub でクリーンアップされます。
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        m_char_split = Nothing
        m_char_info = Nothing
      End If

      ' The handle is unmanaged, so it is freed whether or not disposing is True.
      If m_ssa <> IntPtr.Zero Then
        Uniscribe.ScriptStringFree(m_ssa)
      End If
    End If
    Me.disposedValue = True
  End Sub

  ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
  Public Sub Dispose() Implements IDisposable.Dispose
    ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
  ''' <summary>
  ''' 文字列を解析する
  ''' </summary>
  ''' <param name="hdc"></param>
  ''' <param name="src"></param>
  ''' <param name="ybase"></param>
  ''' <returns>配置する文字数</returns>
  ''' <remarks></remarks>
  Public Function ParseLine(ByVal hdc As IntPtr, ByVal src As String, ByRef ybase As Single) As Integer
    Dim xpos As Integer
    Dim buf As IntPtr
    ' 文字列を囲む
    Dim state0 As UInteger = 0
    Dim state1 As UInteger = 0
    ' Frees the handle from the previous call before ScriptStringAnalyse overwrites m_ssa.
    If m_ssa <> IntPtr.Zero Then
      Uniscribe.ScriptStringFree(m_ssa)
    End If
    ' A space is appended so that the last real character is followed by a stop from which its
    ' width can be measured; iCharset -1 marks the input as Unicode, and the glyph buffer is twice
    ' the character count.
    Dim ret As Integer = Uniscribe.ScriptStringAnalyse(hdc, src + " ", (src + " ").Length, (src + " ").Length * 2, -1, _
  SSA_BREAK Or SSA_FALLBACK Or SSA_GLYPHS, 0, _
  state0, state1, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, m_ssa)
    ' Results are reset before the success check, so a failed analysis leaves an empty list and an
    ' empty AreaRect.
    m_char_info.Clear()
    m_char_split = New List(Of strUniscribeCharInfo)
    Me.AreaRect = Rectangle.Empty
    If ret = S_OK Then
      ' サイズを取得する
      buf = Uniscribe.ScriptString_pSize(m_ssa)
      If buf <> IntPtr.Zero Then
        m_area_size = CType(Marshal.PtrToStructure(buf, GetType(Size)), Size)
      End If
      ' 文字数を取得する
      buf = Uniscribe.ScriptString_pcOutChars(m_ssa)
      If buf <> IntPtr.Zero Then
        m_outchar = Marshal.ReadInt32(buf, 0)
      End If
      ' 分解結果を取得する
      ReDim m_char_attr(0 To m_outchar)
      buf = Uniscribe.ScriptString_pLogAttr(m_ssa)
      If buf <> IntPtr.Zero Then
        Marshal.Copy(buf, m_char_attr, 0, m_outchar)
      End If
      ' 分割ポイントを取得する
      Dim start As Integer = 0
      Dim i As Integer
      ' Keeps only the character stops, with the leading-edge x of each. Example: "ab" analyzed as
      ' "ab " gives stops at indices 0, 1 and 2.
      For i = start To m_outchar - 1
        Dim tst As enLogAttributes = m_char_attr(i)
        If (tst And enLogAttributes.fCharStop) <> 0 Then
          If Uniscribe.ScriptStringCPtoX(m_ssa, i, 0, xpos) = S_OK Then
            m_char_split.Add(New strUniscribeCharInfo(i, xpos, tst))
          End If
        End If
      Next
      Dim ln_adjust As Integer = 0
      Dim cidx As Integer = 0
      Dim ccnt As Integer = 0
      Dim fold_add As Integer = 0
      Dim fold_fix As Integer = 0
      Dim line_left As Integer = 0
      Dim breakable As Boolean = False ' 分割可能箇所
      Dim breakable_chr As String = "" ' 分割可能文字
      Dim area_r As Rectangle = Rectangle.Empty
      Dim lh As Integer
      ' A positive line_height is used as given; otherwise the analyzed height plus line_gap is
      ' used, e.g. 16 + 4 = 20.
      If m_format_info.line_height > 0 Then
        lh = CInt(m_format_info.line_height)
      Else
        lh = CInt(m_area_size.Height + m_format_info.line_gap)
      End If
      ' Pairs each stop with the next one, so the last stop, the appended space, is never placed.
      ' For "ab " the pairs are (0,1) and (1,2), so two characters are placed.
      Do While cidx < m_char_split.Count - 1
        Dim spl1 As strUniscribeCharInfo = m_char_split(cidx)
        Dim spl2 As strUniscribeCharInfo = m_char_split(cidx + 1)
        Dim sidx As Integer = spl1.idx
        Dim ex As Integer = spl1.xpos
        Dim llen As Integer = spl2.xpos - ex
        Dim clen As Integer = spl2.idx - sidx
        Dim [cstr] As String = (src + " ").Substring(sidx, clen)
        Dim hadd As Single = 0
        Dim xpos_t As Integer
        ' In proportional mode the x is the analyzed x shifted left by fold_fix, the analyzed x
        ' where the current line began. With a fixed pitch of 20 and a glyph 12 wide, the third
        ' character on a line (ccnt 2) gets x 40, hadd 4 and width 20.
        If m_format_info.char_pitch = 0 Then
          xpos_t = ex + CInt(ccnt * m_format_info.char_gap) - fold_fix
        Else
          xpos_t = CInt(ccnt * m_format_info.char_pitch)
          hadd = (m_format_info.char_pitch - llen) / 2
          llen = CInt(m_format_info.char_pitch)
        End If
        Dim can_fold As Boolean = False
        Dim reverse_chk As Boolean = False
        ' fold_add is captured only on the first line (ln_adjust 0). It is added to every x on
        ' later lines, so wrapped text lines up after a leading header character.
        If m_format_info.itemize_header.Length > 0 Then
          If ln_adjust = 0 Then
            If ccnt = 0 Then
              ' 行ごとの最初の文字のみ
              If m_format_info.itemize_header.IndexOf([cstr]) >= 0 Then
                fold_add = CInt(xpos_t + llen + m_format_info.char_gap)
              End If
            End If
          Else
            ' 2行目以降は追加量を反映して再計算
            xpos_t += fold_add
          End If
        End If
        ' On overflow, folding starts at this character unless backtracking succeeds. An
        ' over-trail character, or a line holding one character or fewer, is placed past the width
        ' with no fold.
        If xpos_t + llen > m_format_info.width Then
          ' The previous character set breakable, so the fold moves back to a word stop; if none
          ' is found, the character stays on the current line.
          If breakable = True Then
            If back_to_breakable(cidx, ccnt) = True Then
              can_fold = True
              reverse_chk = True
            End If
          ElseIf m_format_info.kinsoku.IsOverTrailChar([cstr]) = True Then
            ' 追い出し文字
          ElseIf (ccnt > 1) Then
            can_fold = True
            ' A character barred from starting a line pulls earlier characters onto the next line
            ' with it; if no word stop is found, it folds alone.
            If m_format_info.kinsoku.IsHeaderChar([cstr]) = True Then
              ' 自身が行頭禁則リストに載っている場合、バックトラックする
              If back_to_breakable(cidx, ccnt) = True Then
                reverse_chk = True
              End If
            Else
              ' When kinsoku is active and this character is neither whitespace nor a word start,
              ' the whole word is carried to the next line.
              If m_format_info.kinsoku.Type <> clsKinsoku.enKinsokuType.No AndAlso (spl1.atr And (enLogAttributes.fWhiteSpace + enLogAttributes.fWordStop)) = 0 Then
                If back_to_breakable(cidx, ccnt) = True Then
                  reverse_chk = True
                End If
              End If
            End If
          End If
        Else
          ' Recorded only for characters that fit, and not for the last pair, so the flag always
          ' describes the character just before the one being measured.
          If cidx < m_char_split.Count - 2 Then
            breakable = m_format_info.kinsoku.IsTrailerChar([cstr])
            If breakable = True Then
              breakable_chr = [cstr]
            Else
              breakable_chr = ""
            End If
          End If
        End If
        ' ccnt counts characters on the current line: after a plain fold, the current character is
        ' the first on the new line (ccnt 1, placed at fold_add); after backtracking, nothing is
        ' placed yet (ccnt 0).
        If can_fold = True Then
          ybase = ybase + lh
          If reverse_chk = True Then
            ' back_to_breakable has already moved cidx back, so the new line starts at that split
            ' point's x, and the loop runs again from there without advancing.
            fold_fix = m_char_split(cidx).xpos
            ccnt = 0
          Else
            fold_fix = ex
            ccnt = 1
          End If
          xpos_t = fold_add
          ln_adjust += 1
        Else
          ccnt += 1
        End If
        ' The current character is placed only when no backtrack happened; the union of all placed
        ' rectangles becomes AreaRect.
        If reverse_chk = False Then
          Dim ct As enLogAttributes = m_char_attr(sidx)
          Dim r As Rectangle = New Rectangle(xpos_t, CInt(ybase), llen, m_area_size.Height)
          Dim ci As New strUniscribeCharInfo(sidx, [cstr], ct, r, hadd)
          m_char_info.Add(ci)
          If area_r.IsEmpty = True Then
            area_r = r
          Else
            area_r = Rectangle.Union(area_r, r)
          End If
          cidx += 1 ' 次の文字へ
        End If
      Loop
      ' Moves ybase past the last line, so the next call begins one line below.
      ybase = ybase + lh
      ' The union is shifted up by the analyzed string height before it is exposed.
      area_r.Offset(New Point(0, -m_area_size.Height))
      Me.AreaRect = area_r
    End If
    Return m_char_info.Count
  End Function
  ' uniscriptに似た折り返し(未作成)
  Private Function ParseLineRTL(ByVal hdc As IntPtr, ByVal txt As String, ByRef ybase As Single, ByVal ptr As IntPtr) As Integer
    Dim state0 As UInteger = 0
    Dim state1 As UInteger = 0
    Dim cidx As Integer = 0
    Dim ccnt As Integer = 0
    Dim uadd As Integer = 0
    Dim fold_add As Integer = 0
    Dim fold_fix As Integer = 0
    Dim line_left As Integer = 0
    Dim breakable As Boolean = False ' 分割可能箇所
    Dim breakable_chr As String = "" ' 分割可能文字
    Dim area_r As Rectangle = Rectangle.Empty
    Dim lh As Integer
    If m_format_info.line_height > 0 Then
      lh = CInt(m_format_info.line_height)
    Else
      lh = CInt(m_area_size.Height + m_format_info.line_gap)
    End If
    Do While cidx < m_char_split.Count - 1
      Dim spl1 As strUniscribeCharInfo = m_char_split(cidx)
      Dim spl2 As strUniscribeCharInfo = m_char_split(cidx + 1)
      Dim sidx As Integer = spl1.idx
      Dim ex As Integer = spl1.xpos
      Dim llen As Integer = spl2.xpos - ex
      Dim clen As Integer = spl2.idx - sidx
      Dim [cstr] As String = txt.Substring(sidx, clen)
      Dim hadd As Single = 0
      Dim xpos_t As Integer
      If m_format_info.char_pitch = 0 Then
        xpos_t = ex + llen - CInt(ccnt * m_format_info.char_gap) - fold_fix
      Else
        xpos_t = CInt(ccnt * m_format_info.char_pitch) + fold_add
        hadd = (m_format_info.char_pitch - llen) / 2
        llen = CInt(m_format_info.char_pitch)
      End If
      Dim can_fold As Boolean = False
      Dim reverse_chk As Boolean = False
      If m_format_info.itemize_header.Length > 0 Then
        If uadd = 0 Then
          If ccnt = 0 Then
            ' 行ごとの最初の文字のみ
            If m_format_info.itemize_header.IndexOf([cstr]) >= 0 Then
              fold_add = CInt(xpos_t + llen + m_format_info.char_gap)
            End If
          End If
        Else
          ' 2行目以降は追加量を反映して再計算
          xpos_t += fold_add
        End If
      End If
      If (line_left - llen) > m_format_info.width Then
        If breakable = True Then
          If back_to_breakable(cidx, ccnt) = True Then
            can_fold = True
            reverse_chk = True
          End If
        ElseIf m_format_info.kinsoku.IsOverTrailChar([cstr]) = True Then
          ' 追い出し文字
        ElseIf (ccnt > 1) Then
          can_fold = True
          If m_format_info.kinsoku.IsHeaderChar([cstr]) = True Then
            ' 自身が行頭禁則リストに載っている場合、バックトラックする
            If back_to_breakable(cidx, ccnt) = True Then
              reverse_chk = True
            End If
          Else
            If m_format_info.kinsoku.Type <> clsKinsoku.enKinsokuType.No AndAlso (spl1.atr And (enLogAttributes.fWhiteSpace + enLogAttributes.fWordStop)) = 0 Then
              If back_to_breakable(cidx, ccnt) = True Then
                reverse_chk = True
              End If
            End If
          End If
        End If
      Else
        If cidx < m_char_split.Count - 2 Then
          breakable = m_format_info.kinsoku.IsTrailerChar([cstr])
          If breakable = True Then
            breakable_chr = [cstr]
          Else
            breakable_chr = ""
          End If
        End If
      End If
      line_left -= llen
      If can_fold = True Then
        ybase = ybase + lh
        If reverse_chk = True Then
          fold_fix = m_char_split(cidx).xpos
          ccnt = 0
        Else
          fold_fix = ex
          ccnt = 1
        End If
        xpos_t = fold_add
        line_left = 0
        uadd += 1
      Else
        ccnt += 1
      End If
      If reverse_chk = False Then
        Dim ct As enLogAttributes = m_char_attr(cidx)
        Dim r As Rectangle = New Rectangle(xpos_t, CInt(ybase), -llen, m_area_size.Height)
        Dim ci As New strUniscribeCharInfo(sidx, [cstr], ct, r, hadd)
        m_char_info.Add(ci)
        If area_r.IsEmpty = True Then
          area_r = r
        Else
          area_r = Rectangle.Union(area_r, r)
        End If
        cidx += 1 ' 次の文字へ
      End If
    Loop
    ybase = ybase + lh
    area_r.Offset(New Point(0, -m_area_size.Height))
    Me.AreaRect = area_r
    Return m_char_info.Count
  End Function
  ''' <summary>
  ''' Returns the live list, not a copy; it is cleared by the next ParseLine and set to Nothing by
  ''' Dispose.
  ''' </summary>
  Public ReadOnly Property GetInfo() As List(Of strUniscribeCharInfo)
    Get
      Return m_char_info
    End Get
  End Property
  Public Property AreaRect() As Rectangle
  ''' <summary>
  ''' Scans back over up to ccnt-1 placed characters for a word stop, never reaching the line's
  ''' first character. If one is found, it removes that character and everything after it from
  ''' m_char_info and sets cidx to it. Example: with ccnt 5 and a word stop two characters back, the
  ''' second check succeeds, 2 entries are removed and cidx drops by 2. Returns False with nothing
  ''' changed when no word stop is found.
  ''' </summary>
  Private Function back_to_breakable(ByRef cidx As Integer, ByVal ccnt As Integer) As Boolean
    Dim pcnt As Integer ' idx側の前処理行数
    Dim lcnt As Integer ' 次処理行数
    Dim rt As Boolean = False
    pcnt = cidx - 1
    lcnt = ccnt - 1
    For i As Integer = 0 To lcnt - 1
      If (m_char_split(pcnt).atr And enLogAttributes.fWordStop) <> 0 Then
        With m_char_info
          .RemoveRange(.Count - (ccnt - lcnt), ccnt - lcnt)
        End With
        cidx = pcnt
        rt = True
        Exit For
      End If
      pcnt -= 1
      lcnt -= 1
    Next
    Return rt
  End Function
End Class
End Namespace
