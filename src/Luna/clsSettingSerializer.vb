Namespace Luna
''' <summary>
''' 設定オブジェクトを XML ファイルに保存し、指定カテゴリのプロパティだけを読み戻す
''' </summary>
Public Class clsSettingSerializer(Of T)
    Implements IDisposable

    ''' <summary>
    ''' Built once per instance for T and reused by both Save and Load.
    ''' </summary>
    Private mserializer As New Xml.Serialization.XmlSerializer(GetType(T))

    Public Sub Save(ByVal file_name As String, ByVal obj As T)
        ' FileMode.Create truncates an existing file, so the saved object replaces all earlier
        ' content.
        Using fs As New IO.FileStream(file_name, IO.FileMode.Create, IO.FileAccess.Write)
            mserializer.Serialize(fs, obj)
        End Using
    End Sub

    ''' <summary>
    ''' ファイルを読み、Category が categories のどれかに当たる書き込み可能なプロパティを target に写す
    ''' (XmlIgnore のプロパティはファイルにないので写さない)
    ''' </summary>
    Public Sub Load(ByVal file_name As String, ByVal target As T, ByVal categories() As String)
        Dim obj As T
        Using fs As New IO.FileStream(file_name, IO.FileMode.Open, IO.FileAccess.Read)
            ' The whole file is read into a temporary T; target only receives the properties
            ' chosen below and keeps its other values.
            obj = CType(mserializer.Deserialize(fs), T)
        End Using
        For Each pi As Reflection.PropertyInfo In GetType(T).GetProperties()
            Dim cat As System.ComponentModel.CategoryAttribute = CType(Attribute.GetCustomAttribute(pi, GetType(System.ComponentModel.CategoryAttribute)), System.ComponentModel.CategoryAttribute)
            ' A property is copied only if its Category is in categories, it can be read and
            ' written, takes no index and is not XmlIgnore; e.g. with categories {"A"}, a property
            ' in category "A" is copied and one in "B" keeps target's value.
            If cat IsNot Nothing AndAlso categories.Contains(cat.Category) AndAlso pi.CanRead AndAlso pi.CanWrite AndAlso pi.GetIndexParameters().Length = 0 _
                AndAlso Not Attribute.IsDefined(pi, GetType(Xml.Serialization.XmlIgnoreAttribute)) Then
                ' The value is assigned as is, so reference-type values are shared with the
                ' temporary object.
                pi.SetValue(target, pi.GetValue(obj, Nothing), Nothing)
            End If
        Next
        ' The temporary object is disposed after copying when T implements IDisposable.
        If TypeOf obj Is IDisposable Then CType(obj, IDisposable).Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
End Namespace
