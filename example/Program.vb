' Usage: Example.exe <year> <chart file>
Module Program
	Sub Main(args As String())
		Dim provider As New SalesDataProvider()
		' The year comes from the first argument, and each row prints employee, then sales total.
		For Each row As DataRow In provider.GetSalesReport(CInt(args(0))).Rows
			Console.WriteLine("{0}: {1}", row(0), row(1))
		Next
		File.WriteAllText(args(1), provider.GetSalesReportBarChart(CInt(args(0))))
	End Sub
End Module
