Imports System.IO
Imports ZenvaVex

' Writes a small table into a new workbook in the folder given, opens it again and prints its
' sheets and the folder's .xls files.
Module Program
    Sub Main(ByVal args() As String)
        Dim strFolder As String = args(0)
        Dim objTable As New DataTable
        objTable.Columns.Add("Code")
        objTable.Columns.Add("Name")
        objTable.Rows.Add("1", "Apple")
        objTable.Rows.Add("2", "Banana")

        Dim objExcel As New mngExcelD()
        objExcel.gsub_setDataTable(objTable)
        objExcel.gsub_addSheet("Notes")
        objExcel.gfnc_blnSave(Path.Combine(strFolder, "example.xls"))
        objExcel.gsub_setClose()

        objExcel = New mngExcelD(Path.Combine(strFolder, "example.xls"))
        Console.WriteLine("Sheets: " & String.Join(", ", objExcel.SheetNames))
        Console.WriteLine("Files: " & String.Join(", ", objExcel(strFolder)))
        objExcel.gsub_setClose()
    End Sub
End Module
