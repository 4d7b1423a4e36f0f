' Keeps one table that maps each enFileType to its extensions and display names, and derives from
' it dialog filter strings, default extensions, file-type detection and folder searches.
' get_file_info finds an entry by type code through clsFileInfo's code-only equality. FileType and
' LunaFileTypeName scan the table in order, so the first entry listing an extension decides the
' answer. For Luna types, index 0 of the extensions is the plain form and index 1 the compressed
' form, and FilterIndex picks between them. The path helpers wrap System.IO.Path, swallow
' exceptions and fall back to defaults or backslash splitting; SearchFile combines them to locate
' a file across semicolon-separated folders, and clsFileDialogInfo packages a type and compression
' flag for a file dialog.
Option Explicit On 
Option Strict On

Namespace Luna
Public Class clsFileName
    Public Const LabelThumbnailFolder As String = "_Luna_Option"

    ''' <summary>
    ''' Codes up to LunaFileMax are treated as Luna files by IsLunaFile and LunaFileTypeName; larger
    ''' codes are other formats, grouped in blocks such as 1200-1203 for import sources and
    ''' 1300-1302 for images.
    ''' </summary>
    Enum enFileType
        Undef = 0
        '   Luna
        Pattern = 10
        Block = 20
        Sheet = 30
        MultiTable = 40
        FieldToolPage = 50
        Print = 60

        GridImage = 100
        GroupImage = 105
        CareFontImage = 107

        Settings = 115

        GridOrGroupImage = 120

        LunaFileMax = 999
        '   Luna以外のファイル　（登録順　<= ファイルダイアログのフィルタの順)

        '   サムネイル
        ThmbNail = 1010
        '   データの取り込み
        Import = 1200
        ImportText = 1201
        ImportExcel = 1202
        ImportAccess = 1203

        '   画像
        Image = 1300
        ImageBitmap = 1301
        ImageMetafile = 1302
        '   マスターテーブル
        MasterTable = 1400

        Wings = 2000

    End Enum
    ''' <summary>
    ''' Chooses the output shape of FormatExt: dialog filter pairs, "*.EXT" patterns joined by ";",
    ''' or bare extensions joined by ";".
    ''' </summary>
    Enum enStyle
        Filter = 1
        Wildcard = 2
        Semicolon = 3
    End Enum
    ''' <summary>
    ''' One table row: a type code, its upper-case extensions without dots, and the display names
    ''' used in dialog filters.
    ''' </summary>
    Private Class clsFileInfo
        Implements IEquatable(Of clsFileInfo)

        Private mtype As enFileType
        Private mextensions As String()
        Private mtypenames As String()

        Sub New(typ As enFileType)
            mtype = typ
        End Sub

        ' 種別コードが等しいかを調べます.
        ' <param name="other">比較する対象であるオブジェクト</param>
        ' <returns> 2つのオブジェクトが等価であれば True ; そうでないなら False </returns>
        Public Overloads Function Equals(other As clsFileInfo) As Boolean Implements IEquatable(Of clsFileName.clsFileInfo).Equals
            If other Is Nothing Then
                Return False
            End If
            ' Only the type code is compared, so a bare clsFileInfo(typ) built in get_file_info
            ' equals the full table entry when List.IndexOf searches mfiledef.
            Return (other.TypeCode = mtype)
        End Function

        Friend Property TypeCode As enFileType
            Get
                Return mtype
            End Get
            Set(value As enFileType)
                mtype = value
            End Set
        End Property

        Friend Property Extentions As String()
            Get
                Return mextensions
            End Get
            Set(value As String())
                mextensions = value
            End Set
        End Property

        ''' <summary>
        ''' Index past the end falls back to the first extension, so a one-extension entry returns
        ''' that extension for index 1 as well.
        ''' </summary>
        Default Friend ReadOnly Property Extention(idx As Integer) As String
            Get
                If idx < mextensions.Length Then
                    Return mextensions(idx)
                Else
                    Return mextensions(0)
                End If
            End Get
        End Property

        Friend Property TypeNames As String()
            Get
                Return mtypenames
            End Get
            Set(value As String())
                ' Each given name is stored as returned by clsMessage.Text, so the getter returns
                ' those results rather than the strings passed in.
                ReDim mtypenames(value.Length - 1)
                For i = 0 To value.Length - 1
                    mtypenames(i) = clsMessage.Text(value(i))
                Next
            End Set
        End Property

        Friend ReadOnly Property TypeName(idx As Integer) As String
            Get
                ' Same fallback as Extention: with a single name, any index returns element 0.
                If idx < mtypenames.Length Then
                    Return mtypenames(idx)
                Else
                    Return mtypenames(0)
                End If
            End Get
        End Property


    End Class
    Private Shared mcurrent_path As String = ""

    ''' <summary>
    ''' Order matters for lookups by extension: for example "TXT" first appears under Import, "JPG"
    ''' under ThmbNail and "LNGX" under GridImage, so FileType reports those codes. Two-name Luna
    ''' rows put the plain extension at index 0 and the "X" compressed one at index 1.
    ''' </summary>
    Private Shared mfiledef As List(Of clsFileInfo) = _
                                    New List(Of clsFileInfo)() From {
                                    New clsFileInfo(enFileType.Pattern) With {.Extentions = {"LNA", "LNAX"},
                                                                              .TypeNames = {"パターン", "パターン"}},
                                    New clsFileInfo(enFileType.Block) With {.Extentions = {"LNB", "LNBX"},
                                                                              .TypeNames = {"ブロック", "ブロック"}},
                                    New clsFileInfo(enFileType.Sheet) With {.Extentions = {"LNH", "LNHX"},
                                                                              .TypeNames = {"版レイアウト", "版レイアウト"}},
                                    New clsFileInfo(enFileType.MultiTable) With {.Extentions = {"LNT", "LNTX"},
                                                                              .TypeNames = {"マルチテーブル", "マルチテーブル"}},
                                    New clsFileInfo(enFileType.FieldToolPage) With {.Extentions = {"LNF", "LNFX"},
                                                                              .TypeNames = {"ツールボックス", "ツールボックス"}},
                                    New clsFileInfo(enFileType.Print) With {.Extentions = {"LNP", "LNPX"},
                                                                              .TypeNames = {"印刷設定", "印刷設定"}},
                                    New clsFileInfo(enFileType.GridImage) With {.Extentions = {"LNG", "LNGX"},
                                                                              .TypeNames = {"分割画像", "分割画像"}},
                                    New clsFileInfo(enFileType.GroupImage) With {.Extentions = {"LNI", "LNIX"},
                                                                              .TypeNames = {"複数画像", "複数画像"}},
                                    New clsFileInfo(enFileType.CareFontImage) With {.Extentions = {"LNC", "LNCX"},
                                                                              .TypeNames = {"洗濯絵文字", "洗濯絵文字"}},
                                    New clsFileInfo(enFileType.ThmbNail) With {.Extentions = {"EMF", "EMZ", "JPG", "PNG"},
                                                                              .TypeNames = {"EMF", "EMZ", "JPG", "PNG"}},
                                    New clsFileInfo(enFileType.Settings) With {.Extentions = {"LNS", "LNSX"},
                                                                              .TypeNames = {"設定", "設定"}},
                                    New clsFileInfo(enFileType.GridOrGroupImage) With {.Extentions = {"LNGX", "LNIX", "LNCX"},
                                                                              .TypeNames = {"画像リスト"}},
                                    New clsFileInfo(enFileType.Import) With {.Extentions = {"TXT", "CSV", "XLS", "XLSX", "XLSB", "XLSM", "MDB", "ACCDB"},
                                                                              .TypeNames = {"差込データ"}},
                                    New clsFileInfo(enFileType.ImportText) With {.Extentions = {"TXT", "CSV"},
                                                                              .TypeNames = {"テキスト"}},
                                    New clsFileInfo(enFileType.ImportExcel) With {.Extentions = {"XLS", "XLSX", "XLSB", "XLSM"},
                                                                              .TypeNames = {"エクセル"}},
                                    New clsFileInfo(enFileType.ImportAccess) With {.Extentions = {"MDB", "ACCDB"},
                                                                              .TypeNames = {"アクセス"}},
                                    New clsFileInfo(enFileType.Image) With {.Extentions = {"BMP", "JPG", "JPEG", "TIF", "TIFF", "GIF", "PNG", "WMF", "EMF"},
                                                                              .TypeNames = {"画像・図形"}},
                                    New clsFileInfo(enFileType.ImageBitmap) With {.Extentions = {"BMP", "JPG", "JPEG", "TIF", "TIFF", "GIF", "PNG"},
                                                                              .TypeNames = {"画像"}},
                                    New clsFileInfo(enFileType.ImageMetafile) With {.Extentions = {"WMF", "EMF"},
                                                                              .TypeNames = {"図形"}},
                                    New clsFileInfo(enFileType.MasterTable) With {.Extentions = {"XLS", "XLSX", "CSV", "TXT"},
                                                                              .TypeNames = {"マスターテーブル"}},
                                    New clsFileInfo(enFileType.Wings) With {.Extentions = {"JPW", "JPB", "JPE"},
                                                                              .TypeNames = {"Wings"}}
                                   }
    ''' <summary>
    ''' An unknown type gives a one-element array holding an empty string rather than Nothing, so
    ''' callers can still read element 0.
    ''' </summary>
    Public Shared Function Extensions(typ As enFileType) As String()
        Dim finf = get_file_info(typ)
        If finf IsNot Nothing Then
            Return finf.Extentions
        Else
            Return New String() {""}
        End If
    End Function

    ''' <summary>
    ''' Builds text from the type's table row; an unknown type returns an empty string whatever the
    ''' style.
    ''' </summary>
    Public Shared Function FormatExt(typ As enFileType, style As enStyle) As String
        Dim rval = ""
        Dim finf = get_file_info(typ)
        If finf IsNot Nothing Then
            Dim exts As New Text.StringBuilder
            Dim idx = 0
            Select Case style
                Case enStyle.Filter
                    ' Several names means one "name|*.EXT" pair per extension, each name taken by
                    ' position, e.g. Pattern gives "name|*.LNA|name|*.LNAX".
                    If finf.TypeNames.Count > 1 Then
                        For Each ex In finf.Extentions
                            If exts.Length > 0 Then
                                exts.Append("|")
                            End If
                            exts.Append(finf.TypeName(idx))
                            exts.Append("|*.")
                            exts.Append(ex)
                            idx += 1
                        Next
                    Else
                        ' One name covers all extensions in a single pair, e.g. ImportText gives
                        ' "name|*.TXT;*.CSV".
                        exts.Append(finf.TypeName(0) & "|")
                        For Each ex In finf.Extentions
                            ' Right after the "|" no separator is added, so only the second and
                            ' later patterns get a leading ";".
                            If exts(exts.Length - 1) <> "|"c Then
                                exts.Append(";")
                            End If
                            exts.Append("*.")
                            exts.Append(ex)
                        Next
                    End If
                ' E.g. ImportAccess gives "*.MDB;*.ACCDB".
                Case enStyle.Wildcard
                    For Each ex In finf.Extentions
                        If exts.Length > 0 Then
                            exts.Append(";")
                        End If
                        exts.Append("*." & ex)
                    Next
                ' E.g. ImportAccess gives "MDB;ACCDB".
                Case enStyle.Semicolon
                    For Each ex In finf.Extentions
                        If exts.Length > 0 Then
                            exts.Append(";")
                        End If
                        exts.Append(ex)
                    Next
            End Select
            rval = exts.ToString
        End If
        Return rval
    End Function
    ''' <summary>
    ''' Reads the extension at FilterIndex, so Pattern gives "LNAX" by default and "LNA" with
    ''' compress False; an unknown type gives "".
    ''' </summary>
    Public Shared Function DefaultExt(typ As enFileType, Optional compress As Boolean = True) As String
        Dim rval = ""
        Dim finf = get_file_info(typ)
        If finf IsNot Nothing Then
            rval = finf.Extentions(FilterIndex(typ, compress))
        End If
        Return rval
    End Function
    Public Shared Function DefaultDotExt(typ As enFileType, Optional compress As Boolean = True) As String
        ' With an unknown type this returns just ".".
        Return "." & DefaultExt(typ, compress)
    End Function

    Public Shared Function TypeNames(typ As enFileType) As String()
        Dim finf = get_file_info(typ)
        If finf IsNot Nothing Then
            Return finf.TypeNames
        Else
            Return New String() {""}
        End If
    End Function


    ''' <summary>
    ''' 1 is the index of the compressed extension in a table row and 0 the plain one; the type is
    ''' not consulted.
    ''' </summary>
    Public Shared Function FilterIndex(typ As enFileType, Optional compress As Boolean = False) As Integer
        If compress Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Matching is on the upper-cased extension without its dot, so "a.lnax" finds Pattern; a name
    ''' with no listed extension gives Undef.
    ''' </summary>
    Public Shared Function FileType(fn As String) As enFileType
        Dim rval = enFileType.Undef
        Dim fext = get_nodot_ext(fn)
        For Each finf In mfiledef
            If finf.Extentions.Contains(fext) Then
                rval = finf.TypeCode
                Exit For
            End If
        Next
        Return rval
    End Function
    Public Shared Function LunaFileTypeName(fn As String) As String
        Dim rval = ""
        Dim fext = get_nodot_ext(fn)
        For Each finf In mfiledef
            If finf.Extentions.Contains(fext) Then
                ' The first row listing the extension decides: "x.jpg" hits ThmbNail (1010) first,
                ' so the loop stops and the result stays "".
                If finf.TypeCode >= enFileType.LunaFileMax Then
                    Exit For
                End If
                rval = finf.TypeName(0)
                Exit For
            End If
        Next
        Return rval
    End Function

    ''' <summary>
    ''' A plain comparison, so Undef (0) also counts.
    ''' </summary>
    Public Shared Function IsLunaFile(typ As enFileType) As Boolean
        Return (typ <= enFileType.LunaFileMax)
    End Function

    Public Shared Function IsFileType(typ As enFileType, fn As String) As Boolean
        Dim rval = False
        Dim finf = get_file_info(typ)
        If finf IsNot Nothing Then
            ' Case does not matter, since the name's extension is upper-cased and the table holds
            ' upper-case extensions.
            rval = finf.Extentions.Contains(get_nodot_ext(fn))
        End If
        Return rval
    End Function
    Public Shared Function IsCompressType(typ As enFileType, fn As String) As Boolean
        ' The compressed dotted form, e.g. ".LNAX" for Pattern; the name's extension is
        ' upper-cased before comparing.
        Dim ex As String = DefaultDotExt(typ)
        Return (GetExtension(fn).ToUpper = ex)
    End Function

    Public Shared Function GetFileBaseNames(typ As enFileType, rpath As String) As String()
        Dim fnames = New List(Of String)
        Try
            ' Each ";"-separated entry is a folder; an empty rpath yields one empty entry, which
            ' fails inside the inner Try.
            For Each sdir In rpath.Split(";"c)
                Try
                    Dim dirinf = New IO.DirectoryInfo(sdir)
                    Dim finf = get_file_info(typ)
                    Dim fts = finf.Extentions
                    ' Two-name types scan only the default compressed extension, e.g. Pattern
                    ' lists only *.LNAX files, ThmbNail only *.EMZ; other types scan every listed
                    ' extension.
                    If finf.TypeNames.Count > 1 Then
                        fts = {DefaultExt(typ)}
                    End If
                    For Each fext In fts
                        For Each fi In dirinf.GetFiles("*." & fext)
                            fnames.Add(GetFileNameWithoutExtension(fi.Name))
                        Next
                    Next
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try
        ' A failure on one folder, such as a missing folder or an unknown type, skips that folder
        ' and the scan goes on with the next. Duplicates across folders are kept.
        Return fnames.ToArray
    End Function
    ''' <summary>
    ''' Returns the given name if it exists, otherwise the full path of the first match found under
    ''' the folder of the name and then the rooted rpath folders; "" when nothing is found.
    ''' </summary>
    Public Shared Function SearchFile(typ As enFileType, fname As String, Optional rpath As String = "", Optional search As IO.SearchOption = IO.SearchOption.AllDirectories,
                                      Optional towide As Boolean = False) As String
        Dim ffull = fname

        ' An empty name comes back unchanged rather than as "".
        If ffull.Length = 0 Then
            Return ffull
        End If
        ' Turns "/" and other invalid file-name characters into full-width forms. For a rooted
        ' name only the file part is converted, so its directory separators survive; a relative
        ' "a\b.lna" becomes the single name "a￥b.lna".
        If towide Then
            fname = fname.Replace("/", "／")
            If IsPathRooted(fname) Then
                Dim dname = GetDirectoryName(fname)
                Dim fn = GetFileName(fname)
                ffull = IO.Path.Combine(dname, ReplaceInvalidCharToWide(fn))
            Else
                ffull = ReplaceInvalidCharToWide(fname)
            End If

        End If
        If IO.File.Exists(ffull) Then
            Return ffull
        End If

        Dim dpath = GetDirectoryName(ffull)
        Dim fbase = GetFileNameWithoutExtension(ffull)
        Dim fext = GetExtension(ffull)
        Dim dot_compressed_ext = DefaultDotExt(typ)
        Dim dot_plain_ext = DefaultDotExt(typ, False)
        Dim rpaths = New List(Of String)
        ' A name that carries a folder searches that folder first, before any rpath entry.
        If dpath.Length > 0 Then
            rpaths.Add(dpath)
        Else
            ' With no folder, an extension other than the type's own is taken as part of the name:
            ' "v1.2" for Pattern becomes base "v1.2" with no extension, and the Luna extensions
            ' are then appended.
            If fext.Length > 0 AndAlso fext.ToUpper <> dot_compressed_ext AndAlso fext.ToUpper <> dot_plain_ext Then
                fbase = GetFileName(ffull)
                fext = ""
            End If
        End If
        For Each rp In rpath.Split(";"c)
            If IO.Path.IsPathRooted(rp) Then
                ' Skips a bare drive root such as "C:\", whose text after the first character is
                ' ":\".
                If rp.Substring(1) <> ":\" Then
                    ' Skips UNC paths beginning with "\\"; duplicates of earlier folders are not
                    ' added again.
                    If rp.Substring(0, 2) <> "\\" Then
                        If rpaths.Contains(rp) = False Then
                            rpaths.Add(rp)
                        End If
                    End If
                End If
            End If
        Next
        Dim fexts = New List(Of String)
        ' Without an extension a Luna type tries "name.LNAX" before "name.LNA"; otherwise only
        ' base plus extension is tried, e.g. "name" alone for a non-Luna type.
        If fext.Length = 0 AndAlso IsLunaFile(typ) Then
            fexts.Add(fbase & dot_compressed_ext)
            fexts.Add(fbase & dot_plain_ext)
        Else
            fexts.Add(fbase & fext)
        End If

        Try
            ' Folders are tried in list order and, within each, the compressed candidate first;
            ' the first file GetFiles returns wins, searching subfolders unless search says
            ' otherwise.
            For Each rp In rpaths
                If rp.Length > 0 AndAlso IO.Directory.Exists(rp) Then
                    Try
                        Dim fis = New IO.DirectoryInfo(rp)
                        For Each fxt In fexts
                            Try
                                ' A failure on one candidate or folder is ignored and the search
                                ' goes on with the next.
                                Dim strs = fis.GetFiles(fxt, search)
                                If strs.Length > 0 Then
                                    Return strs(0).FullName
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    Catch ex As Exception

                    End Try
                End If
            Next
        Catch ex As Exception

        End Try

        Return ""
    End Function
    Public Shared Function IsPathRooted(fn As String) As Boolean
        Dim rval = False
        Try
            ' On ArgumentException the name is called rooted when it holds more than one
            ' backslash, e.g. "C:\a\b"; other exceptions leave False.
            rval = IO.Path.IsPathRooted(fn)
        Catch ex As ArgumentException
            If fn.Length - fn.Replace("\", "").Length > 1 Then
                rval = True
            End If
        Catch ex As Exception

        End Try
        Return rval
    End Function
    Public Shared Function GetDirectoryName(path As String, Optional defaultvalue As String = "") As String
        Dim rval = defaultvalue
        ' An empty path returns defaultvalue without touching IO.Path.
        If path.Length > 0 Then
            Try
                rval = IO.Path.GetDirectoryName(path)
            Catch ex As ArgumentException
                ' Fallback keeps the text before the last backslash; with no backslash, or one at
                ' position 0, defaultvalue stays.
                Dim len = path.LastIndexOf("\")
                If len > 0 Then
                    rval = path.Substring(0, len)
                End If
            Catch ex As Exception

            End Try
        End If
        Return rval
    End Function
    Public Shared Function GetFileName(path As String, Optional defaultvalue As String = "") As String
        Dim rval = defaultvalue
        If path.Length > 0 Then
            Try
                rval = IO.Path.GetFileName(path)
            Catch ex As ArgumentException
                ' Fallback keeps the text after the last backslash, under the same position rule
                ' as GetDirectoryName.
                Dim len = path.LastIndexOf("\")
                If len > 0 Then
                    rval = path.Substring(len + 1)
                End If
            Catch ex As Exception

            End Try
        End If
        Return rval
    End Function
    Public Shared Function GetFileNameWithoutExtension(path As String, Optional defaultvalue As String = "") As String
        Dim rval = defaultvalue
        ' Any exception from IO.Path leaves defaultvalue.
        If path.Length > 0 Then
            Try
                rval = IO.Path.GetFileNameWithoutExtension(path)
            Catch ex As Exception

            End Try
        End If
        Return rval
    End Function
    ''' <summary>
    ''' The result keeps its dot, e.g. ".lna", which is why get_nodot_ext strips it and
    ''' IsCompressType compares against a dotted form.
    ''' </summary>
    Public Shared Function GetExtension(path As String, Optional defaultvalue As String = "") As String
        Dim rval = defaultvalue
        If path.Length > 0 Then
            Try
                rval = IO.Path.GetExtension(path)
            Catch ex As Exception

            End Try
        End If
        Return rval
    End Function
    ''' <summary>
    ''' Gives "Luna " plus the message text for Luna types, fixed texts for the Wings extensions,
    ''' and the shell's type name for anything else; a name with no extension gives "".
    ''' </summary>
    Public Shared Function GetFileTypeText(fn As String) As String
        Dim rval = ""
        Dim lname = LunaFileTypeName(fn)
        If lname.Length > 0 Then
            rval = "Luna " & clsMessage.Text(lname)
        Else
            Dim ext = GetExtension(fn)
            If ext.Length > 0 Then
                Dim sfi As API.SHFILEINFO
                ' The dot is removed and the extension upper-cased, so the Wings checks ignore
                ' case.
                Dim fext = ext.Substring(1).ToUpper
                If fext = "JPW" Then
                    rval = clsMessage.Text("Wings パターン")
                ElseIf fext = "JPB" Then
                    rval = clsMessage.Text("Wings ブロック")
                ElseIf fext = "JPS" Then
                    rval = clsMessage.Text("Wings 単語")
                ElseIf fext = "JPC" Then
                    rval = clsMessage.Text("Wings テーブル")
                ElseIf fext = "JPE" Then
                    rval = clsMessage.Text("Wings イメージグループ")
                ElseIf fext = "JPJ" Then
                    rval = clsMessage.Text("Wings 印刷作業")
                ElseIf fext = "JPY" Then
                    rval = clsMessage.Text("Wings 印刷作業スタイル")
                Else
                    ' SHGFI_USEFILEATTRIBUTES lets the shell answer from the extension alone, so
                    ' the file need not exist.
                    sfi = New API.SHFILEINFO()
                    API.SHGetFileInfo(fn, 0,
                     sfi, Runtime.InteropServices.Marshal.SizeOf(sfi),
                     API.SHGFI_TYPENAME Or API.SHGFI_USEFILEATTRIBUTES)
                    rval = sfi.szTypeName
                End If
            End If
        End If
        Return rval
    End Function

    ''' <summary>
    ''' Each invalid file-name character becomes "_", e.g. "a:b?c" gives "a_b_c".
    ''' </summary>
    Public Shared Function RemoveInvalidChar(fn As String) As String
        Dim invalidchars = IO.Path.GetInvalidFileNameChars
        Dim rval = fn
        For Each ic In invalidchars
            rval = rval.Replace(ic, "_"c)
        Next
        Return rval
    End Function

    ''' <summary>
    ''' Each invalid character becomes its full-width form through StrConv, e.g. ":" becomes "：".
    ''' </summary>
    Public Shared Function ReplaceInvalidCharToWide(fn As String) As String
        Dim invalidchars = IO.Path.GetInvalidFileNameChars
        Dim rval = fn
        For Each ic In invalidchars
            If fn.Contains(ic) Then
                Dim rs As String
                ' The backslash is mapped to "￥" directly instead of going through StrConv.
                If ic = "\" Then
                    rs = "￥"
                Else
                    rs = StrConv(ic.ToString, vbWide)
                End If
                rval = rval.Replace(ic, rs)
            End If
        Next
        Return rval
    End Function

    ''' <summary>
    ''' Stops at the first invalid character found.
    ''' </summary>
    Public Shared Function ContainInvalidChar(fn As String) As Boolean
        Dim invalidchars = IO.Path.GetInvalidFileNameChars
        Dim rval As Boolean = False
        For Each ic In invalidchars
            If fn.Contains(ic) Then
                rval = True
                Exit For
            End If
        Next
        Return rval
    End Function


    ''' <summary>
    ''' Shared across the application; within this class only this property reads or writes the
    ''' stored value.
    ''' </summary>
    Public Shared Property CurrentPath As String
        Get
            Return mcurrent_path
        End Get
        Set(value As String)
            mcurrent_path = value
        End Set
    End Property
    ''' <summary>
    ''' Builds Documents\ProductName, with fname appended as a further path part when given.
    ''' </summary>
    Public Shared Function MyDocumentsPath(Optional fname As String = "") As String
        Dim fns = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        Dim rval = IO.Path.Combine(fns, My.Application.Info.ProductName)
        If fname.Length > 0 Then
            rval = IO.Path.Combine(rval, fname)
        End If
        Return rval
    End Function
    ''' <summary>
    ''' Relies on clsFileInfo.Equals comparing type codes; a type with no table row gives Nothing,
    ''' which callers check before use.
    ''' </summary>
    Private Shared Function get_file_info(typ As enFileType) As clsFileInfo
        Dim idx = mfiledef.IndexOf(New clsFileInfo(typ))
        If idx < 0 Then
            Return Nothing
        Else
            Return mfiledef(idx)
        End If
    End Function
    ''' <summary>
    ''' Gives the upper-case extension without its dot, e.g. "a.lnax" becomes "LNAX", and "" when
    ''' there is none.
    ''' </summary>
    Private Shared Function get_nodot_ext(fn As String) As String
        Dim rval = GetExtension(fn).ToUpper
        If rval.IndexOf(".") = 0 Then
            rval = rval.Remove(0, 1)
        End If
        Return rval
    End Function

    ''' <summary>
    ''' Holds one type and compression flag and answers the default extension, filter string and
    ''' filter index a file dialog needs, all from the shared table.
    ''' </summary>
    Public Class clsFileDialogInfo

        Private mtype As enFileType
        Private mcompress As Boolean
        Public Sub New(typ As enFileType, Optional cmp As Boolean = True)
            mtype = typ
            mcompress = cmp
        End Sub
        Public Function DefaultExt() As String
            Return clsFileName.DefaultExt(mtype, mcompress)
        End Function
        Public Function Filter() As String
            Return clsFileName.FormatExt(mtype, enStyle.Filter)
        End Function
        Public Function FilterIndex() As Integer
            If clsFileName.IsLunaFile(mtype) AndAlso clsFileName.TypeNames(mtype).Length > 1 Then
                ' FileDialog.FilterIndex is 1-based, and Filter emits one pair per extension for
                ' Luna types with several names, so 1 selects the plain extension and 2 the
                ' compressed one.
                Return clsFileName.FilterIndex(mtype, mcompress) + 1
            Else
                ' Other types get 1, the first filter entry, because they have a single name and
                ' so a single filter pair, or are not Luna types.
                Return 1
            End If
        End Function
    End Class
End Class
End Namespace
