Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports Xunit

' Message boxes and Dir's search state are shared by the whole process.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a new instance from xUnit, so every test works in its own temporary folder and
''' Dispose removes it afterwards.
''' </summary>
Public Class mngExcelDTests
    Implements IDisposable

    ''' <summary>
    ''' The caption every failure message box is expected to carry; tests compare whole caption
    ''' lists, so each failing call must show exactly one box with it.
    ''' </summary>
    Const Caption As String = "Excel出力"
    ''' <summary>
    ''' A GUID-named folder under the temp path cannot clash with files left by any earlier run.
    ''' </summary>
    Private ReadOnly m_strFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also takes in.xls, out.xls, the zero-byte .xls files and any
        ' "empty" subfolder a test created.
        Directory.Delete(m_strFolder, True)
    End Sub

    ' Runs a call, closing each message box it shows, and returns their captions.
    Private Shared Function Boxes(ByVal objCall As Action) As List(Of String)
        ' Captions collect in call order; an empty list means the call showed nothing.
        Dim objCaptions As New List(Of String)
        ' A Windows Forms timer ticks through the calling thread's message loop, so its handler
        ' runs only while objCall is pumping messages, such as while a modal box waits.
        Using objTimer As New Timer With {.Interval = 100}
            AddHandler objTimer.Tick, Sub()
                                          ' ToList takes a snapshot first, because closing a form
                                          ' changes Application.OpenForms while it would still be
                                          ' looped over.
                                          For Each objForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                              objCaptions.Add(objForm.Text)
                                              objForm.Close()
                                          Next
                                      End Sub
            objTimer.Start()
            ' End Using disposes the timer as soon as the call returns, so no tick reaches forms
            ' shown later.
            objCall()
        End Using
        Return objCaptions
    End Function

    ' Writes in.xls with one sheet a name, each holding its own name in A1.
    Private Function MakeBook(ByVal ParamArray strSheets() As String) As String
        ' Builds the file directly with NPOI, so the setup does not depend on the class under
        ' test.
        Dim objBook As New HSSFWorkbook
        For Each strSheet In strSheets
            ' Row 0, cell 0 is A1; because each sheet holds its own name there, a copied sheet
            ' shows which sheet it came from.
            objBook.CreateSheet(strSheet).CreateRow(0).CreateCell(0).SetCellValue(strSheet)
        Next
        ' Always the same path, so a second MakeBook in one test overwrites the first file.
        Dim strFile = Path.Combine(m_strFolder, "in.xls")
        Using objStream = File.Create(strFile)
            objBook.Write(objStream)
        End Using
        Return strFile
    End Function

    Private Function Open(ByVal ParamArray strSheets() As String) As mngExcelD
        Return New mngExcelD(MakeBook(strSheets))
    End Function

    Private Function Saved(ByVal objExcel As mngExcelD, Optional ByVal strName As String = "out.xls") As HSSFWorkbook
        Dim strFile = Path.Combine(m_strFolder, strName)
        ' The save must report True; the file is then read back, so the assertions see what
        ' reached disk, not what is in memory.
        Assert.True(objExcel.gfnc_blnSave(strFile))
        Return ReadBook(strFile)
    End Function

    Private Shared Function ReadBook(ByVal strFile As String) As HSSFWorkbook
        ' The stream is needed only while HSSFWorkbook reads it; the workbook stays in memory
        ' after the Using block ends.
        Using objStream = File.OpenRead(strFile)
            Return New HSSFWorkbook(objStream)
        End Using
    End Function

    Private Shared Function Names(ByVal objBook As HSSFWorkbook) As String()
        ' Sheet names in workbook order, read by 0-based index.
        Return Enumerable.Range(0, objBook.NumberOfSheets).Select(Function(i) objBook.GetSheetName(i)).ToArray()
    End Function

    Private Shared Function Cell(ByVal objBook As HSSFWorkbook, ByVal strSheet As String, ByVal intRow As Integer, ByVal intCol As Integer) As ICell
        ' Converts 1-based row and column to NPOI's 0-based ones, so (2, 1) reads A2; a missing
        ' row gives Nothing, and an unknown sheet throws.
        Return objBook.GetSheet(strSheet).GetRow(intRow - 1)?.GetCell(intCol - 1)
    End Function

    Private Shared Function Text(ByVal objBook As HSSFWorkbook, ByVal strSheet As String, ByVal intRow As Integer, ByVal intCol As Integer) As String
        ' Nothing when the cell was never created, which the copy test uses to show that
        ' Template's A2 stayed empty.
        Return Cell(objBook, strSheet, intRow, intCol)?.StringCellValue
    End Function

    Private Shared Function Bold(ByVal objBook As HSSFWorkbook, ByVal strSheet As String, ByVal intRow As Integer, ByVal intCol As Integer) As Boolean
        ' There is no null guard, so the cell must exist.
        Return Cell(objBook, strSheet, intRow, intCol).CellStyle.GetFont(objBook).IsBold
    End Function

    ' The Excel application the instance holds, Nothing once closed.
    Private Shared Function ExcelOf(ByVal objExcel As mngExcelD) As Object
        ' GetField returns Nothing if m_objExcel is renamed, and this line then throws.
        Return GetType(mngExcelD).GetField("m_objExcel", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(objExcel)
    End Function

    <Fact>
    Public Sub NewWorkbookWritesToSheet1()
        Dim objExcel As New mngExcelD()
        objExcel.gsub_setValue(1, 1, "a")
        Dim objBook = Saved(objExcel)
        Assert.Equal({"Sheet1"}, Names(objBook))
        Assert.Equal("a", Text(objBook, "Sheet1", 1, 1))
    End Sub

    <Fact>
    Public Sub OpenedWorkbookStartsAtItsFirstSheet()
        ' Writes with no sheet chosen must go to A, the first sheet, and keep its A1.
        Dim objExcel = Open("A", "B")
        objExcel.gsub_setValue(2, 1, "new")
        Dim objBook = Saved(objExcel)
        Assert.Equal({"A", "B"}, Names(objBook))
        Assert.Equal({"A", "new"}, {Text(objBook, "A", 1, 1), Text(objBook, "A", 2, 1)})
    End Sub

    <Fact>
    Public Sub OpenAtSheetByNumberOrName()
        Dim strFile = MakeBook("A", "B", "C")
        ' The number is 1-based, so 2 opens sheet B.
        Dim objExcel As New mngExcelD(strFile, 2)
        objExcel.gsub_setValue(2, 1, "no")
        Assert.Equal("no", Text(Saved(objExcel, "no.xls"), "B", 2, 1))
        objExcel = New mngExcelD(strFile, "C")
        objExcel.gsub_setValue(2, 1, "name")
        Assert.Equal("name", Text(Saved(objExcel, "name.xls"), "C", 2, 1))
    End Sub

    <Fact>
    Public Sub SetSheetByNumberOrName()
        Dim objExcel = Open("A", "B", "C")
        objExcel.gsub_setSheet(3)
        objExcel.gsub_setValue(2, 1, "no")
        objExcel.gsub_setSheet("B")
        objExcel.gsub_setValue(2, 1, "name")
        Dim objBook = Saved(objExcel)
        Assert.Equal({"no", "name"}, {Text(objBook, "C", 2, 1), Text(objBook, "B", 2, 1)})
    End Sub

    <Fact>
    Public Sub AddSheetAtTheFrontOrAfterTheCurrentSheet()
        Dim objExcel = Open("A", "B")
        ' True puts Top first; Top becomes current, so Next is placed right after it, ahead of A,
        ' and takes the value.
        objExcel.gsub_addSheet("Top", True)
        objExcel.gsub_addSheet("Next")
        objExcel.gsub_setValue(1, 1, "here")
        Dim objBook = Saved(objExcel)
        Assert.Equal({"Top", "Next", "A", "B"}, Names(objBook))
        Assert.Equal("here", Text(objBook, "Next", 1, 1))
    End Sub

    <Fact>
    Public Sub CopySheetNamesTheCopyAndMakesItCurrent()
        Dim objExcel = Open("Template")
        ' Each copy lands right after Template, not after the previous copy, giving Template, Feb,
        ' Jan; each copy then becomes current, so "feb" goes into Feb.
        objExcel.gsub_cpySheet("Template", "Jan")
        objExcel.gsub_cpySheet("Template", "Feb")
        objExcel.gsub_setValue(2, 1, "feb")
        objExcel.gsub_cpySheet("Template", "First", True)
        Dim objBook = Saved(objExcel)
        Assert.Equal({"First", "Template", "Feb", "Jan"}, Names(objBook))
        Assert.All({"First", "Feb", "Jan"}, Sub(strSheet) Assert.Equal("Template", Text(objBook, strSheet, 1, 1)))
        Assert.Equal({"feb", Nothing}, {Text(objBook, "Feb", 2, 1), Text(objBook, "Template", 2, 1)})
    End Sub

    <Fact>
    Public Sub DeleteSheetMovesToTheNamedSheet()
        Dim objExcel = Open("A", "B", "C")
        ' B is deleted and C becomes the sheet that later writes go to.
        objExcel.gsub_delSheet("B", "C")
        objExcel.gsub_setValue(2, 1, "after")
        Dim objBook = Saved(objExcel)
        Assert.Equal({"A", "C"}, Names(objBook))
        Assert.Equal("after", Text(objBook, "C", 2, 1))
    End Sub

    <Fact>
    Public Sub MoveSheetToTheFrontOrAfterABaseSheet()
        Dim objExcel = Open("A", "B", "C", "D")
        ' Trace: C to the front gives C A B D; sheet 4 (D) to the front gives D C A B; sheet 1 (D)
        ' after B gives C A B D; sheet 1 (C) after sheet 2 (A) gives A C B D; A after sheet 3 (B)
        ' gives C B A D; D after C gives C D B A.
        objExcel.gsub_movSheet("C")
        Assert.Equal({"C", "A", "B", "D"}, objExcel.SheetNames)
        objExcel.gsub_movSheet(4)
        Assert.Equal({"D", "C", "A", "B"}, objExcel.SheetNames)
        objExcel.gsub_movSheet(1, "B")
        Assert.Equal({"C", "A", "B", "D"}, objExcel.SheetNames)
        objExcel.gsub_movSheet(1, 2)
        Assert.Equal({"A", "C", "B", "D"}, objExcel.SheetNames)
        objExcel.gsub_movSheet("A", 3)
        Assert.Equal({"C", "B", "A", "D"}, objExcel.SheetNames)
        objExcel.gsub_movSheet("D", "C")
        Assert.Equal({"C", "D", "B", "A"}, Names(Saved(objExcel)))
    End Sub

    <Fact>
    Public Sub SetValueWritesTextAndSetsOrClearsBold()
        Dim objExcel As New mngExcelD()
        objExcel.gsub_setValue(1, 1, "bold", True)
        objExcel.gsub_setValue(1, 2, "was bold", True)
        ' Writing without the flag must also clear bold left from the earlier write.
        objExcel.gsub_setValue(1, 2, "plain")
        Dim objBook = Saved(objExcel)
        Assert.Equal({"bold", "plain"}, {Text(objBook, "Sheet1", 1, 1), Text(objBook, "Sheet1", 1, 2)})
        Assert.True(Bold(objBook, "Sheet1", 1, 1))
        Assert.False(Bold(objBook, "Sheet1", 1, 2))
    End Sub

    <Fact>
    Public Sub SetDataTableWithOrWithoutItsHeader()
        Dim objTable As New DataTable
        objTable.Columns.Add("Code")
        objTable.Columns.Add("Name")
        objTable.Rows.Add("1", " x ")
        objTable.Rows.Add("2", DBNull.Value)
        Dim objExcel As New mngExcelD()
        ' Header at row 2, column 3 (C2) is bold and the data below it is not; " x " comes back
        ' trimmed to "x", and DBNull comes back as "".
        objExcel.gsub_setDataTable(2, 3, objTable)
        objExcel.gsub_addSheet("A1")
        objExcel.gsub_setDataTable(objTable)
        ' Each table goes to a new sheet, so the three layouts do not overwrite one another.
        objExcel.gsub_addSheet("NoTitle")
        objExcel.gsub_setDataTable(1, 1, objTable, False)
        Dim objBook = Saved(objExcel)
        Assert.Equal({"Code", "Name", "1", "x", "2", ""}, {Text(objBook, "Sheet1", 2, 3), Text(objBook, "Sheet1", 2, 4),
                     Text(objBook, "Sheet1", 3, 3), Text(objBook, "Sheet1", 3, 4), Text(objBook, "Sheet1", 4, 3), Text(objBook, "Sheet1", 4, 4)})
        Assert.True(Bold(objBook, "Sheet1", 2, 4))
        Assert.False(Bold(objBook, "Sheet1", 3, 4))
        Assert.Equal({"Code", "1"}, {Text(objBook, "A1", 1, 1), Text(objBook, "A1", 2, 1)})
        Assert.Equal({"1", "2"}, {Text(objBook, "NoTitle", 1, 1), Text(objBook, "NoTitle", 2, 1)})
    End Sub

    <Fact>
    Public Sub SetDataTableCutsRowsPastTheLimit()
        Dim objTable As New DataTable
        objTable.Columns.Add("No")
        For intRow = 1 To 70000
            objTable.Rows.Add(intRow.ToString)
        Next
        Dim objExcel As New mngExcelD()
        ' 70000 rows produce one box; the header fills row 1 and data row 65534 fills row 65535.
        Assert.Equal({Caption}, Boxes(Sub() objExcel.gsub_setDataTable(objTable)))
        Dim objBook = Saved(objExcel)
        Assert.Equal({"No", "65534"}, {Text(objBook, "Sheet1", 1, 1), Text(objBook, "Sheet1", 65535, 1)})
        ' 0-based row 65535, the 65536th row, must stay empty.
        Assert.Null(objBook.GetSheet("Sheet1").GetRow(65535))
    End Sub

    <Fact>
    Public Sub SaveWritesTheWholeWorkbookAndRefusesAnEmptyName()
        Dim objExcel = Open("A", "B")
        objExcel.gsub_setSheet("B")
        objExcel.gsub_setValue(2, 1, "b")
        Dim blnSaved As Boolean = True
        ' An empty name returns False without showing any box.
        Assert.Empty(Boxes(Sub() blnSaved = objExcel.gfnc_blnSave("")))
        Assert.False(blnSaved)
        ' Saving over the source file must keep sheet A untouched while carrying the edit made on
        ' B.
        Dim objBook = Saved(objExcel, "in.xls")
        Assert.Equal({"A", "B"}, Names(objBook))
        Assert.Equal({"A", "b"}, {Text(objBook, "A", 1, 1), Text(objBook, "B", 2, 1)})
    End Sub

    <Fact>
    Public Sub ShowFileMakesExcelVisible()
        Dim objExcel As New mngExcelD()
        objExcel.gsub_ShowFile()
        ' Visible is read late-bound, since ExcelOf returns Object.
        Assert.True(ExcelOf(objExcel).Visible)
    End Sub

    <Fact>
    Public Sub CloseDropsUnsavedChanges()
        Dim objExcel = Open("A")
        objExcel.gsub_setValue(1, 1, "changed")
        objExcel.gsub_setClose()
        ' A second close must not throw.
        objExcel.gsub_setClose()
        Assert.Null(ExcelOf(objExcel))
        ' The file still holds "A", so closing did not save the change.
        Assert.Equal("A", Text(ReadBook(Path.Combine(m_strFolder, "in.xls")), "A", 1, 1))
    End Sub

    <Fact>
    Public Sub DeleteSheetsByKeywordIgnoringCase()
        ' tmp1 to tmp3 sit next to each other, so a delete that skipped the sheet after a removed
        ' one would leave one of them; OLDTMP checks both substring and case-insensitive matching.
        Dim objExcel = Open("tmp1", "tmp2", "tmp3", "Keep", "OLDTMP", "x")
        objExcel.gsub_delSheets("tmp")
        Assert.Equal({"Keep", "x"}, Names(Saved(objExcel)))
    End Sub

    <Fact>
    Public Sub SheetNamesOfAnOpenedWorkbook()
        Assert.Equal({"A", "B", "C"}, Open("A", "B", "C").SheetNames)
    End Sub

    <Fact>
    Public Sub FileNamesListsTheXlsFilesOfAFolder()
        File.WriteAllText(Path.Combine(m_strFolder, "b.xls"), "")
        File.WriteAllText(Path.Combine(m_strFolder, "a.xls"), "")
        File.WriteAllText(Path.Combine(m_strFolder, "note.txt"), "")
        Dim objExcel As New mngExcelD()
        ' Only .xls names are listed; the order is not assumed, so it is sorted before comparing.
        Assert.Equal({"a.xls", "b.xls"}, objExcel(m_strFolder).OrderBy(Function(s) s))
        ' An empty folder gives Nothing, not an empty list.
        Assert.Null(objExcel(Directory.CreateDirectory(Path.Combine(m_strFolder, "empty")).FullName))
    End Sub

    <Fact>
    Public Sub FileNamesAsADataTable()
        File.WriteAllText(Path.Combine(m_strFolder, "a.xls"), "")
        Dim objExcel As New mngExcelD()
        Dim objTable = objExcel.gfnc_objFileNames(m_strFolder)
        Assert.Equal("FileName", objTable.Columns(0).ColumnName)
        Assert.Equal({"a.xls"}, objTable.Rows.Cast(Of DataRow).Select(Function(r) r.Item("FileName")))
        Assert.Null(objExcel.gfnc_objFileNames(Directory.CreateDirectory(Path.Combine(m_strFolder, "empty")).FullName))
    End Sub

    <Fact>
    Public Sub FailuresShowTheMessageAndCloseExcel()
        Dim strFile = MakeBook("tmp1", "tmp2")
        Dim strMissing = Path.Combine(m_strFolder, "none.xls")
        Dim objOpens As Func(Of mngExcelD)() = {
            Function() New mngExcelD(strMissing), Function() New mngExcelD(strMissing, 1), Function() New mngExcelD(strMissing, "tmp1"),
            Function() New mngExcelD(strFile, 3), Function() New mngExcelD(strFile, "B")}
        Dim objCalls As Action(Of mngExcelD)() = {
            Sub(x) x.gsub_setSheet(3), Sub(x) x.gsub_setSheet("B"), Sub(x) x.gsub_addSheet("tmp2"),
            Sub(x) x.gsub_cpySheet("tmp1", "tmp2"), Sub(x) x.gsub_delSheets("tmp")}
        Dim objExcel As mngExcelD = Nothing
        For Each objOpen In objOpens
            ' ExcelOf needs an instance, so each constructor must return normally after its box,
            ' holding Nothing.
            Assert.Equal({Caption}, Boxes(Sub() objExcel = objOpen()))
            Assert.Null(ExcelOf(objExcel))
        Next
        For Each objCall In objCalls
            ' Each failure releases Excel, so every call starts from a newly opened instance.
            objExcel = New mngExcelD(strFile)
            Assert.Equal({Caption}, Boxes(Sub() objCall(objExcel)))
            Assert.Null(ExcelOf(objExcel))
        Next
    End Sub
End Class
