' Presents one of three image sources (grid image, group image or care font image) behind a single
' interface, and keeps a shared cache of loaded lists. Load decides which source applies and
' records it in mimage_type, and every accessor switches on that value. ImageListCache reuses a
' live cached entry whose key or file name matches. Otherwise it prunes disposed entries, drops
' the oldest when the cache is full, and loads and appends a new list. The nested item class holds
' one image together with its path, group and label, and several items can be turned into one
' layout field.
Option Strict On
Option Explicit On
Namespace Luna
Public Class clsImageList
    Implements IDisposable
    '
    Public Class clsImageListItem
        ''' <summary>
        ''' These values are read once by whichever constructor runs, and the getters return them
        ''' without querying the source again. Only the source reference that matches the
        ''' constructor used is set; the other two stay Nothing.
        ''' </summary>
        Private mparent_path As String = ""
        Private mgroup As String = ""
        Private mlabel As String = ""
        Private mimage As Image = Nothing

        Private mgroup_item As clsGroupImage.clsGroupImageItem = Nothing
        Private mgrid_parent As clsGridImage = Nothing
        Private mcare_font As clsCareFontImage = Nothing

        Public Sub New(ByVal item As clsGroupImage.clsGroupImageItem)
            mgroup_item = item
            With item
                mparent_path = .ParentPath
                mgroup = .Group
                mlabel = .Label
                mimage = .Image
            End With
        End Sub
        ''' <summary>
        ''' Grid items have no group. The label comes from the grid's default indexer and the image
        ''' from Item at the same index, so idx must be valid for both.
        ''' </summary>
        Public Sub New(ByVal grd As clsGridImage, ByVal idx As Integer)
            mgrid_parent = grd
            With grd
                mparent_path = .FileName
                mgroup = ""
                mlabel = grd(idx)
                mimage = .Item(idx)
            End With
        End Sub
        ''' <summary>
        ''' Works like the grid constructor. The label and image both come from position idx of the
        ''' care font source, and the group is left blank.
        ''' </summary>
        Public Sub New(ByVal ttf As clsCareFontImage, ByVal idx As Integer)
            mcare_font = ttf
            With ttf
                mparent_path = .FileName
                mgroup = ""
                mlabel = ttf(idx)
                mimage = .Item(idx)
            End With
        End Sub

        Public Function Image() As Image
            Return mimage
        End Function
        Public Function ParentPath() As String
            Return mparent_path
        End Function
        Public Function Group() As String
            Return mgroup
        End Function
        Public Function Label() As String
            Return mlabel
        End Function

        ''' <summary>
        ''' Builds a grid-image field at (0.1, 0.1). File and group come from the first item only,
        ''' and the value is the labels joined by tabs: labels A, B, C give
        ''' "A&lt;tab&gt;B&lt;tab&gt;C". An empty list fails at imgs(0).
        ''' </summary>
        Public Shared Function ToField(ByVal plabel As clsLabel, ByVal imgs As List(Of clsImageList.clsImageListItem)) As clsLayoutField
            Dim pFld As New clsLayoutField(plabel, clsLayoutField.enFieldType.GridImage, 0)
            With pFld
                .X = CSng(0.1)
                .Y = CSng(0.1)
                .GridImageFullName = imgs(0).ParentPath
                .GridGroupName = imgs(0).Group

                Dim str As New System.Text.StringBuilder
                For Each itm As clsImageList.clsImageListItem In imgs
                    ' The separator goes only between entries, so there is no leading or trailing
                    ' tab.
                    If str.Length > 0 Then
                        str.Append(vbTab)
                    End If
                    str.Append(itm.Label)
                Next
                .ValueString = str.ToString
            End With
            Return pFld
        End Function
    End Class
    '
    Private Enum enImageListType
        ''' <summary>
        ''' While the type is Empty, every Select Case below finds no matching case and returns its
        ''' default value.
        ''' </summary>
        Empty = -1  ' folder initialisation
        GridImage = 0
        GroupImage = 1
        CareFontImage = 2
    End Enum
    '
    ' implements mere pointers to an image
    '
    Private mimage_type As enImageListType = enImageListType.Empty
    ''' <summary>
    ''' Cache key set by ImageListCache: either the upper-cased full name or the upper-cased folder
    ''' and name combined. Lookups compare it as an alternative to FileName.
    ''' </summary>
    Private mkey_file As String = ""
    Private mgrid_image As clsGridImage = Nothing
    Private mgroup_image As clsGroupImage = Nothing
    Private mcarefont_image As clsCareFontImage = Nothing
    '
    ' cache implementation - only keeps the last used ones ...
    '
    Public Const ImageSpaceCode As String = "⊔"        ' marker for invisible symbol

    ''' <summary>
    ''' Shared by all instances. It is Nothing until the first cache call, and again after
    ''' ImageListCacheClear.
    ''' </summary>
    Private Shared mimage_cache As List(Of clsImageList) = Nothing
    ''' <summary>
    ''' The cache also reads this flag to skip and prune disposed entries.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls
    '
    '- overload dispose function so we can pass a flag to know if this is being explicitly called by the user instead of a GC
    '
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The owned grid and group sources are disposed only on an explicit Dispose. The flag is
        ' set either way, so the cache treats the instance as dead from then on.
        If Not Me.disposedValue Then
            If disposing Then
                If mgrid_image IsNot Nothing Then
                    mgrid_image.Dispose()
                    mgrid_image = Nothing
                End If
                If mgroup_image IsNot Nothing Then
                    mgroup_image.Dispose()
                    mgroup_image = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub
    '
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    '
    '
    ' provided only to enable legacy code to assign an image list by using a collection 
    ' of imagesnot from grids
    '
    Public Property GridImage() As clsGridImage
        Get
            Return mgrid_image
        End Get
        Set(ByVal value As clsGridImage)
            ' Replaces the grid source but leaves mimage_type unchanged, so the accessors use it
            ' only while the list is typed as a grid image.
            mgrid_image = value
        End Set
    End Property
    '
    ' Provides the fullname referring to the master file
    ' for directories which occurs when loading by label
    '
    Public Function FileName() As String
        ' Returns an empty string while no source is loaded.
        Dim rval As String = ""
        Select Case mimage_type
            Case enImageListType.GridImage
                rval = mgrid_image.FileName
            Case enImageListType.GroupImage
                rval = mgroup_image.FileName
            Case enImageListType.CareFontImage
                rval = mcarefont_image.FileName
        End Select
        Return rval
    End Function
    '
    Public Function GroupImage() As clsGroupImage
        Return mgroup_image
    End Function
    '
    Public Function CareFontImage() As clsCareFontImage
        Return mcarefont_image
    End Function
    '
    ' Provides access to the images
    '
    Public Function ItemImage(ByVal group As String, ByVal name As String, ByVal dsiz As Size) As Image
        Dim rval As Image = Nothing
        Select Case mimage_type
            Case enImageListType.GridImage
                rval = mgrid_image.Item(name)
            Case enImageListType.GroupImage
                Dim idx As Integer = mgroup_image.IndexOf(group, name)
                If idx >= 0 Then
                    rval = mgroup_image.Item(idx)
                End If
            Case enImageListType.CareFontImage
                rval = mcarefont_image.Item(name, dsiz)
        End Select
        Return rval
    End Function
    '
    ' Provides access to the images data labels
    '
    Public Function ItemKeys(ByVal group As String) As String()
        ' When no source is loaded, callers get a single blank key rather than Nothing.
        Dim rval() As String = {""}
        Select Case mimage_type
            Case enImageListType.GridImage
                rval = mgrid_image.Labels
            Case enImageListType.GroupImage
                rval = mgroup_image.Labels(group)
            Case enImageListType.CareFontImage
                rval = mcarefont_image.Labels
        End Select
        Return rval
    End Function
    '
    ' Provides check if an image is part of the list
    '
    Public Function ItemContains(ByVal group As String, ByVal key As String) As Boolean
        Dim rval As Boolean = False
        Select Case mimage_type
            Case enImageListType.GridImage
                rval = mgrid_image.Labels.Contains(key)
            Case enImageListType.GroupImage
                ' For group images, the search covers only the labels of the given group.
                rval = mgroup_image.Labels(group).Contains(key)
            Case enImageListType.CareFontImage
                rval = mcarefont_image.Labels.Contains(key)
        End Select
        Return rval

    End Function
    '
    ' compute the default image size
    '
    Public Function DefaultSize() As SizeF
        Dim rval As New SizeF
        Select Case mimage_type
            Case enImageListType.GridImage
                With mgrid_image
                    rval.Width = CType(Math.Round(.DotX * 25.4F / .Dpi, 1), Single)
                    rval.Height = CType(Math.Round(.DotY * 25.4F / .Dpi, 1), Single)
                End With
            Case enImageListType.GroupImage
                rval.Width = 12.0F
                rval.Height = 12.0F
            Case enImageListType.CareFontImage
                rval.Width = 12.0F
                rval.Height = 12.0F
        End Select
        Return rval
    End Function
    '
    ' load the folder, note trap for empty
    '
    Public Function Load(ByRef fullname As String, ByVal folder As String, ByRef name As String) As Boolean
        Dim rval As Boolean = False
        Dim [ctype] As enImageListType = enImageListType.Empty

        mimage_type = enImageListType.Empty
        mgrid_image = New clsGridImage
        mgroup_image = New clsGroupImage
        mcarefont_image = New clsCareFontImage
        '
        ' first try to load the master file to setup the path, if the folder
        ' element is not well known - this is the common place in xls type data
        ' which allows me to load all components together
        '
        If fullname.Length > 0 Then
            ' The first pass picks the loader from the file type of fullname. An unrecognised type
            ' leaves rval False, so the name-based fallback runs.
            Select Case clsFileName.FileType(fullname)
                Case clsFileName.enFileType.GridImage
                    rval = mgrid_image.Load("", fullname)
                    [ctype] = enImageListType.GridImage
                Case clsFileName.enFileType.GroupImage
                    rval = mgroup_image.Load("", fullname)
                    [ctype] = enImageListType.GroupImage
                Case clsFileName.enFileType.CareFontImage
                    rval = mcarefont_image.Load("", fullname)
                    [ctype] = enImageListType.CareFontImage
                Case Else

                        ' drop through
            End Select
        End If
        If rval Then
            ' After a successful load from fullname, name is reset to that file's name without
            ' extension.
            name = clsFileName.GetFileNameWithoutExtension(fullname, "")
            mimage_type = [ctype]
        ElseIf name.Length > 0 Then
            ' Fallback order is grid, then group, then care font, and the first that loads wins.
            ' ctype is overwritten on each attempt, but it is used only once rval is True.
            rval = mgrid_image.Load(folder, name)
            [ctype] = enImageListType.GridImage
            If Not rval Then
                rval = mgroup_image.Load(folder, name)
                [ctype] = enImageListType.GroupImage
            End If
            If Not rval Then
                rval = mcarefont_image.Load(folder, name)
                [ctype] = enImageListType.CareFontImage
            End If
            If rval Then
                mimage_type = [ctype]
                ' fullname is back-filled only when the caller passed none. A given fullname that
                ' failed to load is kept even though the name-based load succeeded.
                If fullname.Length = 0 Then
                    Select Case mimage_type
                        Case enImageListType.GridImage
                            fullname = mgrid_image.FileName
                        Case enImageListType.GroupImage
                            fullname = mgroup_image.FileName
                        Case enImageListType.CareFontImage
                            fullname = mcarefont_image.FileName

                    End Select

                End If
            End If
        End If
        Return rval
    End Function
    '
    ' implement cache for image management - very heavily used
    '
    Public Shared Function ImageListCache(ByRef fullname As String, ByVal folder As String, ByRef name As String) As clsImageList
        '
        ' Look for a match in cache
        '
        Dim fn As String = ""
        ' Upper-casing the key makes cache matches ignore case.
        If fullname.Length = 0 Then
            fn = IO.Path.Combine(folder, name.ToString).ToUpper
        Else
            fn = fullname.ToUpper
        End If

        If mimage_cache IsNot Nothing Then
            '
            ' Look for in the cache
            '
            Dim needscleanup As Boolean = False
            For idx As Integer = 0 To mimage_cache.Count - 1
                Dim msk As clsImageList = mimage_cache.Item(idx)

                ' Dead entries are set to Nothing in place rather than removed, so the loop
                ' indices stay valid. They are removed after the loop.
                If msk Is Nothing OrElse msk.disposedValue Then
                    mimage_cache(idx) = Nothing
                    needscleanup = True
                ElseIf msk.mkey_file = fn OrElse msk.FileName.ToUpper = fn Then
                    fullname = msk.FileName
                    name = clsFileName.GetFileNameWithoutExtension(msk.FileName, "")
                    Return mimage_cache(idx)
                End If
            Next
            '
            ' Items not found, clean the cache before adding a new one
            '
            If needscleanup Then
                ' The loop walks backwards so RemoveAt does not shift entries that have not been
                ' visited yet.
                For idx As Integer = mimage_cache.Count - 1 To 0 Step -1
                    If mimage_cache(idx) Is Nothing OrElse mimage_cache(idx).disposedValue Then
                        mimage_cache.RemoveAt(idx)
                    End If
                Next
            End If
            ' When more than ten entries remain, the oldest (index 0) is removed without being
            ' disposed. With one add per miss, the cache peaks at eleven entries.
            If mimage_cache.Count > 10 Then
                Try
                    mimage_cache.RemoveAt(0)
                Catch ex As Exception

                End Try
            End If
        Else
            mimage_cache = New List(Of clsImageList)
        End If
        '
        ' add a new one 
        '
        Dim rval As New clsImageList
        ' A failed load caches nothing and returns Nothing.
        If rval.Load(fullname, folder, name) Then
            rval.mkey_file = fn
            mimage_cache.Add(rval)
            Return rval
        End If
        Return Nothing
    End Function
    '
    Public Shared Function ImageListCache(ByVal fullname As String) As clsImageList
        ' Looks up by full path only, with no folder or name fallback.
        Return ImageListCache(fullname, "", "")
    End Function
    '
    Public Shared Sub ImageListCacheClear()
        ' Disposes every live entry, then sets the list to Nothing so the next cache call starts a
        ' new one.
        If mimage_cache IsNot Nothing Then
            For idx As Integer = 0 To mimage_cache.Count - 1
                Dim msk As clsImageList = mimage_cache.Item(idx)
                If msk IsNot Nothing AndAlso Not msk.disposedValue Then
                    msk.Dispose()
                End If
                mimage_cache(idx) = Nothing
                msk = Nothing
            Next
            mimage_cache.Clear()
        End If
        mimage_cache = Nothing
    End Sub

End Class
End Namespace
