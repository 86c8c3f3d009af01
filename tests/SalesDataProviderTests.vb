' Runs SalesDataProvider against the SQL Server stand-in, started here in the test process.
' Expected figures are worked out by hand from stubs/northwind.sql.
Public Class SalesDataProviderTests
	Shared Sub New()
		SqlServerStandIn.Server.Start()
	End Sub

	<Fact>
	Public Sub ReportTotalsEachEmployeesOrderLinesForTheYear()
		Dim dt As DataTable = New SalesDataProvider().GetSalesReport(1997)
		Dim rows = dt.Select("", "Employee").Select(Function(r) r(0) & " " & r(1))
		Assert.Equal("Davolio 412, Fuller 80, Leverling 300", String.Join(", ", rows))
	End Sub

	<Fact>
	Public Sub YearWithoutOrdersGivesEmptyTableWithBothColumnsAndAnEmptyChart()
		Dim dt As DataTable = New SalesDataProvider().GetSalesReport(1990)
		Assert.Equal(0, dt.Rows.Count)
		Assert.Equal("Employee Sales", dt.Columns(0).ColumnName & " " & dt.Columns(1).ColumnName)
		Dim doc As New XmlDocument()
		doc.LoadXml(New SalesDataProvider().GetSalesReportBarChart(1990))
		Assert.Equal("Sales report for 1990", doc.SelectSingleNode("comment()").Value)
	End Sub

	<Fact>
	Public Sub ChartIsA500x400JpegScaledToTheLargestSale()
		Dim doc As New XmlDocument()
		doc.LoadXml(New SalesDataProvider().GetSalesReportBarChart(1997))
		Assert.Equal("Sales report for 1997", doc.SelectSingleNode("comment()").Value)
		Dim hex As String = doc.DocumentElement.InnerText
		Dim jpeg As Byte() = Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
		Assert.Equal(doc.DocumentElement.GetAttribute("Size"), jpeg.Length.ToString())
		Using bmp As New Bitmap(New MemoryStream(jpeg))
			Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, bmp.RawFormat.Guid)
			Assert.Equal(New Size(500, 400), bmp.Size)
			' Bars stand on the baseline at 360 and scale to the largest sale: Davolio's 412 (x 0-90) rises
			' to the 20 pixel top margin, Leverling's 300 (x 200-290) to 360 - 300 / 412 * 340 = 112.
			Dim edges = {New Point(45, 17), New Point(45, 23), New Point(45, 357), New Point(45, 363), New Point(245, 109), New Point(245, 115)}
			Dim seen = edges.Select(Function(p) If(bmp.GetPixel(p.X, p.Y).GetBrightness() > 0.85, "ivory", "bar"))
			Assert.Equal("ivory bar bar ivory ivory bar", String.Join(" ", seen))
		End Using
	End Sub
End Class
