' Lays out a string line by line with Uniscribe and keeps the per-character rectangles in a list
' that callers walk with GetChar and BackChar. The constructor splits the text at line breaks and
' measures each line. When a fold position is given, it moves everything after the first crossing
' of that position down to a second position, either whole lines or from one character on.
' FoldError records when folding was asked for but nothing stayed before the fold, or when no fold
' happened although the text ran past the position.
Namespace Luna

    Public Class clsMeasureCharacterRanges

        '
        ' GDIオブジェクトのGraphicsクラスでMeasureCharacterRangesが使えそうで
        ' できなかったので独自に作成した
        '

        Public Structure strMeasureStringFormat
            Dim target_dpi As Single                '出力先のdpi（prtedit20のこと)
            Dim draw_dpi As Single                  '印刷時のdpi（drawingのこと)
            Dim field_size As SizeF                 '現在のフィールドサイズ
            Dim font_size As SizeF                  '指定したフィールドサイズ
            Dim line_height_mm As Single            '行詰めmm
            Dim line_gap_mm As Single               '行間mm
            Dim char_pitch_mm As Single             '現在の文字ピッチmm
            Dim char_gap_mm As Single               '現在の文字間mm
            Dim draw_scale As Single                'フォントサイズ縮小率
            Dim logfont As clsFont.LOGFONT          '変換前の値
        End Structure

        Public Structure stMeasureStringInfo
            '入力データ
            Dim idx As Integer      '１文字の時は０始まり、フィールドの時は行番号、段落の時は段落番号
            Dim chr As String

            '出力データ
            Dim rct As RectangleF
            Dim adj As Single

            Sub New(ByVal pidx As Integer, ByVal pchr As String)
                ' Rectangle.Empty widens to an empty RectangleF, with no adjustment.
                Me.New(pidx, pchr, Rectangle.Empty, 0)
            End Sub
            Sub New(ByVal pidx As Integer, ByVal pchr As String, ByVal prct As RectangleF, ByVal padj As Single)
                Me.idx = pidx
                Me.chr = pchr
                Me.rct = prct
                Me.adj = padj
            End Sub
            ''' <summary>
            ''' Drawing point of the character: rectangle left plus the layout adjustment, at the
            ''' rectangle top.
            ''' </summary>
            Public ReadOnly Property CharLocation() As PointF
                Get
                    Return New PointF(rct.X + adj, rct.Y)
                End Get
            End Property
        End Structure



        Private m_ainfo As List(Of stMeasureStringInfo)
        Private m_aindex As Integer
        Private m_lines As List(Of String)
        Public Property FoldError As Boolean

        Public Sub New(ByVal hdc As IntPtr, ByVal str As String, ByVal param As Uniscribe.strUniscribeFormatInfo)

            FoldError = False

            m_ainfo = New List(Of stMeasureStringInfo)
            m_aindex = 0
            m_lines = New List(Of String)

            '改行取り出し
            For Each st As String In clsShared.TextSplitCrLf(str)
                ' Blank lines are kept as a single space instead of an empty string.
                If st.Length = 0 Then
                    m_lines.Add(" ")
                Else
                    m_lines.Add(st)
                End If
            Next
            ' Drops trailing blank lines but never the first line; a real trailing line of one
            ' space is dropped too.
            For i As Integer = m_lines.Count - 1 To 1 Step -1
                If m_lines.Item(i) = " " Then m_lines.RemoveAt(i) Else Exit For
            Next

            Dim ad_yy As Single = 0                     'CRLF追加分
            Dim pre_yy As Single = 0                    '折り返し前のCRLF追加分
            Dim fd_pos As Single = param.fold_position1 '折り返し位置
            Dim ad_y As Single = 0                      '折り返し追加分
            Dim idx As Integer = 0
            Dim rct As Rectangle = Rectangle.Empty
            '文字列取り出し
            For Each st As String In m_lines
                '行取り出し
                Using aline As New Uniscribe(param)
                    If aline.ParseLine(hdc, st, ad_yy) > 0 Then
                        Dim r As Rectangle = aline.AreaRect
                        '全体
                        If rct.IsEmpty Then rct = r Else rct = Rectangle.Union(rct, r)
                        '段落折り返し（折り返し文字コードがない場合）
                        If param.fold_crlf AndAlso fd_pos > 0 Then
                            '１度でも行末を超えていたら、前半の行の高さ以降に折り返し移動
                            If r.Bottom > fd_pos Then
                                ad_y = param.fold_position2 - r.Top
                                fd_pos = 0
                            Else
                                pre_yy = ad_yy
                            End If
                        End If
                        '１行分の文字
                        For Each ch As Uniscribe.strUniscribeCharInfo In aline.GetInfo
                            '行折り返し（折り返し文字がある場合
                            If param.fold_crlf = False AndAlso fd_pos > 0 AndAlso ch.rct.Y > fd_pos Then
                                ad_y = param.fold_position2 - ch.rct.Y + ch.rct.Height
                                fd_pos = 0
                            End If
                            '文字追加
                            If ad_y > 0 Then
                                ch.rct.Y = CInt(ch.rct.Y + ad_y)
                            Else
                                idx += 1
                            End If
                            Dim ms As New stMeasureStringInfo(ch.idx, ch.chr, ch.rct, ch.xadd)
                            m_ainfo.Add(ms)
                        Next
                    End If
                End Using
            Next
            If param.fold_position1 > 0 Then
                ' idx 0 means the first character already fell past the fold.
                If idx = 0 Then
                    '折り返したのに行数が０
                    FoldError = True
                ElseIf fd_pos > 0 AndAlso rct.Bottom > param.fold_position1 Then
                    '折り返せなかった
                    FoldError = True
                End If
            End If

        End Sub

        ''' <summary>
        ''' Returns the next stored character and advances; returns False once the list is exhausted
        ''' and leaves ms unchanged.
        ''' </summary>
        Public Function GetChar(ByRef ms As stMeasureStringInfo) As Boolean
            If m_aindex < m_ainfo.Count Then
                ms = m_ainfo.Item(m_aindex)
                m_aindex += 1
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Steps back one character so that the next GetChar returns it again; never goes below the
        ''' start.
        ''' </summary>
        Public Sub BackChar()
            If m_aindex > 0 Then
                m_aindex -= 1
            End If
        End Sub


    End Class
End Namespace
