Imports System.Data
Imports System.IO
Imports System.Web
Imports NPOI.HSSF.UserModel

Namespace ExcelHelper

    Public Class ShowExcelObj
        ''' <summary>Sends the table to the browser as an Excel (.xls) workbook named parFileName.</summary>
        Public Shared Sub ShowExcel(ByVal parDT As DataTable, ByVal parFileName As String, ByVal parTitle As String, ByVal parShowHeader As Boolean, ByVal parHeaders As String() _
                                    , ByVal parAutoSize As Boolean, ByVal parSheetName As String, ByVal parStartRow As Integer, ByVal parStartCol As Integer, ByVal parKind As String _
                                    , ByVal parFooter As String, ByVal parSqlCn As Object)
            Dim wb As New HSSFWorkbook
            ' If replaces only Nothing, so an empty sheet name is passed through unchanged.
            Dim sheet = wb.CreateSheet(If(parSheetName, "Sheet1"))
            Dim r = 0
            If parShowHeader Then
                Dim head = sheet.CreateRow(r)
                For c = 0 To parDT.Columns.Count - 1
                    ' Header text is taken from parHeaders by position and falls back to the
                    ' column name once the array runs out. For example, two headers for three
                    ' columns leave the third as its ColumnName.
                    head.CreateCell(c).SetCellValue(If(parHeaders IsNot Nothing AndAlso c < parHeaders.Length, parHeaders(c), parDT.Columns(c).ColumnName))
                Next
                r += 1
            End If
            ' Data starts on row 1 under a header row, or on row 0 without one.
            For Each row As DataRow In parDT.Rows
                Dim xr = sheet.CreateRow(r)
                For c = 0 To parDT.Columns.Count - 1
                    ' Every cell is written as text, and appending "" turns DBNull into an empty
                    ' cell.
                    xr.CreateCell(c).SetCellValue(CStr(row(c) & ""))
                Next
                r += 1
            Next
            Dim ms As New MemoryStream
            wb.Write(ms)
            Dim resp = HttpContext.Current.Response
            resp.Clear()
            resp.ContentType = "application/vnd.ms-excel"
            resp.AddHeader("Content-Disposition", "attachment; filename=" & HttpUtility.UrlPathEncode(parFileName))
            resp.BinaryWrite(ms.ToArray())
            ' Response.End stops the request with a ThreadAbortException, so nothing after this
            ' call runs.
            resp.End()
        End Sub
    End Class
End Namespace
