''' <summary>
''' Exercises clsImportData and its callers on small text files: reading CSV and tab files in two
''' encodings, listing columns and key values, filling a table or grid, looking up a master table
''' from a layout field, dropping grid cells as fields, and building text from column templates.
''' Each test writes its file through TempFile and deletes the file's whole folder at the end.
''' </summary>
Public Class ImportDataTests
    Public Sub New()
        TestSettings.EnsureLoaded()
    End Sub

    ''' <summary>
    ''' Each call gets a new GUID folder, so tests can use fixed names such as master.csv or a
    ''' Japanese file name without clashing, and cleanup can delete the parent folder outright.
    ''' </summary>
    Private Shared Function TempFile(name As String, text As String, enc As Text.Encoding) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        Dim fn As String = Path.Combine(dir, name)
        File.WriteAllText(fn, text, enc)
        Return fn
    End Function

    <Theory>
    <InlineData(932)>
    <InlineData(65001)>
    Public Sub CsvListsColumnsAndKeyValues(codepage As Integer)
        ' 932 is the Japanese Windows code page and 65001 is UTF-8, and the reader is given the
        ' same code page on the next lines. A001 appears twice, yet the expected key list holds
        ' each key once.
        Dim fn As String = TempFile("商品.csv", "コード,名前,価格" & vbCrLf & "A001,りんご,100" & vbCrLf & "A002,みかん,80" & vbCrLf & "A001,りんご,120" & vbCrLf, Text.Encoding.GetEncoding(codepage))
        Using imp As New clsImportData
            imp.CsvData.Encode = clsEncode.GetEncodingInfo(codepage)
            Assert.True(imp.OpenDataFile(fn))
            imp.ErrorMessageEnable = False
            Assert.Equal(New String() {"コード", "名前", "価格"}, imp.ColumnNames("").ToArray())
            Assert.Equal(New String() {"A001", "A002"}, imp.ColumnValues("", New String() {"コード"}))
            Assert.True(imp.ReadTable(GetType(DataTable), ""))
            ' The header line became the column names, so Rows(1) is the second data line, A002.
            Assert.Equal("みかん", imp.GetDataTable().Rows(1)("名前"))
            Assert.Empty(imp.ErrorList())
        End Using
        Directory.Delete(Path.GetDirectoryName(fn), True)
    End Sub

    <Fact>
    Public Sub MasterLookupFillsTextFieldByKey()
        Dim fn As String = TempFile("master.csv", "Code,Name" & vbCrLf & "A001,Apple" & vbCrLf & "A002,Orange" & vbCrLf, Text.Encoding.UTF8)
        Using label As New clsLabel(New Drawing.SizeF(50, 30), Drawing.Color.White, 1)
            Dim fld As clsLayoutField = Nothing
            ' 二つ目のフィールドはキャッシュから列とキーを得る
            For Each key As String In New String() {"A002", "A001"}
                fld = New clsLayoutField(label, clsLayoutField.enFieldType.Text, 0)
                fld.MasterTableCodePage = 65001
                fld.MasterTableFullName = fn
                fld.MasterTableKeyColumn = "Code"
                fld.MasterTableColumn = "Name"
                fld.MasterTableUse = True
                fld.MasterTableKey = key
                ' Text is expected to follow MasterTableKey as soon as the key is assigned, with
                ' no separate load call.
                Assert.Equal(If(key = "A002", "Orange", "Apple"), fld.Text)
                Assert.Equal("", fld.MasterTableError)
                ' After the lookup, clsImportDataCache holds the table under the file and key
                ' column.
                Assert.NotNull(clsImportDataCache.Search(fn, "", "Code"))
            Next
            ' fld is the last field created, for key A001, yet its key list still holds every key
            ' in the file.
            Assert.Equal(New String() {"A001", "A002"}, fld.MasterTableKeyList())
            fld.MasterTableKey = "Z999"
            Assert.Equal("", fld.Text)
            Assert.Contains("Z999", fld.MasterTableError)
        End Using
        Directory.Delete(Path.GetDirectoryName(fn), True)
    End Sub

    ' マスター表を見出しなしで表に読み、セルをマスター項目としてドロップする: 画像リストを指すセルは画像リストフィールド
    <Fact>
    Public Sub MasterGridCellsDropAsFields()
        ' The Pict cell is quoted and spans three lines: the image list file name, the group
        ' FRUIT, and the labels RED,GOLD.
        Dim fn As String = TempFile("master.csv", "Code,Name,Pict" & vbCrLf & "A01,Apple,""fruit.LNIX" & vbCrLf & "FRUIT" & vbCrLf & "RED,GOLD""" & vbCrLf, Text.Encoding.UTF8)
        Using gi As New clsGroupImage
            For Each lab As String In {"RED", "GOLD"}
                gi.GroupItemUpdate(New clsGroupImage.clsGroupImageItem(New Drawing.Bitmap(8, 8)) With {.Group = "FRUIT", .Label = lab})
            Next
            ' The image list is saved beside the CSV, because the cell names it by file name only.
            Assert.True(gi.Save(Path.Combine(Path.GetDirectoryName(fn), "fruit.LNIX")))
        End Using
        Using imp As New clsImportData, frm As New Windows.Forms.Form, grd As New C1.Win.C1FlexGrid.C1FlexGrid, label As New clsLabel(New Drawing.SizeF(50, 30), Drawing.Color.White, 1)
            imp.CsvData.Encode = clsEncode.GetEncodingInfo(65001)
            frm.Controls.Add(grd)
            imp.Header = False
            Assert.True(imp.OpenDataFile(fn))
            ' The asserts below imply that grid row 2 is the A01 line and that columns 2 and 3 are
            ' Name and Pict. The header line is still read as a row because Header is False.
            Assert.True(imp.ReadTable(grd, ""))
            ' drop wraps grid cell (2, c) as a master item, converts it into fields for label and
            ' keeps the first one.
            Dim drop = Function(c As Integer) New clsDragDropObject(clsDragDropObject.enDdObject.MasterItem, New clsMasterItem(fn, "", grd, 2, c)).ToFields(label)(0)
            Dim txt As clsLayoutField = drop(2)
            Assert.Equal(clsLayoutField.enFieldType.Text, txt.Type)
            Assert.Equal("Apple", txt.ValueString)
            Assert.Equal({"Code", "Name", "A01"}, {txt.MasterTableKeyColumn, txt.MasterTableColumn, txt.MasterTableKey})
            Dim pict As clsLayoutField = drop(3)
            Assert.Equal(clsLayoutField.enFieldType.GridImage, pict.Type)
            Assert.Equal({"RED", "GOLD"}, pict.GridKeyEdit(0))
            Assert.Equal(2, pict.GridImageList.ItemKeys("FRUIT").Length)
        End Using
        ' The image list cache is shared, so it is cleared before fruit.LNIX's folder is removed.
        clsImageList.ImageListCacheClear()
        Directory.Delete(Path.GetDirectoryName(fn), True)
    End Sub

    <Fact>
    Public Sub ColumnTemplateBuildsTextFromRow()
        Dim fn As String = TempFile("items.txt", "Code" & vbTab & "Name" & vbCrLf & "A001" & vbTab & "Apple" & vbCrLf & "B123" & vbTab & "Orange" & vbCrLf, Text.Encoding.UTF8)
        Using imp As New clsImportData
            imp.CsvData.Encode = clsEncode.GetEncodingInfo(65001)
            Assert.True(imp.OpenDataFile(fn))
            imp.ErrorMessageEnable = False
            Assert.True(imp.ImportStart(""))
            ' Row index 1 is the B123 line. Bracketed column names are replaced by that row's
            ' values and the other text is copied, which gives No.B123-Orange.
            Assert.Equal("No.B123-Orange", imp.ParseImportField(1, "No.[Code]-[Name]"))
            ' [Code:2:2] takes 2 characters starting at position 2, counted from 1, so B123 gives
            ' 12.
            Assert.Equal("12", imp.ParseImportField(1, "[Code:2:2]"))
            ' A bare column name with no brackets is still read as that column, so row 0 gives
            ' Apple.
            Assert.Equal("Apple", imp.ParseImportField(0, "Name"))
        End Using
        Directory.Delete(Path.GetDirectoryName(fn), True)
    End Sub
End Class
