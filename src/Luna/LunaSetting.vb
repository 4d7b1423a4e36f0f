' Keeps per-user application state in two shared hashtables, one of window placements keyed by
' form name and one of string settings keyed by name, and stores each as an XML file under the
' user's application-data folder. SettingLoad must run first, because it creates both tables. The
' accessors then read and change the tables, and any change that really alters a value sets
' pUpdate. SettingSave writes both files only when pUpdate is set, turning the tables into arrays
' through FormInfoValue and SettingValue; the loader uses the same properties in reverse.
Option Strict On

Imports System.IO
Imports System.Xml.Serialization
Namespace Luna
Public Class LunaSetting
    Private Const SETTING_VERSION As String = "20090430"


#Region "Form Information"
    Public Structure tFormInfo
        Dim name As String
        Dim state As FormWindowState
        Dim rect As Rectangle

        ''' <summary>
        ''' Compares only state and rect, not name, so SaveFormInfo treats a stored entry as
        ''' unchanged when its placement matches. Casting an argument that is not a tFormInfo
        ''' throws.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim tfi As tFormInfo = CType(obj, tFormInfo)

            If state <> tfi.state OrElse rect <> tfi.rect Then
                Return False
            End If
            Return True
        End Function
    End Structure
    Private Shared pFormInfo As Hashtable       'tFormInfo列：ハッシュテーブルのほうが楽！
    Private Shared pSetting As Hashtable        'settingの値：ハッシュテーブルのほうが楽？
    Private Shared pUpdate As Boolean = False   'ハッシュテーブルを更新したらTrue

    Private Shared Function FileNameForms() As String
        Return Path.Combine(UserFolderName(), "Forms.XML")
    End Function
    Private Shared Function FileNameSettings() As String
        Return Path.Combine(UserFolderName(), "Settings.XML")
    End Function
    'ユーザ設定ファイルを格納しているフォルダを求める
    Public Shared Function UserFolderName() As String
        ' Builds ApplicationData\<assembly name>\<SETTING_VERSION>, so changing SETTING_VERSION
        ' makes the program read and write a fresh folder instead of the old files.
        Return Path.Combine( _
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), My.Application.Info.AssemblyName), _
        SETTING_VERSION)
    End Function

    'フォーム位置や大きさを復元する
    '(プロパティのSetをしている）
    Private Shared Property FormInfoValue() As tFormInfo()
        Get
            ' Array order follows the hashtable's enumeration order, not insertion order; an empty
            ' table gives a zero-length array.
            Dim arr(pFormInfo.Count - 1) As tFormInfo
            pFormInfo.Values.CopyTo(arr, 0)
            Return arr
        End Get
        Set(ByVal Value As tFormInfo())
            pFormInfo.Clear()
            For Each state As tFormInfo In Value
                ' Entries with a duplicate name overwrite earlier ones.
                pFormInfo(state.name) = state
            Next
        End Set
    End Property
    'Settingの内容を取得する
    'Key=Value　の文字列を個数文返す
    Private Shared Property SettingValue() As String()
        Get
            Dim i As Integer
            Dim cnt As Integer = pSetting.Count
            Dim anslist(cnt - 1) As String
            Dim akey(cnt - 1) As String
            Dim avalue(cnt - 1) As String
            pSetting.Keys.CopyTo(akey, 0)
            pSetting.Values.CopyTo(avalue, 0)
            ' Keys and Values of one unchanged Hashtable enumerate in matching order, so akey(i)
            ' pairs with avalue(i); e.g. key "Width" with value "800" becomes "Width=800".
            For i = 0 To akey.Length - 1
                anslist(i) = akey(i) & "=" & avalue(i)
            Next
            Return anslist
        End Get
        Set(ByVal value As String())
            Dim chrs As Integer
            pSetting.Clear()
            For Each s As String In value
                Try
                    ' Splits at the first "=", so "a=b=c" stores key "a" with value "b=c". A
                    ' string without "=" gives -1, Substring throws, and the catch drops that
                    ' entry.
                    chrs = s.IndexOf("=")
                    ItemString(s.Substring(0, chrs)) = s.Substring(chrs + 1)
                Catch ex As Exception
                End Try
            Next
        End Set
    End Property

    'アプリケーション前回終了時の状態を読み込む（コンストラクタ）
    Public Shared Sub SettingLoad()

        ' Fresh tables on each load discard earlier in-memory values; the capacities are only
        ' initial sizes.
        pFormInfo = New Hashtable(100)
        pSetting = New Hashtable(200)

        'Form情報
        Try
            Dim xs As New XmlSerializer(GetType(tFormInfo()))
            ' A missing or unreadable file throws and is swallowed, leaving that table empty,
            ' which is how a first run starts.
            Using fs As New FileStream(FileNameForms, FileMode.Open)
                FormInfoValue = CType(xs.Deserialize(fs), tFormInfo())
            End Using
        Catch ex As Exception
        End Try

        'System情報
        Try
            Dim xs As New XmlSerializer(GetType(String()))
            Using fs As New FileStream(FileNameSettings, FileMode.Open)
                SettingValue = CType(xs.Deserialize(fs), String())
            End Using
        Catch ex As Exception
        End Try

        ' Filling the tables through ItemString marked them changed; without this reset, a load
        ' followed by a save would always rewrite the files.
        pUpdate = False     'load時はフラグをFalse

    End Sub
    'アプリケーション前回終了時の状態を記録する（デストラクタ）
    Public Shared Sub SettingSave()

        If pUpdate = False Then Exit Sub
        'Form情報
        Try
            ' Creates the versioned folder on the first save; FileMode.Create then truncates any
            ' existing file.
            Directory.CreateDirectory(Path.GetDirectoryName(FileNameForms))
            Dim xs As New XmlSerializer(GetType(tFormInfo()))
            Using fs As New FileStream(FileNameForms, FileMode.Create)
                xs.Serialize(fs, FormInfoValue)
            End Using
        Catch ex As Exception
            ' A failed form-file save is reported but does not stop the settings file from being
            ' written.
            MsgBox(clsMessage.Text("アプリケーションの状態を保存できませんでした(フォーム情報)") & vbCrLf & ex.Message, MsgBoxStyle.Information)
        End Try
        'System情報
        Try
            Dim xs As New XmlSerializer(GetType(String()))
            Using fs As New FileStream(FileNameSettings, FileMode.Create)
                xs.Serialize(fs, SettingValue)
            End Using
        Catch ex As Exception
            MsgBox(clsMessage.Text("アプリケーションの状態を保存できませんでした（設定）") & vbCrLf & ex.Message, MsgBoxStyle.Information)
        End Try

    End Sub
    '指定されたフォーム名の状態を取り出して戻す
    Public Shared Function LoadFormInfo(ByVal nm As String, ByRef info As tFormInfo) As Boolean
        Dim obj As Object = pFormInfo(nm)
        ' A missing key reads as Nothing from a Hashtable, so an unknown name returns False and
        ' leaves info as passed in.
        If obj Is Nothing Then Return False
        info = CType(pFormInfo(nm), tFormInfo)
        Return True
    End Function
    Public Shared Sub SaveFormInfo(ByVal nm As String, ByVal info As tFormInfo)
        Dim obj As Object = pFormInfo(nm)
        ' Stores only new or changed placements, so pUpdate reflects real changes.
        If obj Is Nothing OrElse info.Equals(obj) = False Then
            pFormInfo(nm) = info
            pUpdate = True
        End If
    End Sub
    '指定されたキーの値を取り出す
    Public Shared Property ItemString(ByVal ky As String, Optional ByVal defaultvalue As String = "") As String
        Get
            Dim obj As Object = pSetting(ky)
            If Not IsNothing(obj) Then
                Return obj.ToString
            End If
            Return defaultvalue
        End Get
        Set(ByVal Value As String)
            Dim obj As Object = pSetting(ky)
            ' Writing a string equal to the stored one leaves pUpdate untouched.
            If obj Is Nothing OrElse obj.ToString <> Value Then
                pUpdate = True
                pSetting(ky) = Value
            End If
        End Set
    End Property
    Public Shared Property ItemObject(ByVal ky As String, Optional ByVal defaultvalue As Object = Nothing) As Object
        Get
            Dim obj As Object = pSetting(ky)
            If Not IsNothing(obj) Then
                Return obj
            End If
            Return defaultvalue
        End Get
        Set(ByVal Value As Object)
            Dim obj As Object = pSetting(ky)
            ' Equals runs on the stored String, so a Value of another type never matches and
            ' always marks the table changed, even when its text is the same.
            If obj Is Nothing OrElse obj.Equals(Value) = False Then
                pUpdate = True
                ' The value is stored as its String conversion, so ItemObject later returns a
                ' String rather than the original type.
                pSetting(ky) = CType(Value, String)
            End If
        End Set
    End Property
#End Region
End Class
End Namespace
