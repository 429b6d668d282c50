' Stand-in for Microsoft Excel as the add-on reaches it through CreateObject("Excel.Application"):
' it keeps the cells written and saves the workbook as a real .xls file (through NPOI) where the
' add-on saves it.
Imports System.IO
Imports System.Runtime.InteropServices
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Namespace Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Public Property DisplayFullScreen As Boolean
        Public ReadOnly Property Workbooks As New Workbooks
        ''' <summary>
        ''' Does nothing, while Excel's Quit ends the application.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        ''' <summary>
        ''' Template is ignored: the workbook always starts with one empty sheet, unlike Excel,
        ''' which builds it from the template.
        ''' </summary>
        Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            Return New Workbook()
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly mBook As New HSSFWorkbook()
        Private ReadOnly mSheets As Sheets

        Friend Sub New()
            mSheets = New Sheets(mBook)
            mSheets.Add()
        End Sub

        ''' <summary>Worksheets(i) is the i-th sheet (1-based); Worksheets alone is the collection.</summary>
        Public ReadOnly Property Worksheets(Optional ByVal Index As Object = Nothing) As Object
            Get
                If Index Is Nothing Then Return mSheets
                Return mSheets.Item(Index)
            End Get
        End Property

        Public Sub SaveAs(ByVal Filename As Object)
            Using f As New FileStream(CStr(Filename), FileMode.Create, FileAccess.Write)
                mBook.Write(f)
            End Using
        End Sub

        ''' <summary>
        ''' Saves and closes nothing, even with SaveChanges True, unlike Excel.
        ''' </summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly mBook As HSSFWorkbook
        Private ReadOnly mList As New List(Of Worksheet)
        Friend Sub New(ByVal book As HSSFWorkbook)
            mBook = book
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Object) As Worksheet
            ' An unknown sheet name gives Nothing here; Excel raises an error.
            If TypeOf Index Is String Then Return mList.Find(Function(s) s.Name = CStr(Index))
            Return mList(CInt(Index) - 1)
        End Function
        Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing) As Worksheet
            Dim ws As New Worksheet(mBook.CreateSheet("Hoja" & (mList.Count + 1)))
            Dim at = If(After IsNot Nothing, mList.IndexOf(CType(After, Worksheet)) + 1, If(Before IsNot Nothing, mList.IndexOf(CType(Before, Worksheet)), mList.Count))
            mList.Insert(at, ws)
            mBook.SetSheetOrder(ws.Name, at)
            Return ws
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly mSheet As ISheet
        Friend Sub New(ByVal sheet As ISheet)
            mSheet = sheet
        End Sub
        Public Property Name As String
            Get
                Return mSheet.SheetName
            End Get
            Set(ByVal value As String)
                mSheet.Workbook.SetSheetName(mSheet.Workbook.GetSheetIndex(mSheet), value)
            End Set
        End Property
        Public Sub Activate()
            mSheet.Workbook.SetActiveSheet(mSheet.Workbook.GetSheetIndex(mSheet))
        End Sub
        ''' <summary>Cells(row, column) is one cell (1-based); Cells alone is the whole sheet.</summary>
        Public Property Cells(Optional ByVal RowIndex As Object = Nothing, Optional ByVal ColumnIndex As Object = Nothing) As Object
            Get
                If RowIndex Is Nothing Then Return New Range(mSheet, -1, -1)
                Return New Range(mSheet, CInt(RowIndex) - 1, CInt(ColumnIndex) - 1)
            End Get
            Set(ByVal value As Object)
                Dim r As New Range(mSheet, CInt(RowIndex) - 1, CInt(ColumnIndex) - 1)
                r.Value = value
            End Set
        End Property
    End Class

    Public Class Interior
        Public Property ColorIndex As Object
        Public Property Pattern As Object
    End Class

    Public Class Font
        Public Property ColorIndex As Object
    End Class

    ''' <summary>One cell, or the whole sheet where row and column are -1.</summary>
    Public Class Range
        Private ReadOnly mSheet As ISheet
        Private ReadOnly mRow, mCol As Integer
        Friend Sub New(ByVal sheet As ISheet, ByVal row As Integer, ByVal col As Integer)
            mSheet = sheet
            mRow = row
            mCol = col
        End Sub
        ''' <summary>
        ''' These formats stay on this Range object, which Cells makes anew on each call, and never
        ''' reach the file; Excel applies them to the cells.
        ''' </summary>
        Public ReadOnly Property Interior As New Interior
        Public ReadOnly Property Font As New Font
        Public Property HorizontalAlignment As Object
        Public Property NumberFormat As Object
        Public ReadOnly Property EntireColumn As Range
            Get
                Return Me
            End Get
        End Property
        Public Sub AutoFit()
            If mRow >= 0 Then
                mSheet.AutoSizeColumn(mCol)
                Return
            End If
            Dim last As Integer = -1
            For r = mSheet.FirstRowNum To mSheet.LastRowNum
                Dim row = mSheet.GetRow(r)
                If row IsNot Nothing Then last = Math.Max(last, row.LastCellNum - 1)
            Next
            For c = 0 To last
                mSheet.AutoSizeColumn(c)
            Next
        End Sub
        Private Function Cell() As ICell
            Dim row = If(mSheet.GetRow(mRow), mSheet.CreateRow(mRow))
            Return If(row.GetCell(mCol), row.CreateCell(mCol))
        End Function
        Public Property Value As Object
            Get
                Dim c = Cell()
                If c.CellType = CellType.Numeric Then Return c.NumericCellValue
                Return c.StringCellValue
            End Get
            Set(ByVal v As Object)
                Dim c = Cell()
                If v Is Nothing Then
                    c.SetCellValue(CStr(Nothing))
                ElseIf TypeOf v Is Date Then
                    ' Dates and Booleans are written as text, where Excel keeps a date serial
                    ' number and a logical value.
                    c.SetCellValue(CDate(v).ToString("dd/MM/yyyy"))
                ElseIf TypeOf v Is String OrElse TypeOf v Is Char OrElse TypeOf v Is Boolean Then
                    c.SetCellValue(CStr(v))
                Else
                    c.SetCellValue(Convert.ToDouble(v))
                End If
            End Set
        End Property
    End Class

End Namespace
