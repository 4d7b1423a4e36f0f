Imports System.ComponentModel

Namespace Luna
''' <summary>
''' プリンター名プロパティの候補 (インストール済みプリンター)。
''' </summary>
Public Class clsPrinterNameConverter
    Inherits StringConverter
    ''' <summary>
    ''' True makes the grid offer a drop-down; exclusivity is not set, so other names can still be
    ''' typed.
    ''' </summary>
    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        ' Printer names are read anew on each call, so the list reflects the printers installed
        ' now.
        Return New StandardValuesCollection(Drawing.Printing.PrinterSettings.InstalledPrinters.Cast(Of String).ToArray)
    End Function
End Class
End Namespace
