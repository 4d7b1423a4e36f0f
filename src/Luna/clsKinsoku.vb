' Tests whether a character belongs to one of three character sets, chosen by the enKinsokuType
' mode. In JaJp mode each set is the custom string followed by a built-in list. In Custom mode
' only the custom string is used, and Standard and No use an empty set.
Option Explicit On
Option Strict On
Imports System.ComponentModel

Namespace Luna
    Public Class clsKinsoku
        <TypeConverter(GetType(EnumDisplayNameConverter))> _
        Public Enum enKinsokuType
            <EnumDisplayName("規定")> Standard
            <EnumDisplayName("なし")> No
            <EnumDisplayName("カスタム")> Custom = 10
            <EnumDisplayName("日本語(ぶら下げ)")> JaJp = &H64
        End Enum
        Private m_type As enKinsokuType = enKinsokuType.No
        ''' <summary>
        ''' Closing brackets, commas, periods, question and exclamation marks, colons, semicolons,
        ''' prolonged-sound and small kana, and the iteration mark.
        ''' </summary>
        Private m_jajp_header As String = ")]}>）」〕］｝〉》』】＞" & ",.、。，" & "?!:;？！：；" & "・ヽヾーァィゥェォッャュョヮヵヶ" & "ぁぃぅぇぉっゃゅょゎゕゖ" & "ㇰㇱㇲㇳㇴㇵㇶㇷㇸㇹㇺㇻㇼㇽㇾㇿ" & "々"
        Private m_jajp_trailer As String = "([{<（「〔［｛〈《『【＜"
        ''' <summary>
        ''' Commas and periods only, all of which also appear in the header list.
        ''' </summary>
        Private m_jajp_overtrail As String = ",.、。，"
        Private m_custom_header As String = ""
        Private m_custom_trailer As String = ""
        Private m_custom_overtrail As String = ""

        Public Sub New(ByVal ptype As enKinsokuType)
            m_type = ptype
        End Sub
        Public Property Type() As enKinsokuType
            Get
                Return m_type
            End Get
            Set(ByVal value As enKinsokuType)
                m_type = value
            End Set
        End Property
        ''' <summary>
        ''' Setting this replaces the custom list rather than appending to it.
        ''' </summary>
        Public Property AddCustomHeader() As String
            Get
                Return m_custom_header
            End Get
            Set(value As String)
                m_custom_header = value
            End Set
        End Property
        Public Property AddCustomTrailer() As String
            Get
                Return m_custom_trailer
            End Get
            Set(value As String)
                m_custom_trailer = value
            End Set
        End Property
        Public Property AddCustomOverTrail() As String
            Get
                Return m_custom_overtrail
            End Get
            Set(value As String)
                m_custom_overtrail = value
            End Set
        End Property
        ''' <summary>
        ''' Tests by substring search, so a multi-character argument matches only if it appears
        ''' contiguously in the list. With an empty set, a non-empty argument gives False and an
        ''' empty one gives True, since IndexOf of an empty string returns 0. Nothing throws
        ''' ArgumentNullException. In JaJp mode "」" gives True and "「" gives False.
        ''' </summary>
        Public Function IsHeaderChar(ByVal str As String) As Boolean
            Dim src As String = ""
            Select Case m_type
                Case enKinsokuType.JaJp
                    src = m_custom_header & m_jajp_header
                Case enKinsokuType.Custom
                    src = m_custom_header
                Case Else
            End Select
            Return (src.IndexOf(str) >= 0)
        End Function
        ''' <summary>
        ''' Same lookup as IsHeaderChar, against the opening-bracket list.
        ''' </summary>
        Public Function IsTrailerChar(ByVal str As String) As Boolean
            Dim src As String = ""
            Select Case m_type
                Case enKinsokuType.JaJp
                    src = m_custom_trailer & m_jajp_trailer
                Case enKinsokuType.Custom
                    src = m_custom_trailer
                Case Else
            End Select
            Return (src.IndexOf(str) >= 0)
        End Function
        ''' <summary>
        ''' Same lookup, against the comma and period list.
        ''' </summary>
        Public Function IsOverTrailChar(ByVal str As String) As Boolean
            Dim src As String = ""
            Select Case m_type
                Case enKinsokuType.JaJp
                    src = m_custom_overtrail & m_jajp_overtrail
                Case enKinsokuType.Custom
                    src = m_custom_overtrail
                Case Else
            End Select
            Return (src.IndexOf(str) >= 0)
        End Function
    End Class
End Namespace
