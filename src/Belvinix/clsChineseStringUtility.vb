' Converts Chinese text between simplified and traditional characters by calling the Windows
' LCMapString function with the system default locale and one of two mapping flags. ToSimplified
' and ToTraditional differ only in the flag they pass. Each one sizes a StringBuilder, lets the
' API write into it, and then cuts the builder to the character count the API returns. A zero
' return from the API becomes an empty string rather than an exception.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Luna

    ''' <summary>
    ''' 簡体字・繁体字変換クラス
    ''' </summary>
    Public Class clsChineseStringUtility
        ' ロケール設定。
        Private Const LOCALE_SYSTEM_DEFAULT As Integer = &H800

        ' LCMapString()のパラメータ「dwMapFlags」で使われている定数。
        Private Const LCMAP_SIMPLIFIED_CHINESE As Integer = &H2000000  ' 簡体中国語に変換。
        Private Const LCMAP_TRADITIONAL_CHINESE As Integer = &H4000000  ' 繁体中国語に変換。

        ' win32API関数の宣言。
        <DllImport("kernel32", EntryPoint:="LCMapString", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Function LCMapString(ByVal Locale As UInteger, ByVal dwMapFlags As UInteger, ByVal lpSrcStr As String, ByVal cchSrc As Integer, ByVal lpDestStr As StringBuilder, ByVal cchDest As Integer) As Integer
        End Function

        ''' <summary>
        ''' 繁体字を簡体字に変換する
        ''' </summary>
        ''' <param name="source">繁体字</param>
        ''' <returns>簡体字</returns>
        Public Shared Function ToSimplified(ByVal source As String) As String
            ' A Nothing source throws at source.Length before the API is called.
            Dim nLenDest As Integer
            ' The destination holds the source length plus 10 characters, so "abc" gets room for
            ' 13; LCMapString returns zero rather than a partial result when its output does not
            ' fit in cchDest.
            Dim nLenSrc As Integer = source.Length + 10  ' 余裕をもたせておく。
            Dim sb As New StringBuilder(nLenSrc)

            nLenDest = LCMapString(LOCALE_SYSTEM_DEFAULT, LCMAP_SIMPLIFIED_CHINESE, source, source.Length, sb, nLenSrc)
            If nLenDest = 0 Then
                Return ""
            End If

            ' Cutting to the returned count keeps only the characters the API reported writing,
            ' since the source is passed by length and the output carries no terminator.
            sb.Length = nLenDest

            Return sb.ToString()

        End Function
        ''' <summary>
        ''' 簡体字を繁体字に変換する
        ''' </summary>
        ''' <param name="source">簡体字</param>
        ''' <returns>繁体字</returns>
        Public Shared Function ToTraditional(ByVal source As String) As String
            Dim nLenDest As Integer
            Dim nLenSrc As Integer = source.Length + 10  ' 余裕をもたせておく。
            Dim sb As New StringBuilder(nLenSrc)

            ' 繁体中国語に変換。
            nLenDest = LCMapString(LOCALE_SYSTEM_DEFAULT, LCMAP_TRADITIONAL_CHINESE, source, source.Length, sb, nLenSrc)
            ' SetLastError is on, so the reason for a zero return stays readable from the last
            ' Win32 error after this returns "".
            If nLenDest = 0 Then
                Return ""
            End If

            sb.Length = nLenDest

            Return sb.ToString()

        End Function
    End Class
End Namespace
