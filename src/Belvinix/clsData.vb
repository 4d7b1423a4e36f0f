' Holds general helpers, each with its own shared state. clsUID hands out rising Long IDs seeded
' from the time its class was first used. clsEncode builds, once, a table of the system's text
' encodings with some families left out and sorted by display name, and answers lookups by display
' name, encoding name or code page. clsControlFunction walks a control tree recursively to collect
' controls by name pattern or by exact type.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports C1.Win.C1FlexGrid

Namespace Luna

#Region "一般的な関数"
''' <summary>
''' UIDを取得する(実は現在時刻と連番)
''' </summary>
''' <remarks>3300万年位保証っす</remarks>
Public Class clsUID
    ''' <summary>
    ''' UIDを取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetUid() As Long
        ' Each call adds one to the shared counter, so IDs within a run are consecutive and never
        ' repeat until the six counter digits overflow into the timestamp digits.
        uid += 1
        Return uid
    End Function
    Private Shared uid As Long = 0
    Shared Sub New()
        Dim str = DateTime.Now.ToString("yyMMddHHmmss")
        ' The 12-digit yyMMddHHmmss stamp times one million leaves six low digits for the counter:
        ' a stamp N gives a first ID of N000001; the largest possible stamp still fits well inside
        ' a Long.
        uid = Long.Parse(str) * 1000000
    End Sub
End Class

''' <summary>
''' 文字コード判定
''' </summary>
''' <remarks></remarks>
Public Class clsEncode

    ''' <summary>
    ''' Wraps an EncodingInfo so that a list or combo box shows its DisplayName through ToString,
    ''' while GetEncodeInfo returns the wrapped value.
    ''' </summary>
    Public Class clsEncodeInfo

        Private minfo As System.Text.EncodingInfo

        Public Sub New(ByVal info As System.Text.EncodingInfo)
            minfo = info
        End Sub

        Public Function GetEncodeInfo() As System.Text.EncodingInfo
            Return minfo
        End Function


        Public Overrides Function ToString() As String
            Return minfo.DisplayName
        End Function
    End Class

    ''' <summary>
    ''' エンコードに従わない文字列
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ignore_name As String() = {"IBM", "x-iscii-", "x-cp", "cp875", "cp1025", "x-EBCDIC-"}

    ''' <summary>
    ''' 対応文字コード
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared encode_info() As clsEncodeInfo
    ''' <summary>
    ''' 文字コード表示名(encode_infoと対応)
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared encode_name() As String

    ''' <summary>
    ''' Both arrays start at the full encoding count, are filled only with encodings whose Name
    ''' starts with none of the ignore_name prefixes, and are then trimmed and sorted together so
    ''' that index i still pairs a name with its info.
    ''' </summary>
    Shared Sub New()

        Dim enc As System.Text.EncodingInfo() = System.Text.Encoding.GetEncodings
        ReDim encode_info(enc.Length - 1)
        ReDim encode_name(enc.Length - 1)

        Dim cnt As Integer = 0
        For Each e As System.Text.EncodingInfo In enc
            Dim nm As String = e.Name
            Dim ig As Boolean = False
            For Each itm As String In ignore_name
                ' IndexOf returning 0 means a prefix match, so "IBM437" is dropped by "IBM" and
                ' "x-cp20936" by "x-cp"; the match is case-sensitive.
                If nm.IndexOf(itm) = 0 Then
                    ig = True
                    Exit For
                End If
            Next
            If Not ig Then
                encode_info(cnt) = New clsEncodeInfo(e)
                encode_name(cnt) = e.DisplayName
                cnt += 1
            End If
        Next
        ' Trimming to cnt removes the unused tail before the key/item sort that follows, which
        ' reorders encode_info in step with encode_name.
        Array.Resize(encode_info, cnt)
        Array.Resize(encode_name, cnt)
        '表示名でソート
        Array.Sort(encode_name, encode_info)

    End Sub

    ''' <summary>
    ''' This returns the shared array itself, not a copy, so a caller that reorders or replaces
    ''' elements changes the table for every later lookup; GetEncodingNames is the same.
    ''' </summary>
    Public Shared Function GetEncodingInfos() As clsEncodeInfo()
        Return encode_info
    End Function

    Public Shared Function GetEncodingNames() As String()
        Return encode_name
    End Function

    ''' <summary>
    ''' The exact display name is tried first, then the encoding Name such as "shift_jis"; the first
    ''' match wins and Nothing means neither matched.
    ''' </summary>
    Public Shared Function GetEncodingInfo(ByVal nm As String) As System.Text.EncodingInfo

        '表示名で検索
        Dim idx As Integer = Array.IndexOf(encode_name, nm)
        If idx >= 0 Then
            Return encode_info(idx).GetEncodeInfo
        End If

        For Each inf As clsEncodeInfo In encode_info
            If inf.GetEncodeInfo.Name = nm Then
                Return inf.GetEncodeInfo
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function GetEncodingInfo(ByVal codepage As Integer) As System.Text.EncodingInfo
        ' The first entry in display-name order with this code page is returned, or Nothing when
        ' the code page was excluded or is unknown.
        For Each inf As clsEncodeInfo In encode_info
            If inf.GetEncodeInfo.CodePage = codepage Then
                Return inf.GetEncodeInfo
            End If
        Next
        Return Nothing
    End Function

End Class


''' <summary>
''' コントロール操作用ライブラリ
''' </summary>
Public Class clsControlFunction

    ''' <summary>
    ''' コントロール入れ子全てを検索する
    ''' </summary>
    ''' <param name="parentControl">親コントロール</param>
    ''' <param name="controlList">検索されたコントロールが入ります</param>
    ''' <param name="wcard">任意のワイルドカード</param>
    ''' <remarks></remarks>
    Public Shared Sub SearchControls(ByVal parentControl As System.Windows.Forms.Control, ByVal controlList As List(Of System.Windows.Forms.Control), Optional ByVal wcard As String = "*")
        ' The walk is depth-first: each control is tested before its children, so matches arrive
        ' in pre-order and parentControl itself is never added; the default "*" pattern collects
        ' every descendant.
        For Each ctrl As System.Windows.Forms.Control In parentControl.Controls
            If ctrl.Name Like wcard Then
                controlList.Add(ctrl)
            End If
            If ctrl.Controls.Count > 0 Then
                SearchControls(ctrl, controlList, wcard)
            End If
        Next ctrl
    End Sub

    ''' <summary>
    ''' コントロール入れ子全てを検索する
    ''' </summary>
    ''' <param name="parentControl">親コントロール</param>
    ''' <param name="controlList">検索されたコントロールが入ります</param>
    ''' <param name="typ">コントロールタイプ</param>
    ''' <remarks></remarks>
    Public Shared Sub SearchControls(ByVal parentControl As System.Windows.Forms.Control, ByVal controlList As List(Of System.Windows.Forms.Control), ByVal typ As System.Type)
        For Each ctrl As System.Windows.Forms.Control In parentControl.Controls
            ' Is compares the exact runtime type, so a control of a class derived from typ is not
            ' collected.
            If ctrl.GetType Is typ Then
                controlList.Add(ctrl)
            End If
            If ctrl.Controls.Count > 0 Then
                SearchControls(ctrl, controlList, typ)
            End If
        Next ctrl
    End Sub

End Class
#End Region

End Namespace
