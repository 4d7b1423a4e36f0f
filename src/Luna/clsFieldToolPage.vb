' Holds a named, ordered list of tool items and reads and writes it as XML, gzip-compressed when
' clsFileName.IsCompressType says the file name calls for it. The grid showing the page and the
' edit flag are left out of the XML; the flag is raised by the indexer setter and by the grid on
' edits. SavePage and LoadPage both make FileName the path they used. Items and grid rows share
' indexes, so the list order is the display order.
Imports System.IO
Imports System.Xml.Serialization
Imports System.IO.Compression

Namespace Luna
Public Class clsFieldToolPage
    Private mtext As String
    Private mitems As New List(Of clsFieldToolItem)
    Private mfile_name As String = "" ' 拡張子込みのファイル名
    Private mtool_grid As ctlFieldToolGrid = Nothing
    Private medit_flag As Boolean = False ' 変更フラグ

    Public Sub New()
        mtext = ""
        mitems = New List(Of clsFieldToolItem)
    End Sub

    Public Property Text() As String
        Get
            Return mtext
        End Get
        Set(ByVal value As String)
            mtext = value
        End Set
    End Property

    Public Property Items() As List(Of clsFieldToolItem)
        Get
            Return mitems
        End Get
        Set(ByVal value As List(Of clsFieldToolItem))
            mitems = value
        End Set
    End Property

    ''' <summary>
    ''' Reading past the end returns Nothing instead of throwing; a negative index still throws from
    ''' the list.
    ''' </summary>
    <XmlIgnore()> _
    Default Public Property Item(ByVal Index As Integer) As clsFieldToolItem
        Get
            If mitems.Count <= Index Then
                Return Nothing
            End If
            Return mitems.Item(Index)
        End Get
        Set(ByVal value As clsFieldToolItem)
            mitems(Index) = value
            ' Replacing an item counts as an edit.
            medit_flag = True
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return mfile_name
        End Get
        Set(ByVal value As String)
            mfile_name = value
        End Set
    End Property

    <XmlIgnore()> _
    Public Property Grid() As ctlFieldToolGrid
        Get
            Return mtool_grid
        End Get
        Set(ByVal value As ctlFieldToolGrid)
            mtool_grid = value
        End Set
    End Property

    <XmlIgnore()> _
    Public Property EditFlag() As Boolean
        Get
            Return medit_flag
        End Get
        Set(ByVal value As Boolean)
            medit_flag = value
        End Set
    End Property

    Public Function SavePage(ByVal fn As String) As Boolean
        Dim ret As Boolean = False
        Try
            ' The XML is written to a temporary file first, so an existing file stays intact
            ' until the write has completed.
            Dim tmp As String = fn + ".tmp"
            Using fs As New FileStream(tmp, System.IO.FileMode.Create)
                Dim xser As New XmlSerializer(GetType(clsFieldToolPage))
                ' Compression is chosen from the target name fn, not the .tmp name, so save and
                ' load agree for the same path.
                If clsFileName.IsCompressType(clsFileName.enFileType.FieldToolPage, fn) Then
                    Using gs As New GZipStream(fs, CompressionMode.Compress)
                        xser.Serialize(gs, Me)
                    End Using
                Else
                    xser.Serialize(fs, Me)
                End If
            End Using
            If File.Exists(fn) Then
                ' File.Replace swaps the finished temp file in for the existing one, keeping no
                ' backup; a new target is simply moved into place.
                File.Replace(tmp, fn, Nothing)
            Else
                File.Move(tmp, fn)
            End If
            mfile_name = fn
            ret = True
        Catch ex As Exception
            ' On any failure the error is shown in a message box and False is returned, with
            ' FileName unchanged.
            MsgBox("clsFieldToolPage.SavePage " + ex.Message)
        End Try
        Return ret
    End Function

    Public Shared Function LoadPage(ByVal fn As String) As clsFieldToolPage
        Dim ret As clsFieldToolPage = Nothing
        Try
            Using fs As New FileStream(fn, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim xser As New XmlSerializer(GetType(clsFieldToolPage))
                If clsFileName.IsCompressType(clsFileName.enFileType.FieldToolPage, fn) Then
                    Using gs As New GZipStream(fs, CompressionMode.Decompress)
                        ret = xser.Deserialize(gs)
                    End Using
                Else
                    ret = xser.Deserialize(fs)
                End If
                ' The FileName read from the XML is overwritten with the path actually loaded.
                ret.FileName = fn
            End Using
        Catch ex As Exception
            ' An unreadable or invalid file yields a new empty page rather than Nothing, so a
            ' failure looks the same as an empty page to the caller.
            ret = New clsFieldToolPage()
        End Try
        Return ret
    End Function

End Class
End Namespace
