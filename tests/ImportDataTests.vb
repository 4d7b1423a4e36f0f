Friend Module TestSettings
    ' 起動時に読む設定(clsPrinterInfo の既定値)を、まだ読んでいなければ読む
    Sub EnsureLoaded()
        Try
            Dim s As String = LunaSetting.ItemString("taxRate")
        Catch ex As NullReferenceException
            LunaSetting.SettingLoad()
        End Try
    End Sub
End Module

' Mono の PrintDocument(clsLabel が作る)は並行して初めて作ると失敗し、設定の読み込みは他のテストと競合するので、
' clsLabel を使うテストはこのコレクションに入れて他と並行させない
<CollectionDefinition("clsLabel", DisableParallelization:=True)>
Public Class LabelCollection
End Class

<Collection("clsLabel")>
Public Class ImportDataTests
    Public Sub New()
        TestSettings.EnsureLoaded()
    End Sub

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
        Dim fn As String = TempFile("商品.csv", "コード,名前,価格" & vbCrLf & "A001,りんご,100" & vbCrLf & "A002,みかん,80" & vbCrLf & "A001,りんご,120" & vbCrLf, Text.Encoding.GetEncoding(codepage))
        Using imp As New clsImportData
            imp.CsvData.Encode = clsEncode.GetEncodingInfo(codepage)
            Assert.True(imp.OpenDataFile(fn))
            imp.ErrorMessageEnable = False
            Assert.Equal(New String() {"コード", "名前", "価格"}, imp.ColumnNames("").ToArray())
            Assert.Equal(New String() {"A001", "A002"}, imp.ColumnValues("", New String() {"コード"}))
            Assert.True(imp.ReadTable(GetType(DataTable), ""))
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
                Assert.Equal(If(key = "A002", "Orange", "Apple"), fld.Text)
                Assert.Equal("", fld.MasterTableError)
                Assert.NotNull(clsImportDataCache.Search(fn, "", "Code"))
            Next
            Assert.Equal(New String() {"A001", "A002"}, fld.MasterTableKeyList())
            fld.MasterTableKey = "Z999"
            Assert.Equal("", fld.Text)
            Assert.Contains("Z999", fld.MasterTableError)
        End Using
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
            Assert.Equal("No.B123-Orange", imp.ParseImportField(1, "No.[Code]-[Name]"))
            Assert.Equal("12", imp.ParseImportField(1, "[Code:2:2]"))
            Assert.Equal("Apple", imp.ParseImportField(0, "Name"))
        End Using
        Directory.Delete(Path.GetDirectoryName(fn), True)
    End Sub
End Class
