' Drives one Excel automation session through three shared fields: the Excel application, one
' workbook, and the worksheet that cell writes and relative sheet moves act on. A constructor
' either creates a new workbook or opens an existing file, and sets the current sheet to the one
' asked for or the first. Later calls select, add, copy, delete or move sheets, write cells or a
' whole DataTable, and save, all against that shared state. Each method that catches an exception
' shows a message box and then calls gsub_setClose, which closes the workbook without saving,
' quits Excel and clears all three fields, so the instance cannot be used after any such failure.
' Nothing else in the class releases Excel, so a caller must call gsub_setClose when finished; the
' folder-listing members do not touch the session at all.
Imports System.IO
Imports System.Runtime.InteropServices
Public Class mngExcelD

    '=========================================================
    '《クラス変数宣言》
    '---------------------------------------------------------
    Const mcst_strProgramID As String = "expExcelD"
    ''' <summary>
    ''' Used as the title of every message box the class shows.
    ''' </summary>
    Const mcst_strProgramName As String = "Excel出力"

    ''' <summary>
    ''' Shared session state: every public member reads these, gsub_setClose sets them to Nothing,
    ''' and a constructor that stops before creating Excel leaves them Nothing.
    ''' </summary>
    Private m_objExcel As Excel.Application
    Private m_objExcelBook As Excel.Workbook
    Private m_objExcelSheet As Excel.Worksheet

    ''' <summary>
    ''' Row cap used only by gsub_setDataTable to decide when to stop copying table rows.
    ''' </summary>
    Private m_intRowMax As Integer = 65535
    ''' <summary>
    ''' Chooses the message text in every Catch block that tests it: True, its initial value, shows
    ''' a fixed message naming the operation, and False shows the exception's own message.
    ''' </summary>
    Private m_blnErrorMessage As Boolean = True

    '罫線定数の設定
    Private xlContinuous As Integer = 1
    Private xlHairline As Integer = 1
    Private xlThin As Integer = 2
    Private xlDiagonalDown As Integer = 5
    Private xlDiagonalUp As Integer = 6
    Private xlEdgeLeft As Integer = 7
    Private xlEdgeTop As Integer = 8
    Private xlEdgeBottom As Integer = 9
    Private xlEdgeRight As Integer = 10
    Private xlInsideVertical As Integer = 11
    Private xlInsideHorizontal As Integer = 12
    Private xlAutomatic As Integer = -4105
    Private xlNone As Integer = -4142


    '=========================================================
    '==《クラス 生成時 : 		コンストラクタ 		:	起動》==
    '---------------------------------------------------------
    Public Sub New()
        ' Starts a new Excel instance with one new workbook and makes that workbook's first
        ' worksheet the current sheet.
        Dim strMessage As String = ""
        Try
            '新しい Microsoft Excel ブックを作成します
            m_objExcel = New Excel.ApplicationClass
            m_objExcelBook = m_objExcel.Workbooks.Add()
            m_objExcelSheet = CType(m_objExcelBook.Worksheets.Item(1), Excel.Worksheet)
        Catch ex As Exception
            ' Every catch below follows this pattern: pick the message, show it as a critical box,
            ' then tear the whole session down.
            If (m_blnErrorMessage = True) Then
                strMessage = "新規ファイル生成に失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            ' After this the fields are Nothing, so any later call on this instance fails and
            ' lands in that method's own Catch.
            Call gsub_setClose()
        End Try
    End Sub

    '=========================================================
    '==《クラス 生成時 : 		コンストラクタ 		:	起動》==
    '--引数　：　 strReadFileName 	:	'読み込み/書き込み共用 '
    '---------------------------------------------------------
    Public Sub New(ByVal strReadFileName As String)
        Dim strMessage As String = ""
        Try
            ' A missing file is reported and the constructor returns before Excel is started, so
            ' all three fields stay Nothing.
            If File.Exists(strReadFileName) = False Then
                strMessage = "指定されたファイル：" & strReadFileName & " がありません" & vbCrLf & "正しいファイル名を指定して下さい"
                MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
                Exit Sub
            End If
            m_objExcel = New Excel.ApplicationClass
            ' Opens the file for both reading and writing, with its first worksheet as the current
            ' sheet.
            m_objExcelBook = m_objExcel.Workbooks.Open(strReadFileName)
            m_objExcelSheet = CType(m_objExcelBook.Worksheets.Item(1), Excel.Worksheet)
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "指定されたファイル：" & strReadFileName & " を開くのに失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub

    '=========================================================
    '== 指定されたシートをセットする  :  読み込み用
    '---------------------------------------------------------
    Public Sub gsub_setSheet(ByVal intSheetNo As Integer)
        Dim strMessage As String = ""
        Try
            ' Worksheet indexes are 1-based in Excel, so 1 is the leftmost sheet; an index out of
            ' range throws and closes the session.
            m_objExcelSheet = CType(m_objExcelBook.Worksheets.Item(intSheetNo), Excel.Worksheet)
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "指定されたシート番号：" & intSheetNo & " がありません" & vbCrLf & "正しいシート番号を指定して下さい"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub
    '---------------------------------------------------------
    Public Sub gsub_setSheet(ByVal strSheetName As String)
        Dim strMessage As String = ""
        Try
            ' Looks the sheet up by its tab name; an unknown name throws and closes the session.
            m_objExcelSheet = CType(m_objExcelBook.Worksheets.Item(strSheetName), Excel.Worksheet)
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "指定されたシート名：" & strSheetName & " がありません" & vbCrLf & "正しいシート名を指定して下さい"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub

    '=========================================================
    '== 指定されたファイルを指定シートで開く :  読み込み/書き込みの共用 ==
    '--引数　：　 strReadFileName 	:	指定された　読み込みエクセルファイル　を開く '
    '============================================================================='
    Public Sub New(ByVal strReadFileName As String, ByVal intSheetNo As Integer)
        Dim strMessage As String = ""
        Try
            If File.Exists(strReadFileName) = False Then
                strMessage = "指定されたファイル：" & strReadFileName & " がありません" & vbCrLf & "正しいファイル名を指定して下さい"
                MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
                Exit Sub
            End If
            m_objExcel = New Excel.ApplicationClass
            m_objExcelBook = m_objExcel.Workbooks.Open(strReadFileName)
            Try
                ' The sheet lookup has its own Try so a bad sheet number gives a sheet message
                ' rather than the file-open message; this branch always shows the fixed text and,
                ' after closing, the constructor returns normally.
                m_objExcelSheet = CType(m_objExcelBook.Worksheets.Item(intSheetNo), Excel.Worksheet)
            Catch ex As Exception
                strMessage = "指定されたシート番号：" & intSheetNo & " がありません" & vbCrLf & "正しいシート番号を指定して下さい"
                MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
                Call gsub_setClose()
            End Try
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "指定されたファイル：" & strReadFileName & " を開くのに失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub


    '=========================================================
    '== 指定されたファイルを指定シートで開く :  読み込み/書き込みの共用 ==
    '--引数　：　 strReadFileName 	:	指定された　読み込みエクセルファイル　を開く '
    '============================================================================='
    Public Sub New(ByVal strReadFileName As String, ByVal strSheetName As String)
        Dim strMessage As String = ""
        Try
            If File.Exists(strReadFileName) = False Then
                strMessage = "指定されたファイル：" & strReadFileName & " がありません" & vbCrLf & "正しいファイル名を指定して下さい"
                MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
                Exit Sub
            End If
            m_objExcel = New Excel.ApplicationClass
            m_objExcelBook = m_objExcel.Workbooks.Open(strReadFileName)
            Try
                ' Same split as the sheet-number constructor, but this branch honours
                ' m_blnErrorMessage.
                m_objExcelSheet = CType(m_objExcelBook.Worksheets.Item(strSheetName), Excel.Worksheet)
            Catch ex As Exception
                If (m_blnErrorMessage = True) Then
                    strMessage = "指定されたシート名：" & strSheetName & " がありません" & vbCrLf & "正しいシート名を指定して下さい"
                Else
                    strMessage = ex.Message
                End If
                MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
                Call gsub_setClose()
            End Try
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "指定されたファイル：" & strReadFileName & " を開くのに失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub

    '==================================================================
    '== エクセルファイルに新規シートを追加する :  書き込み  ==
    '--引数　：　 strAddSheetName 	:	追加するシート名 '
    '--引数　：　 blnTop 	:	先頭に追加する場合 True '
    '------------------------------------------------------------------'
    Public Sub gsub_addSheet(ByVal strAddSheetName As String, Optional ByVal blnTop As Boolean = False)
        Dim strMessage As String = ""
        Try
            ' With blnTop the new sheet is inserted before sheet 1 and becomes the leftmost;
            ' otherwise it goes directly after the current sheet.
            If blnTop = True Then
                m_objExcelBook.Worksheets.Add(m_objExcelBook.Worksheets.Item(1)).Name = strAddSheetName
            Else
                ' The empty first argument skips Before, so the current sheet is passed as After.
                m_objExcelBook.Worksheets.Add(, m_objExcelSheet).Name = strAddSheetName
            End If
            ' The new sheet is fetched again by name and becomes both the current sheet and
            ' Excel's active sheet, so later writes go to it; a name already in use makes the
            ' rename throw and closes the session.
            m_objExcelSheet = CType(m_objExcelBook.Worksheets.Item(strAddSheetName), Excel.Worksheet)
            m_objExcelSheet.Activate()
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "シートの追加に失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub

    '==================================================================
    '== エクセルファイルの指定シートをコピーし新規シートを作成する :  書き込み  ==
    '--引数　：　 strCopySheetName 	:	コピー対象シート名 '
    '--引数　：　 strPasteSheetName 	:	コピーにより作成するシート名 '
    '------------------------------------------------------------------'
    Public Sub gsub_cpySheet(ByVal strCopySheetName As String, ByVal strPasteSheetName As String, Optional ByVal blnTop As Boolean = False)
        Dim strMessage As String = ""
        Try
            ' The source sheet becomes the current sheet first, because the non-top branch places
            ' the copy directly after it.
            m_objExcelSheet = CType(m_objExcelBook.Worksheets.Item(strCopySheetName), Excel.Worksheet)
            If blnTop = True Then
                m_objExcelSheet.Copy(m_objExcelBook.Worksheets.Item(1))
            Else
                ' Copy(, sheet) fills only the After argument, so the copy lands right of its
                ' source.
                m_objExcelSheet.Copy(, m_objExcelSheet)
            End If
            ' Excel makes the copy the active sheet: it becomes the current sheet and takes the new
            ' name.
            m_objExcelSheet = CType(m_objExcelBook.ActiveSheet, Excel.Worksheet)
            m_objExcelSheet.Name = strPasteSheetName
            m_objExcelSheet.Activate()
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "シートのコピーに失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub

    '==================================================================
    '== エクセルファイルの中身から指定したシートを削除する　:　書き込み  ==
    '--引数　：　 strDeleteSheetName 	:	削除対象シート名 '
    '--引数　：　 strAfterSheetName 	:	処理後フォーカスを置くシート名 '
    '------------------------------------------------------------------'
    Public Sub gsub_delSheet(ByVal strDeleteSheetName As String, ByVal strAfterSheetName As String, Optional ByVal blnDisplayAlerts As Boolean = False)
        Dim strMessage As String = ""
        Try
            ' blnDisplayAlerts defaults to False, which suppresses Excel's delete confirmation so
            ' the call does not wait on a dialog.
            m_objExcel.DisplayAlerts = blnDisplayAlerts
            m_objExcelBook.Worksheets.Item(strDeleteSheetName).Delete()
            ' A sheet to focus afterwards is required because the deleted sheet may have been the
            ' current one; this sheet becomes the current and active sheet.
            m_objExcelSheet = CType(m_objExcelBook.Worksheets.Item(strAfterSheetName), Excel.Worksheet)
            m_objExcelSheet.Activate()
            ' Alerts are restored only on success; on failure the session is closed anyway.
            m_objExcel.DisplayAlerts = True
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "シートの削除に失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub

    '==================================================================
    '== エクセルファイルの指定したシートを移動する　:　書き込み  ==
    '--引数　：　 strMoveSheetName 	:	移動対象シート名 '
    '------------------------------------------------------------------'
    Public Sub gsub_movSheet(ByVal strMoveSheetName As String)
        Dim strMessage As String = ""
        Try
            ' The one-argument overloads move the sheet to the very front; none of the move
            ' overloads change the current sheet reference.
            m_objExcelBook.Worksheets.Item(strMoveSheetName).Move(before:=m_objExcelBook.Worksheets.Item(1))
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "シートの移動に失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub
    Public Sub gsub_movSheet(ByVal intMoveSheet As Integer)
        Dim strMessage As String = ""
        Try
            m_objExcelBook.Worksheets.Item(intMoveSheet).Move(before:=m_objExcelBook.Worksheets.Item(1))
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "シートの移動に失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub
    Public Sub gsub_movSheet(ByVal intMoveSheet As Integer, ByVal strBaseSheetName As String)
        Dim strMessage As String = ""
        Try
            ' The two-argument overloads place the moved sheet directly after the base sheet;
            ' integer arguments are 1-based positions as they stand before the move.
            m_objExcelBook.Worksheets.Item(intMoveSheet).Move(After:=m_objExcelBook.Worksheets.Item(strBaseSheetName))
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "シートの移動に失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub
    Public Sub gsub_movSheet(ByVal intMoveSheet As Integer, ByVal intBaseSheet As Integer)
        Dim strMessage As String = ""
        Try
            m_objExcelBook.Worksheets.Item(intMoveSheet).Move(After:=m_objExcelBook.Worksheets.Item(intBaseSheet))
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "シートの移動に失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub
    Public Sub gsub_movSheet(ByVal strMoveSheetName As String, ByVal intBaseSheet As Integer)
        Dim strMessage As String = ""
        Try
            m_objExcelBook.Worksheets.Item(strMoveSheetName).Move(After:=m_objExcelBook.Worksheets.Item(intBaseSheet))
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "シートの移動に失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub
    Public Sub gsub_movSheet(ByVal strMoveSheetName As String, ByVal strBaseSheetName As String)
        Dim strMessage As String = ""
        Try
            m_objExcelBook.Worksheets.Item(strMoveSheetName).Move(After:=m_objExcelBook.Worksheets.Item(strBaseSheetName))
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "シートの移動に失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub

    '==================================================================
    '== 読み込み/書き込みの共用 ==
    '==================================================================
    '--引数　：　 intRow 	: 書き込むCellの　Ｒｏｗ#'
    '--引数　：　 intCol 	: 書き込むCellの　Ｃｏｌumｎ#'
    '------------------------------------------------'
    Public Sub gsub_setValue(ByVal intRow As Integer, ByVal intCol As Integer, ByVal strValue As String, Optional ByVal blnBold As Boolean = False)
        Dim strMessage As String = ""
        Try
            ' Cells(row, column) is 1-based, so (1, 1) is cell A1.
            m_objExcelSheet.Cells(intRow, intCol).value = strValue
            ' Bold is always set, so passing False also clears bold left over from earlier
            ' formatting.
            m_objExcelSheet.Cells(intRow, intCol).Font.Bold = blnBold
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "Cell(" & intRow & ", " & intCol & ") への " & strValue & " のセットに失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub
#Region "セットDataTable"
    '==================================================================
    '== 読み込み/書き込みの共用 ==
    '==================================================================
    '--引数　：　 intRowTop 	: 書き込み開始位置となる 左上セルのＲｏｗ#'
    '--引数　：　 intColLeft 	: 書き込み開始位置となる 左上セルのＣｏｌ#'
    '--引数　：　 objDataTable 	: 書き込むデータＴａｂｌｅ'
    '--引数　：　 blnTitle 	: 項目名を出力する場合         'Ｔｒｕe' 指定 デフォルト  'True '
    '------------------------------------------------'
    Public Sub gsub_setDataTable(ByVal intRowTop As Integer, ByVal intColLeft As Integer, ByVal objDataTable As DataTable, Optional ByVal blnTitle As Boolean = True)
        '------------------------------------------------
        Dim intRowCount As Integer = objDataTable.Rows.Count
        ' Writes an optional bold header row of trimmed column names, then every data row in one
        ' bulk assignment from a 2D array, with intRowTop and intColLeft as the 1-based top-left
        ' corner.
        Dim intColCount As Integer
        Dim intRow As Integer
        Dim intCol As Integer = 1
        ' 1 when a header row is written, pushing the data one row down; 0 otherwise.
        Dim intOffset As Integer = 0
        Dim xlMyRngT As Excel.Range
        Dim xlMyRngB As Excel.Range
        Dim xlMyRngD As Excel.Range
        Dim strMessage As String = ""

        Try
            intColCount = objDataTable.Columns.Count
            '
            intRow = 1
            ' Header cells go in one at a time on the top row, column 1 of the table at
            ' intColLeft.
            If blnTitle = True Then
                For intCol = 1 To intColCount
                    m_objExcelSheet.Cells(intRow + intRowTop - 1, intCol + intColLeft - 1).value = objDataTable.Columns(intCol - 1).ColumnName.Trim
                    m_objExcelSheet.Cells(intRow + intRowTop - 1, intCol + intColLeft - 1).Font.Bold = True
                Next intCol
                intOffset = 1
            End If
            '
            Dim objValue(intRowCount - 1, intColCount - 1) As Object
            ' The array is 0-based and matches the table's shape, so its element (r, c) lands r
            ' rows and c columns from the top-left data cell.
            For intRow = 0 To intRowCount - 1
                For intCol = 0 To intColCount - 1
                    ' Each cell receives the value's ToString with spaces trimmed, so a DBNull
                    ' field becomes an empty string.
                    objValue(intRow, intCol) = objDataTable.Rows(intRow).Item(intCol).ToString.Trim
                Next intCol
                ' Stops filling the array once the row limit in m_intRowMax would be passed. With
                ' intRowTop = 1, the last row index copied is 65533. The remaining rows of
                ' objDataTable are dropped after a warning, and the range below covers only the
                ' rows copied.
                If intRow >= (m_intRowMax - 1) - intRowTop Then
                    strMessage = "出力データ行数が Excel が扱える行数の上限を上回りましたので" & vbCrLf & "残りの行を切り捨てます。"
                    MsgBox(strMessage, MsgBoxStyle.Exclamation, mcst_strProgramName)
                    intRowCount = intRow + 1
                    Exit For
                End If
            Next intRow
            '
            xlMyRngT = m_objExcelSheet.Cells(intRowTop + intOffset, intColLeft)
            ' Bottom-right corner of the data block; for example intRowTop = 2, intColLeft = 3, a
            ' header and 4 rows by 2 columns gives the header in row 2 and data from (3, 3) to (4
            ' + 2 + 1 - 1, 2 + 3 - 1) = (6, 4).
            xlMyRngB = m_objExcelSheet.Cells(intRowCount + intRowTop + intOffset - 1, intColCount + intColLeft - 1)
            xlMyRngD = m_objExcelSheet.Range(xlMyRngT, xlMyRngB)
            ' A single assignment of the whole array writes the block in one call instead of one
            ' call per cell.
            xlMyRngD.Value = objValue

        Catch ex As Exception

            If (m_blnErrorMessage = True) Then
                ' intRow and intCol here are the loop counters when the failure happened, 1-based
                ' in the header loop and 0-based in the data loop, not sheet coordinates.
                strMessage = "Cell(" & intRow & ", " & intCol & ") へのデータテーブルのセットに失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub

    '=========================================================
    '== 読み込み/書き込みの共用 ==
    '=========================================================
    '--引数　：　 objDataTable 	: 書き込むデータＴａｂｌｅ'
    '------------------------------------------------'
    Public Sub gsub_setDataTable(ByVal objDataTable As DataTable)
        ' Shorthand that writes the table with its header row starting at cell A1.
        Call gsub_setDataTable(1, 1, objDataTable, True)
    End Sub
#End Region

#Region "エクセルファイルを新規保存する"
    '=========================================================
    '== エクセルファイルを新規保存する :  書き込み ==
    '---------------------------------------------------------
    Public Function gfnc_blnSave(ByVal strFileName As String, Optional ByVal blnConfirm As Boolean = False) As Boolean
        Dim strMessage As String = ""
        ' Stays False when the name is empty or saving fails.
        gfnc_blnSave = False
        Try
            ' An empty name returns False without touching Excel; a Nothing name throws on Length
            ' and closes the session.
            If strFileName.Length > 0 Then
                ' blnConfirm defaults to False, so an existing file at that path is overwritten
                ' without Excel asking.
                m_objExcel.DisplayAlerts = blnConfirm
                ' Saved through the current sheet's SaveAs using the name as given; the session
                ' stays open afterwards.
                m_objExcelSheet.SaveAs(strFileName)
                m_objExcel.DisplayAlerts = True
                gfnc_blnSave = True
            End If
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "ファイルの保存に失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Function
#End Region

#Region "エクセルファイルを表示する"
    '=========================================================
    '== エクセルファイルを表示する :  読み込み/書き込み ==
    '---------------------------------------------------------
    Public Sub gsub_ShowFile()
        ' Only shows the Excel window; there is no error handling, so any exception, such as after
        ' the session was closed, reaches the caller.
        m_objExcel.Visible = True
    End Sub
#End Region

#Region "エクセルオブジェクトを解放する"
    '=========================================================
    '== エクセルオブジェクトを解放する :  読み込み/書き込み ==
    '---------------------------------------------------------
    Public Sub gsub_setClose()
        '-- Excel objExcelSheet オブジェクトの解放
        msub_setReleaseComObject(m_objExcelSheet)
        ' Released innermost first: sheet, then workbook, then application; each step checks for
        ' Nothing, so calling this again after a close does nothing.
        m_objExcelSheet = Nothing
        '-- Excel objExcelBook オブジェクトの解放
        If m_objExcelBook IsNot Nothing Then
            ' False closes without saving, so any changes not written by gfnc_blnSave are
            ' discarded.
            m_objExcelBook.Close(False)
            msub_setReleaseComObject(m_objExcelBook)
            m_objExcelBook = Nothing
        End If
        '-- Excel objExcel オブジェクトの解放
        If m_objExcel IsNot Nothing Then
            ' Quit ends the Excel instance before its COM reference is released.
            m_objExcel.Quit()
            msub_setReleaseComObject(m_objExcel)
            m_objExcel = Nothing
        End If
    End Sub

    '  オブジェクトを解法するための関数
    ' 　この関数は、値を返しませんが、実行時に自分で解法できない
    ' 　オブジェクトを無理やり解法します。
    ' 　Nothing クリアは、VB.NET のガーベジコレクションのため
    ' 　なんら実行時必要品ではないことと、解法時の例題ケースで
    ' 　残るものがあれば例として残しました
    '     
    Private Sub msub_setReleaseComObject(ByVal target As Object)
        ' Drops one runtime-callable-wrapper reference to a COM object, ignoring Nothing and
        ' swallowing any exception from the release.
        Try
            If target IsNot Nothing Then
                ' The target is passed ByVal, so the Finally block clears only this local copy;
                ' gsub_setClose sets its own fields to Nothing itself.
                Marshal.ReleaseComObject(target)
            End If
        Catch ex As Exception
        Finally
            ' 例題 : msub_setReleaseComObject(objobj) 実行後
            'ex　objobjがまだ解法できていない時

            target = Nothing
            ' 　では、自分がNothingをセットする
        End Try
    End Sub
#End Region

#Region "ワークブック内の不要シートを削除する"
    '=========================================================
    '== ワークブック内の不要シートを削除する :  書き込み ==
    '---------------------------------------------------------
    Public Sub gsub_delSheets(ByVal strKeyword As String)
        ' Deletes every sheet whose name contains strKeyword, case-insensitively, using a position
        ' counter that only moves past sheets that are kept.
        Dim objSheet As Excel.Worksheet
        Dim intSheet As Integer = 1
        Dim strMessage As String = ""
        Try
            ' Turns off Excel's delete confirmation so matching sheets go without a dialog. It is
            ' switched back on after the loop.
            m_objExcel.DisplayAlerts = False
            ' The current sheet reference is not updated here, so if the current sheet matched,
            ' select another with gsub_setSheet before writing.
            For Each objSheet In m_objExcelBook.Worksheets.Cast(Of Excel.Worksheet).ToList()
                ' The index only advances when a sheet is kept, because deleting sheet n shifts
                ' every later sheet down to n. The For Each runs over a list taken before the first
                ' delete, so it makes one pass per sheet, and the name tested is always read through
                ' intSheet. Matching is a case-insensitive substring test, so the keyword "tmp" also
                ' removes "Tmp1" and "OLDTMP".
                If InStr(m_objExcelBook.Worksheets.Item(intSheet).name, strKeyword, CompareMethod.Text) <> 0 Then
                    m_objExcelBook.Worksheets.Item(intSheet).Delete()
                Else
                    intSheet = intSheet + 1
                End If
            Next
            ' Alerts come back on only when the loop finishes; an exception closes the session
            ' instead.
            m_objExcel.DisplayAlerts = True
        Catch ex As Exception
            If (m_blnErrorMessage = True) Then
                strMessage = "シートの削除に失敗しました。"
            Else
                strMessage = ex.Message
            End If
            MsgBox(strMessage, MsgBoxStyle.Critical, mcst_strProgramName)
            Call gsub_setClose()
        End Try
    End Sub
#End Region

#Region "Excelファイル情報関連"
#Region "　シート名称の取得"

    ''' <summary>
    ''' Read-only view of the tab names, rebuilt from the workbook on every read.
    ''' </summary>
    Public ReadOnly Property SheetNames() As String()
        Get
            Return mfnc_strSheetNames()
        End Get
    End Property
    '=========================================================
    '== ワークブックのシート名配列を取得するメソッド ==
    '   戻り値 : シート名配列
    '------------------------------------------------'
    Private Function mfnc_strSheetNames() As String()

        Dim intCounter As Integer
        Dim objSheet As Excel.Worksheet = Nothing
        Dim strSheetNames() As String = Nothing
        ' Index 0 of the result is sheet 1, so the array keeps the workbook's left-to-right order;
        ' there is no Try, so exceptions reach the caller.
        For intCounter = 0 To m_objExcelBook.Worksheets.Count - 1
            ReDim Preserve strSheetNames(intCounter)
            objSheet = m_objExcelBook.Worksheets(intCounter + 1)
            ' Names are trimmed, so they can differ from the exact text that gsub_setSheet needs
            ' to look a sheet up.
            strSheetNames(intCounter) = objSheet.Name.Trim
        Next
        '
        mfnc_strSheetNames = strSheetNames
    End Function
#End Region
#Region "　パスで指定されたフォルダ内のxlsファイル名の取得"
    '=========================================================
    '== 指定フォルダのエクセルファイル名配列を取得するメソッド ==
    '--引数　：　 strPath 	: 情報を取得するファイル名保持フォルダパス '
    '   戻り値 : 該当ファイル配列
    '------------------------------------------------'
    Default Public ReadOnly Property FileNames(ByVal strPath As String) As String()
        Get
            ' Default property, so an instance indexed with a folder path returns the .xls file
            ' names in that folder.
            Return mfnc_strFileNames(strPath)
        End Get
    End Property
    Private Function mfnc_strFileNames(ByVal strPath As String) As String()
        Dim strFileName As String = ""
        Dim strFileNames() As String = Nothing
        Dim intCounter As Integer = 0

        ' Dir returns the first match for the pattern or an empty string when none remain; names
        ' come back without the folder path.
        strFileName = Dir(strPath & "\*.xls", FileAttribute.Normal)
        Do Until strFileName = ""
            ReDim Preserve strFileNames(intCounter)
            strFileNames(intCounter) = strFileName
            intCounter = intCounter + 1
            ' Dir with no arguments continues the most recent search, so any other Dir call made
            ' while this loop runs would change the results.
            strFileName = Dir()
        Loop
        ' Nothing, not an empty array, when no file matches.
        Return strFileNames
    End Function
#End Region
#Region "　パスで指定されたフォルダ内のxlsファイル名の取得_オブジェクト"
    '=========================================================
    '== 指定フォルダのエクセルファイル名オブジェクトを取得するメソッド ==
    '--引数　：　 strPath 	: 情報を取得するファイル名保持フォルダパス '
    '   戻り値 : 該当ファイル配列
    '------------------------------------------------'
    Public Function gfnc_objFileNames(ByVal strPath As String) As DataTable
        Dim intCounter As Integer
        Dim objDataTable As DataTable = Nothing
        Dim objDataRow As DataRow = Nothing
        Dim objDataColumn As DataColumn
        Dim strFileNames() As String
        strFileNames = mfnc_strFileNames(strPath)
        ' When the folder has no matching files the result is Nothing rather than an empty table.
        If Not strFileNames Is Nothing Then
            objDataTable = New DataTable()
            objDataColumn = New DataColumn("FileName", GetType(String))
            objDataTable.Columns.Add(objDataColumn)

            For intCounter = 0 To strFileNames.Length - 1
                objDataRow = objDataTable.NewRow()
                objDataRow.Item(0) = strFileNames(intCounter)
                objDataTable.Rows.Add(objDataRow)
            Next
        End If
        ' One row per file, in the order Dir returned them, under the single column FileName.
        gfnc_objFileNames = objDataTable
    End Function
#End Region
#End Region
End Class
