' Holds process-wide colour lists shared by every instance and built once in the shared
' constructor. One list holds all known colours minus system colours, and the other holds a fixed
' set of major colours. AddColorItem appends to both lists.
Namespace Luna
Public Class clsColor
	Private Shared color_array_all As ArrayList = (Nothing)
	Private Shared color_array_major As ArrayList = (Nothing)

	Private Shared color_major() As Color = New Color() {Color.Black, Color.Red, Color.Green, Color.Blue, Color.Cyan, Color.Magenta, Color.Yellow, Color.Gray}

	Shared Sub New()
		color_array_all = (New ArrayList)

		Dim ar As Array = System.Enum.GetValues(GetType(KnownColor))
		Dim prop_ar() As System.Reflection.MemberInfo = (GetType(SystemColors).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static))
		Dim namear(ar.Length - 1) As KnownColor
		Dim arlist As Generic.List(Of Object)

		Array.Copy(ar, namear, ar.Length)

		'色 のリストを作成 (システムカラーは取り除く)
		arlist = (New Generic.List(Of Object))
		' Converts each KnownColor value to a Color so the entries can be matched against
		' Color.FromName below.
		arlist.AddRange(Array.ConvertAll(Of KnownColor, Object)(namear, AddressOf conv_array))
		For Each info As System.Reflection.MemberInfo In prop_ar
			' Remove returns True while a match exists, so the loop strips every occurrence of
			' each system colour name.
			Do While arlist.Remove(Color.FromName(info.Name))
			Loop
		Next

		color_array_all.AddRange(arlist)

		color_array_major = (New ArrayList)
		With color_array_major
			.AddRange(color_major)
		End With

	End Sub

	Private Shared Function conv_array(ByVal kn As KnownColor) As Color
		Return (Color.FromKnownColor(kn))
	End Function

	''' <summary>
	'''  色の一覧を返す (多く)
	''' </summary>
	<System.ComponentModel.Category("acs拡張")> _
	<System.ComponentModel.Description("色の一覧を配列で返す（多くの色）")> _
	Public ReadOnly Property GetColorAll() As Object()
		Get
			Return (color_array_all.ToArray)
		End Get

	End Property


	''' <summary>
	'''  色の一覧を返す (主な色)
	''' </summary>
	<System.ComponentModel.Category("acs拡張")> _
	<System.ComponentModel.Description("色の一覧を配列で返す（主な色）")> _
	Public ReadOnly Property GetColorMajor() As Object()
		Get
			Return (color_array_major.ToArray)
		End Get
	End Property

	''' <summary>
	'''  色の一覧に追加する
	''' </summary>
	<System.ComponentModel.Description("色の一覧に追加する")> _
	<System.ComponentModel.Category("acs拡張")> _
	Public Sub AddColorItem(ByVal newcolor As System.Drawing.Color)
		' Colours equal to ARGB 0,0,0,0 are ignored and never enter either list.
		If (newcolor.Equals(Drawing.Color.FromArgb(0, 0, 0, 0))) Then
			Exit Sub
		End If

		' IndexOf relies on Color equality, so a colour already present in a list is not added
		' again.
		If (color_array_all.IndexOf(newcolor) < 0) Then
			color_array_all.Add(newcolor)
		End If
		If (color_array_major.IndexOf(newcolor) < 0) Then
			color_array_major.Add(newcolor)
		End If

	End Sub

End Class
End Namespace
