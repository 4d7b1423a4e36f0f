' Converts a binary image-group record into a Luna group-image file, and also reads line-based
' table files into list boxes. ImageGroupToLuna reads one fixed-layout record with a single
' FileGet and closes the file. It then finds each listed image by searching folders near both the
' source and target files, and saves the items it found. TableLoad reads key and text lines in
' alternating pairs; TableLoadEx retries it under TablePath. Each reader takes a fresh FreeFile
' number and closes it in a Finally block.
Option Explicit On

Imports System.IO
Imports System.Text

Namespace Luna.Wings
    Public Class clsWingsFile
        ''' <summary>
        ''' Fallback folder for TableLoadEx; the table's file name and extension are combined onto
        ''' it.
        ''' </summary>
        Dim TablePath As String

        ''' <summary>
        ''' Returns True only when at least one image was found and the save succeeded. A missing or
        ''' unopenable source returns False without a message, while read and conversion errors show
        ''' a message box.
        ''' </summary>
        Public Shared Function ImageGroupToLuna(wings_file As String, luna_file As String) As Boolean
            Dim result As Boolean = False
            If File.Exists(wings_file) = False Then Return result

            Dim wings As Int32 = 0
            Dim tmpLabel As New clsWingsLabel.T_IMAGE_GROUP
            Dim ff As Integer = FreeFile()
            Dim src As String = wings_file
            Try
                FileOpen(ff, src, OpenMode.Binary, OpenAccess.Read, OpenShare.LockWrite)
            Catch ex As Exception
                Return result
            End Try
            Try
                ' Reads the whole structure in one call from the start of the file, so the file
                ' layout must match T_IMAGE_GROUP exactly; the file is closed whether or not the
                ' read succeeds.
                FileGet(ff, tmpLabel)
            Catch ex As Exception
                MsgBox(String.Format(clsMessage.Text("イメージグループ読み込みエラー ({0})"), ex.Message), MsgBoxStyle.Critical)
                Return result
            Finally
                FileClose(ff)
            End Try
            Try
                Dim writer As New clsGroupImage()
                Try
                    With tmpLabel
                        For i As Integer = 0 To .ImageCount - 1
                            With .ImageRecord(i)
                                ' Builds a semicolon-separated list of search roots: the source
                                ' folder and the target folder. When the stored image path has a
                                ' folder part, that relative folder is added under each of them,
                                ' so a record path sub\a.bmp gives four roots, the last two ending
                                ' in sub.
                                Dim sb As New StringBuilder()
                                sb.Append(clsFileName.GetDirectoryName(wings_file, ""))
                                sb.Append(";")
                                sb.Append(clsFileName.GetDirectoryName(luna_file, ""))
                                Dim rpath As String = clsFileName.GetDirectoryName(.ImgPath, "")
                                If rpath.Length > 0 Then
                                    sb.Append(";")
                                    sb.Append(Path.Combine(clsFileName.GetDirectoryName(wings_file, ""), rpath))
                                    sb.Append(";")
                                    sb.Append(Path.Combine(clsFileName.GetDirectoryName(luna_file, ""), rpath))
                                End If
                                Dim f As String = clsFileName.GetFileName(.ImgPath, "")
                                ' Searches all subdirectories of those roots for the bare file
                                ' name; an empty result skips the image, and it is not counted.
                                Dim fpath As String = clsFileName.SearchFile(clsFileName.enFileType.Image, f, sb.ToString, SearchOption.AllDirectories, False)
                                If fpath.Length > 0 Then
                                    Dim gitem = New clsGroupImage.clsGroupImageItem(fpath)
                                    ' Drops the first character of the stored name to form the
                                    ' label.
                                    gitem.Label = .ImgName.Substring(1)
                                    gitem.Group = "WINGS"
                                    writer.GroupItems.Add(gitem)
                                    wings = wings + 1
                                End If
                            End With
                        Next
                        ' Saves only if some image was found; otherwise nothing is written.
                        If wings > 0 Then
                            If writer.Save(luna_file) Then
                                result = True
                            End If
                        Else
                            MsgBox(String.Format(clsMessage.Text("イメージグループ変換エラー(有効なイメージデータがありません)")), MsgBoxStyle.Critical)
                        End If
                    End With
                Finally
                    ' Disposes the writer even when a lookup or the save throws; the outer Catch
                    ' then reports the error.
                    writer.Dispose()
                End Try
            Catch ex As Exception
                MsgBox(String.Format(clsMessage.Text("イメージグループ変換エラー({0})"), ex.Message), MsgBoxStyle.Critical)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Returns the number of key/text pairs read, or -1 when the file cannot be opened. Both
        ''' lists are cleared first, so they stay empty after a failed open. On a read error the
        ''' pairs already added are kept and their count is returned.
        ''' </summary>
        Private Function TableLoad(ByRef fname As String, ByRef keylist As System.Windows.Forms.ListBox, ByRef textlist As System.Windows.Forms.ListBox) As Int32
            Dim functitle As String = clsMessage.Text("テーブル読み込み中")
            Dim ff As Integer = FreeFile()
            Dim src As String = fname
            Dim index As Int32 = 0
            Dim key, txt As String

            keylist.Items.Clear()
            textlist.Items.Clear()
            Try
                FileOpen(ff, src, OpenMode.Input, OpenAccess.Read, OpenShare.LockWrite)
            Catch ex As Exception
                Return -1
            End Try
            Try
                While EOF(ff) = False
                    key = LineInput(ff)
                    txt = LineInput(ff)
                    keylist.Items.Add(key)
                    textlist.Items.Add(txt)
                    index = index + 1
                End While
            Catch ex As Exception
                MsgBox(String.Format(clsMessage.Text("テーブル読み込みエラー({0})"), ex.Message), MsgBoxStyle.Exclamation, functitle)
            Finally
                FileClose(ff)
            End Try
            Return index
        End Function

        ''' <summary>
        ''' Tries the given path first, and the same file name under TablePath only when the first
        ''' open fails; a readable but empty file returns 0 and is not retried.
        ''' </summary>
        Private Function TableLoadEx(ByRef fpath As String, ByRef keylist As System.Windows.Forms.ListBox, ByRef textlist As System.Windows.Forms.ListBox) As Int32
            Dim index As Int32 = TableLoad(fpath, keylist, textlist)
            If index < 0 Then
                Dim name_only As String = Path.GetFileNameWithoutExtension(fpath)
                Dim ext As String = Path.GetExtension(fpath)
                index = Me.TableLoad(Path.Combine(TablePath, name_only & ext), keylist, textlist)
            End If
            Return index
        End Function

        Private Function WordFileName(ByRef folder As String, ByRef fname As String) As String
            ' Appends the extension to the name as given, so a name that already has an extension
            ' gets a second one.
            Return Path.Combine(folder, fname & ".JPS")
        End Function

        Private Sub WordLoad(ByRef fpath As String, ByRef ctrl As System.Windows.Forms.Control)
            Dim functitle As String = clsMessage.Text("単語読み込み中")
            Dim ff As Integer = FreeFile()
            Dim data As String
            Try
                FileOpen(ff, fpath, OpenMode.Input, OpenAccess.Read, OpenShare.LockWrite)
            Catch ex As Exception
                Return
            End Try
            Try
                While EOF(ff) = False
                    data = LineInput(ff)
                End While
            Catch ex As Exception
                MsgBox(String.Format(clsMessage.Text("単語読み込みエラー({0})"), ex.Message), MsgBoxStyle.Exclamation, functitle)
            Finally
                FileClose(ff)
            End Try
        End Sub

    End Class
End Namespace
