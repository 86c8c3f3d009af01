' Loads each employee's Northwind sales total for a given year from SQL Server and can draw those
' totals as a bar chart returned inside an XML string. GetSalesReport runs the parameterized
' query. GetSalesReportBarChart reuses that table, draws bars scaled against the largest sales
' value, saves the bitmap as JPEG and writes its bytes as BinHex inside a jpeg element. The
' requested year is stored in a field so the XML comment can name it.
Imports System
Imports System.IO
Imports System.Xml 
Imports System.Data
Imports System.Data.SqlClient 
Imports System.Drawing 
Imports System.Drawing.Imaging 
Imports System.Drawing.Drawing2D 
Imports System.Text 

public class SalesDataProvider

	''' <summary>
	''' Read once per instance from the "northwind" entry of the application configuration.
	''' </summary>
	Private ReadOnly m_connectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("northwind").ConnectionString
	'Year selected by the user
	Private m_Year As Integer = 0

	Public Function GetSalesReport(ByVal theYear As Integer) As DataTable 
      
		m_Year = theYear

		Dim dt As DataTable
	
		dt = ExecuteQuery(theYear)

		Return dt

	End Function

	Public Function GetSalesReportBarChart(ByVal theYear As Integer) As String

		m_Year = theYear

		Dim dt As DataTable

        dt = GetSalesReport(theYear)
	 	
		Dim reportbar As String = CreateBarChart(dt)

		Return  reportbar

	End Function


	Private Function ExecuteQuery(ByVal theYear As Integer) As DataTable

		Dim cnn As New System.Data.SqlClient.SqlConnection(m_connectionString)

		Dim sb As New StringBuilder("")

		sb.Append("SELECT e.lastname AS Employee, SUM(price) AS Sales FROM ")

		' The inner query sums quantity times unit price per order for the year. The outer query
		' totals those orders per employee, giving one row per employee with columns Employee and
		' Sales.
		sb.Append("(SELECT o.employeeid, od.orderid, SUM(od.quantity*od.unitprice) AS price ")
		sb.Append("    FROM Orders o, [Order Details] od")

		sb.Append("    WHERE Year(o.orderdate)=@TheYear AND od.orderid=o.orderid ")

		sb.Append(vbTab & "GROUP BY o.employeeid, od.orderid ) AS t1 ")

		sb.Append("INNER JOIN Employees e ON t1.employeeid=e.employeeid ")
		' Grouping by employee id keeps employees who share a last name as separate rows.
		sb.Append("GROUP BY t1.employeeid, e.lastname")

		' ========== Define command object wth parameters ========== 

		Dim cmd As New System.Data.SqlClient.SqlCommand(sb.ToString(), cnn)
		' The year goes in as a typed Int parameter rather than being concatenated into the SQL
		' text.
		Dim parameter As New SqlParameter
		parameter.ParameterName = "@TheYear"
		parameter.SqlDbType = SqlDbType.Int
		parameter.Direction = ParameterDirection.Input

		parameter.Value = theYear
		cmd.Parameters.Add(parameter)

		' ========== Define data adapter ========== 

		Dim da As New System.Data.SqlClient.SqlDataAdapter
		da.SelectCommand = cmd

		' ========== Define data table ========== 

		Dim dt As New DataTable("NorthwindSales")
		' Fill opens the closed connection itself and closes it again afterwards.
		da.Fill(dt)

		' ========== Return data table ========== 

		Return dt

	End Function

	Private Function CreateBarChart(ByVal dt As DataTable) As String
	
		' create bitmap and Graphics object
		Dim bmp As New Bitmap(500, 400)
		Dim g As Graphics = Graphics.FromImage(bmp)
		g.Clear(Color.Ivory)
		
        ' Relies on column order: the first column supplies the labels and the second the values.
        Dim employeeColumnName As String = dt.Columns(0).ColumnName
		Dim salesColumnName As String = dt.Columns(1).ColumnName

		Dim f As New Font("Tahoma", 8)
		Dim i As Integer
		Dim b As New SolidBrush(Color.Black)

		' An empty table has no maximum and draws no bars.
		Dim maxY As Single = Convert.ToSingle(If(dt.Rows.Count = 0, 0, dt.Compute("Max(" & salesColumnName & ")", "")))
		

		For i = 0 To dt.Rows.Count - 1
			' create rectangle to draw bar
			Dim chartWidth As Integer = bmp.Width
			Dim chartHeight As Integer = bmp.Height - 60
			Dim topMargin As Integer = 20
			Dim labelOffset As Integer = 15
			' The 500 px width is shared among the rows and capped at 100. For example, four
			' employees give 125, which is capped to 100.
			Dim barWidth As Integer = CInt(Math.Min(chartWidth / dt.Rows.Count, 100))
			' Scales each value so the largest fills chartHeight (340 px). For example, sales of
			' 50000 against a maximum of 200000 give 85 px.
			Dim percentValue As Single = Convert.ToSingle(dt.Rows(i)(salesColumnName)) / maxY * chartHeight
			' The baseline sits at 20 + 340 = 360. Values are drawn 15 px above each bar's top,
			' and names 15 px below the baseline, at 375.
			Dim baseline As Integer = topMargin + chartHeight
			Dim height As Integer = CInt(percentValue)
			Dim barTop As Integer = baseline - height
			Dim y As Integer = barTop - labelOffset
			Dim left As Integer = i * barWidth


			g.DrawString(dt.Rows(i)(salesColumnName).ToString(), f, b, left, y)
			' Subtracting 10 px leaves a gap between adjacent bars.
			Dim bar As New Rectangle(left, barTop, barWidth - 10, height)
			Dim lGradientBrush As New LinearGradientBrush(bar, Color.Blue, Color.Yellow, LinearGradientMode.BackwardDiagonal)
			g.FillRectangle(lGradientBrush, bar)
			lGradientBrush.Dispose()
			g.DrawString(dt.Rows(i)(employeeColumnName).ToString(), f, b, left, baseline + labelOffset)
		Next i

		Dim xmlvalue As String = SaveBitmapAsEncodedXml(bmp)

		' dispose resources
		b.Dispose()
		f.Dispose()
		bmp.Dispose()
		g.Dispose()

		Return xmlvalue
	End Function

	Private Function SaveBitmapAsEncodedXml(ByVal bmp As Bitmap) As String
	
        '******************Save Bitmap into Memory************************
        '******************************************************************
        Dim ms As New MemoryStream()
		bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
        '******************Get Stream Length into Byte Array**************
        '******************************************************************
        Dim iLen As Integer = CInt(ms.Length)
        Dim bt(iLen) As Byte   'create a zero-based array
        ' GetBuffer returns the stream's whole internal buffer, which can be longer than the data,
        ' so iLen limits what is written.
        bt = ms.GetBuffer()
        '******************Close Memory Stream****************************
        '******************************************************************  
        ms.Close()
        '******************Create XML Document*****************************
        '******************************************************************
        Dim sb As New StringWriter()
        ' ======================================================= 
        ' Create the XML Document 
        ' ======================================================= 
        Dim XMLWriter As New XmlTextWriter(sb)

        XMLWriter.Formatting = Formatting.Indented
        XMLWriter.WriteStartDocument()
        ' Uses the year stored by the public caller before drawing.
        XMLWriter.WriteComment("Sales report for " & m_Year.ToString())

        XMLWriter.WriteStartElement("jpeg")
        XMLWriter.WriteAttributeString("Size", iLen.ToString())
        ' BinHex writes two hex characters per byte, so the element text is twice the Size
        ' attribute in length.
        XMLWriter.WriteBinHex(bt, 0, iLen)
        XMLWriter.WriteEndElement()

        XMLWriter.WriteEndDocument()
        Dim xmlvalue As String = sb.ToString()

        XMLWriter.Close()
        sb.Close()
        '******************************************************************

        Return xmlvalue
	End Function

End Class
