' Stores one entry of a serializable message table: Key names the entry and Msg holds an array of
' message strings. The properties pass values straight to their fields without checks, so either
' one can be set to Nothing.
Namespace Luna
''' <summary>
''' メッセージテーブルの要素
''' </summary>
''' <remarks></remarks>
<System.Serializable()>
Public Class clsMessageTableItem
    Private _Key As String = ""
    ''' <summary>
    ''' キー
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Key() As String
        Get
            Return _Key
        End Get
        Set(ByVal Value As String)
            _Key = Value
        End Set
    End Property

    ''' <summary>
    ''' The default is a one-element array holding "", so Msg(0) can be read on a new item.
    ''' </summary>
    Private _Msg() As String = {""}
    ''' <summary>
    ''' メッセージ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Msg() As String()
        Get
            Return _Msg
        End Get
        Set(ByVal Value As String())
            _Msg = Value
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal k As String)
        Key = k
    End Sub

    Public Sub New(ByVal k As String, ByVal m As String())
        Key = k
        ' The array is stored by reference, so later changes to the caller's array show through
        ' Msg.
        Msg = m
    End Sub
End Class
End Namespace
