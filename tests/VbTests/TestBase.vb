Imports System.Globalization
Imports System.Threading

''' <summary>
''' Every test class starts as the calling program does: Turkish culture with "." as decimal and
''' "," as group separator, on this thread and on every thread started later.
''' </summary>
Public MustInherit Class TestBase
    Protected Sub New()
        Dim tr = CType(New CultureInfo("tr-TR").Clone(), CultureInfo)
        tr.NumberFormat.NumberDecimalSeparator = "."
        tr.NumberFormat.NumberGroupSeparator = ","
        tr.NumberFormat.CurrencyDecimalSeparator = "."
        tr.NumberFormat.CurrencyGroupSeparator = ","
        CultureInfo.DefaultThreadCurrentCulture = tr
        Thread.CurrentThread.CurrentCulture = tr
    End Sub
End Class
