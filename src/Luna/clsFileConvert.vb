' Encrypts and decrypts strings with a RijndaelManaged instance. The key and IV come either from
' the constructor or from MakeKey. Encode turns UTF-8 text into encrypted bytes encoded as Base64,
' and Decode reverses this, so both must use the same key and IV.
Namespace Luna

'暗号化を含めたデータ変換全般
Public Class clsFileConvert

	Private mKey As Byte()
	Private mIV As Byte()
	Private mAES As System.Security.Cryptography.RijndaelManaged


	'デフォルトコンストラクタ
	Public Sub New()
		' mKey and mIV are left unset here, and MakeKey fills them before Encode or Decode can use
		' them.
		mAES = New System.Security.Cryptography.RijndaelManaged()
	End Sub

	'キーとinitialization vectorを入力するコンストラクタ
	' Keys:
	'   key for encryption
	'   iv for encryption vector
	Public Sub New(ByVal key() As Byte, ByVal iv() As Byte)
		mKey = key
		mIV = iv

		mAES = New System.Security.Cryptography.RijndaelManaged()
		mAES.Key = mKey
		mAES.IV = mIV
	End Sub

	'key,vector生成メソッド
	Public Sub MakeKey()
		With mAES
			.GenerateKey()
			.GenerateIV()
			' The generated values are copied out so that KeyString, IvString and the length
			' checks in Encode and Decode see them.
			mKey = .Key
			mIV = .IV
		End With
	End Sub

	'ベクタを文字列で返すプロパティ
	Public ReadOnly Property IvString() As String
		Get
			' BitConverter formats the bytes as hyphen-separated hex pairs, such as "0A-1B-2C".
			Return BitConverter.ToString(mIV)
		End Get
	End Property

	'キーを文字列で返すプロパティ
	Public ReadOnly Property KeyString() As String
		Get
			Return BitConverter.ToString(mKey)
		End Get
	End Property

	'データを暗号化する関数
	Public Function Encode(ByVal strSrc As String) As String

		Dim strReturn As String = ""

		' An empty input, key or IV raises ApplicationException instead of returning an empty
		' result.
		If (strSrc.Length > 0 AndAlso mKey.Length > 0 AndAlso mIV.Length > 0) Then
			strReturn = EncryptString(strSrc)
		Else
			Throw New ApplicationException("変換データが無効です")
		End If

		Return strReturn
	End Function

	'データを復号する関数
	Public Function Decode(ByVal strSrc As String) As String

		Dim strReturn As String = ""

		If (strSrc.Length > 0 AndAlso mKey.Length > 0 AndAlso mIV.Length > 0) Then
			strReturn = DecryptString(strSrc)
		Else
			Throw New ApplicationException("変換データが無効です")
		End If

		Return strReturn
	End Function

	'実際にデータを暗号化する関数
	Private Function EncryptString(ByVal str As String) As String

		Dim encStr As String = ""
		'byte型配列に変換
		Dim encBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(str)

		'Byte型配列を暗号化する
		Using ms As New System.IO.MemoryStream()
			Dim enc As System.Security.Cryptography.ICryptoTransform = mAES.CreateEncryptor()
			Using cs As New System.Security.Cryptography.CryptoStream(ms, enc, System.Security.Cryptography.CryptoStreamMode.Write)

				cs.Write(encBytes, 0, encBytes.Length)
				' Flushing the final block writes the padded last block, so the buffer is read
				' only after this call.
				cs.FlushFinalBlock()
				Dim finalBuffer As Byte() = ms.ToArray()
				encStr = Convert.ToBase64String(finalBuffer)
			End Using
		End Using

		Return encStr

	End Function

	Private Function DecryptString(ByVal str As String) As String

		Dim decStr As String = ""
		' The input must be valid Base64 produced by EncryptString with the same key and IV, or
		' the conversion or decryption will throw.
		Dim decBytes As Byte() = Convert.FromBase64String(str)

		'Byte型配列を復号
		Using ms As New System.IO.MemoryStream(decBytes)
			Dim dec As System.Security.Cryptography.ICryptoTransform = mAES.CreateDecryptor()

			Using cs As New System.Security.Cryptography.CryptoStream(ms, dec, System.Security.Cryptography.CryptoStreamMode.Read)
				Using sr As New System.IO.StreamReader(cs, System.Text.Encoding.UTF8)
					decStr = sr.ReadToEnd()
				End Using
			End Using
		End Using

		Return decStr

	End Function


End Class
End Namespace
