Option Explicit On

Namespace Luna.Wings
''' <summary>
''' Wings で保存されたプリンター名を CmmPrinter.JPP の機種名に合わせる
''' </summary>
Public Class clsWingsCompatibility
	''' <summary>
	''' 定義にある名前はそのまま、解像度の付かない旧名 "VP-3000W" は定義名 "VP-3000W(12)" にする。
	''' 合うものが無ければ前後の空白と NUL を除いた名前を返す。
	''' </summary>
	Public Shared Function PrtNameAlias(ByVal pname As String) As String
		Dim nm As String = If(pname, "").Trim(" "c, ChrW(0))
		Dim names As New List(Of String)
		If IO.File.Exists(IO.Path.Combine(My.Application.Info.DirectoryPath, "CmmPrinter.JPP")) Then
			clsPrinterCmmDef.ReadPrtDefNames(names)
		End If
		If names.Contains(nm) Then Return nm
		For Each dn As String In names
			If dn.StartsWith(nm & "(") Then Return dn
		Next
		Return nm
	End Function
End Class
End Namespace
