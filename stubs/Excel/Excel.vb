' Stands in for Excel, which is a host program reached through COM and cannot run here. It gives the
' library the namespace Excel with only the members that mngExcelD calls, and does the work on an
' NPOI HSSF workbook (.xls, Excel 97-2003). It shows no window and no dialog.
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Public Class Application
    Public ReadOnly Property Workbooks As New Workbooks
    Public Property DisplayAlerts As Boolean = True
    Public Property Visible As Boolean

    Public Sub Quit()
    End Sub
End Class

Public Class ApplicationClass
    Inherits Application
End Class

Public Class Workbooks
    ' A new workbook holds one sheet, Sheet1.
    Public Function Add() As Workbook
        Dim objBook As New HSSFWorkbook
        objBook.CreateSheet("Sheet1")
        Return New Workbook(objBook)
    End Function

    ' A missing or unreadable file throws.
    Public Function Open(ByVal Filename As String) As Workbook
        Using objStream As New FileStream(Filename, FileMode.Open, FileAccess.Read)
            Return New Workbook(New HSSFWorkbook(objStream))
        End Using
    End Function
End Class

Public Class Workbook
    Friend ReadOnly Book As HSSFWorkbook

    Friend Sub New(ByVal objBook As HSSFWorkbook)
        Book = objBook
        Worksheets = New Sheets(Me)
    End Sub

    Public ReadOnly Property Worksheets As Sheets

    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Return New Worksheet(Me, Book.GetSheetAt(Book.ActiveSheetIndex))
        End Get
    End Property

    ' Nothing is kept open: the file was read whole by Open, and only SaveAs writes.
    Public Sub Close(ByVal SaveChanges As Boolean)
    End Sub
End Class

Public Class Sheets
    Implements IEnumerable

    Private ReadOnly m_objBook As Workbook

    Friend Sub New(ByVal objBook As Workbook)
        m_objBook = objBook
    End Sub

    ' A 1-based number or a sheet name; an unknown one throws.
    Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
        Get
            Dim objSheet As ISheet
            If TypeOf Index Is String Then
                objSheet = m_objBook.Book.GetSheet(CStr(Index))
                If objSheet Is Nothing Then Throw New ArgumentException("No sheet named " & CStr(Index))
            Else
                objSheet = m_objBook.Book.GetSheetAt(CInt(Index) - 1)
            End If
            Return New Worksheet(m_objBook, objSheet)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return m_objBook.Book.NumberOfSheets
        End Get
    End Property

    ' The new sheet goes before Before, or else after After, under the first free name SheetN.
    Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing) As Worksheet
        Dim intNo As Integer = Count + 1
        Do While m_objBook.Book.GetSheet("Sheet" & intNo) IsNot Nothing
            intNo = intNo + 1
        Loop
        Dim objSheet As New Worksheet(m_objBook, m_objBook.Book.CreateSheet("Sheet" & intNo))
        m_objBook.Book.SetSheetOrder(objSheet.Name, Position(Before, After))
        Return objSheet
    End Function

    ' The index a sheet taken from the end gets when it is put before Before or after After.
    Friend Function Position(ByVal Before As Object, ByVal After As Object) As Integer
        If Before IsNot Nothing Then Return CType(Before, Worksheet).Index
        Return CType(After, Worksheet).Index + 1
    End Function

    ' Reads the sheets by number as it goes: a delete inside For Each moves the later sheets down,
    ' so the one after it is passed over and the loop ends early.
    Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim intIndex As Integer = 1
        Do While intIndex <= Count
            Yield Item(intIndex)
            intIndex += 1
        Loop
    End Function
End Class

Public Class Worksheet
    Private ReadOnly m_objBook As Workbook
    Friend ReadOnly Sheet As ISheet

    Friend Sub New(ByVal objBook As Workbook, ByVal objSheet As ISheet)
        m_objBook = objBook
        Sheet = objSheet
    End Sub

    ' 0-based position in the workbook.
    Friend ReadOnly Property Index As Integer
        Get
            Return m_objBook.Book.GetSheetIndex(Sheet)
        End Get
    End Property

    ' A name already used in the workbook throws.
    Public Property Name As String
        Get
            Return Sheet.SheetName
        End Get
        Set(ByVal value As String)
            m_objBook.Book.SetSheetName(Index, value)
        End Set
    End Property

    Public Sub Activate()
        m_objBook.Book.SetActiveSheet(Index)
    End Sub

    ' The copy, named "Name (2)", goes before Before or after After and becomes the active sheet.
    Public Sub Copy(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing)
        Dim objCopy As New Worksheet(m_objBook, m_objBook.Book.CloneSheet(Index))
        m_objBook.Book.SetSheetOrder(objCopy.Name, m_objBook.Worksheets.Position(Before, After))
        objCopy.Activate()
    End Sub

    ' The last sheet of a workbook cannot be deleted.
    Public Sub Delete()
        If m_objBook.Book.NumberOfSheets = 1 Then Throw New InvalidOperationException("A workbook must keep at least one sheet")
        m_objBook.Book.RemoveSheetAt(Index)
    End Sub

    Public Sub Move(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing)
        Dim intPosition As Integer = m_objBook.Worksheets.Position(Before, After)
        ' Taking this sheet out first shifts every later sheet down by one.
        If Index < intPosition Then intPosition = intPosition - 1
        m_objBook.Book.SetSheetOrder(Name, intPosition)
    End Sub

    ' Writes the whole workbook.
    Public Sub SaveAs(ByVal Filename As String)
        Using objStream As New FileStream(Filename, FileMode.Create, FileAccess.Write)
            m_objBook.Book.Write(objStream)
        End Using
    End Sub

    Public Function Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
        Return New Range(m_objBook.Book, Sheet, RowIndex, ColumnIndex, RowIndex, ColumnIndex)
    End Function

    Public Function Range(ByVal Cell1 As Range, ByVal Cell2 As Range) As Range
        Return New Range(m_objBook.Book, Sheet, Math.Min(Cell1.Top, Cell2.Top), Math.Min(Cell1.Left, Cell2.Left),
                         Math.Max(Cell1.Bottom, Cell2.Bottom), Math.Max(Cell1.Right, Cell2.Right))
    End Function
End Class

' A block of cells, 1-based from Top/Left to Bottom/Right.
Public Class Range
    Friend ReadOnly Book As HSSFWorkbook
    Private ReadOnly m_objSheet As ISheet
    Friend ReadOnly Top, Left, Bottom, Right As Integer

    Friend Sub New(ByVal objBook As HSSFWorkbook, ByVal objSheet As ISheet, ByVal intTop As Integer, ByVal intLeft As Integer, ByVal intBottom As Integer, ByVal intRight As Integer)
        Book = objBook
        m_objSheet = objSheet
        Top = intTop
        Left = intLeft
        Bottom = intBottom
        Right = intRight
    End Sub

    ' Each cell of the range, with its offset from the top-left cell.
    Friend Iterator Function EachCell() As IEnumerable(Of Tuple(Of ICell, Integer, Integer))
        For intRow As Integer = Top To Bottom
            Dim objRow As IRow = If(m_objSheet.GetRow(intRow - 1), m_objSheet.CreateRow(intRow - 1))
            For intCol As Integer = Left To Right
                Dim objCell As ICell = If(objRow.GetCell(intCol - 1), objRow.CreateCell(intCol - 1))
                Yield Tuple.Create(objCell, intRow - Top, intCol - Left)
            Next
        Next
    End Function

    ' One value goes into every cell. A 2-D array is laid over the range from its top-left cell,
    ' as far as both reach.
    Public WriteOnly Property Value As Object
        Set(ByVal value As Object)
            Dim objArray As Array = TryCast(value, Array)
            For Each objItem In EachCell()
                If objArray Is Nothing Then
                    objItem.Item1.SetCellValue(CStr(value))
                ElseIf objItem.Item2 <= objArray.GetUpperBound(0) AndAlso objItem.Item3 <= objArray.GetUpperBound(1) Then
                    objItem.Item1.SetCellValue(CStr(objArray.GetValue(objItem.Item2, objItem.Item3)))
                End If
            Next
        End Set
    End Property

    Public ReadOnly Property Font As Font
        Get
            Return New Font(Me)
        End Get
    End Property
End Class

Public Class Font
    Private ReadOnly m_objRange As Range

    Friend Sub New(ByVal objRange As Range)
        m_objRange = objRange
    End Sub

    ' Changes only the weight of each cell's font, keeping the rest of its style.
    Public WriteOnly Property Bold As Boolean
        Set(ByVal value As Boolean)
            Dim objBook As HSSFWorkbook = m_objRange.Book
            For Each objItem In m_objRange.EachCell()
                Dim objFont As IFont = objItem.Item1.CellStyle.GetFont(objBook)
                If objFont.IsBold = value Then Continue For
                Dim objNew As IFont = objBook.FindFont(If(value, FontBoldWeight.Bold, FontBoldWeight.Normal), objFont.Color, CShort(objFont.FontHeight),
                                                       objFont.FontName, objFont.IsItalic, objFont.IsStrikeout, objFont.TypeOffset, objFont.Underline)
                If objNew Is Nothing Then
                    objNew = objBook.CreateFont()
                    objNew.CloneStyleFrom(objFont)
                    objNew.IsBold = value
                End If
                CellUtil.SetFont(objItem.Item1, objBook, objNew)
            Next
        End Set
    End Property
End Class
