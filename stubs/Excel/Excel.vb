' Stand-in for Microsoft Excel (the host program) and its automation library
' Microsoft.Office.Interop.Excel, with only the members SmartProjectImportExport calls. CreateObject finds
' it by its ProgId "excel.application". Workbooks are .xls files read and written by NPOI. Making the
' application visible shows its workbooks the only way a stand-in can: each is written to a file in the
' temp folder, rewritten after every change while it stays visible, and its path is printed.
Imports System.IO
Imports System.Runtime.InteropServices
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace Microsoft.Office.Interop.Excel

    Public Enum Constants
        xlCenter = -4108
        xlLeft = -4131
    End Enum

    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
    End Enum

    Public Enum XlBorderWeight
        xlHairline = 1
        xlThin = 2
        xlMedium = -4138
        xlThick = 4
    End Enum

    <ProgId("excel.application")>
    Public Class Application
        Friend ReadOnly Books As New List(Of Workbook)
        Friend Active As Workbook
        Private _Visible As Boolean
        Private ReadOnly Refresh As New Threading.Timer(AddressOf Show)

        ''' <summary>
        ''' Stored but never read here, so rendering is unaffected; in Excel, False stops the screen
        ''' from redrawing until it is set back to True.
        ''' </summary>
        Public Property ScreenUpdating As Boolean = True

        Public ReadOnly Property Workbooks As New Workbooks(Me)

        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Active
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return If(Active Is Nothing, Nothing, New Window(Active))
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                Return _Visible
            End Get
            Set(ByVal value As Boolean)
                _Visible = value
                If value Then Show(Nothing)
            End Set
        End Property

        ''' <summary>The range of the active sheet of the active workbook, as "A1" or from "A1" to "S9".</summary>
        Public Function Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Dim Area As CellRangeAddress = CellRangeAddress.ValueOf(CStr(Cell1))
            If Cell2 IsNot Nothing Then
                Dim Last As New CellReference(CStr(Cell2))
                Area = New CellRangeAddress(Area.FirstRow, Last.Row, Area.FirstColumn, Last.Col)
            End If
            Return New Range(Me, Active.Book.GetSheetAt(Active.Book.ActiveSheetIndex), Area)
        End Function

        ''' <summary>
        ''' Only forgets the workbooks and leaves any shown files on disk; Excel itself closes the
        ''' application and prompts about unsaved workbooks unless alerts are off.
        ''' </summary>
        Public Sub Quit()
            SyncLock Me
                Books.Clear()
                Active = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Does nothing in this stub; Excel closes the DDE channel it is given.
        ''' </summary>
        Public Sub DDETerminate(ByVal Channel As Object)
        End Sub

        ''' <summary>Runs a change of a workbook and, while the application is visible, rewrites its files soon after.</summary>
        Friend Sub Change(ByVal Work As Action)
            SyncLock Me
                Work()
            End SyncLock
            If _Visible Then Refresh.Change(300, Threading.Timeout.Infinite)
        End Sub

        Private Sub Show(ByVal State As Object)
            SyncLock Me
                For Each Book As Workbook In Books
                    Dim First As Boolean = Book.ShownAt Is Nothing
                    If First Then Book.ShownAt = Path.Combine(Path.GetTempPath(), "Excel-" & Process.GetCurrentProcess().Id & "-" & Book.Number & ".xls")
                    Using Output As New FileStream(Book.ShownAt, FileMode.Create)
                        Book.Book.Write(Output)
                    End Using
                    If First Then System.Console.WriteLine("Excel shows the workbook " & Book.ShownAt)
                Next
            End SyncLock
        End Sub
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Workbooks
        Private ReadOnly App As Application
        Private Shared Count As Integer

        Friend Sub New(ByVal App As Application)
            Me.App = App
        End Sub

        ''' <summary>
        ''' Reads only the binary .xls format through HSSF, so an .xlsx or .csv file fails here,
        ''' where Excel opens them.
        ''' </summary>
        Public Function Open(ByVal Filename As String) As Workbook
            Using Input As New FileStream(Filename, FileMode.Open, FileAccess.Read)
                Return Opened(New HSSFWorkbook(Input))
            End Using
        End Function

        Public Function Add() As Workbook
            Dim Book As New HSSFWorkbook()
            Book.CreateSheet("Sheet1")
            Return Opened(Book)
        End Function

        Private Function Opened(ByVal Book As HSSFWorkbook) As Workbook
            Count += 1
            Dim Result As New Workbook(App, Book, Count)
            App.Change(Sub()
                           App.Books.Add(Result)
                           App.Active = Result
                       End Sub)
            Return Result
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly App As Application
        Friend ReadOnly Book As HSSFWorkbook
        Friend ReadOnly Number As Integer
        Friend ShownAt As String

        Friend Sub New(ByVal App As Application, ByVal Book As HSSFWorkbook, ByVal Number As Integer)
            Me.App = App
            Me.Book = Book
            Me.Number = Number
        End Sub

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(App, Me)
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(App, Me)
            End Get
        End Property

        ''' <summary>
        ''' Drops the workbook without saving or asking; Excel prompts to save changes unless alerts
        ''' are off.
        ''' </summary>
        Public Sub Close()
            App.Change(Sub()
                           App.Books.Remove(Me)
                           If App.Active Is Me Then App.Active = App.Books.LastOrDefault()
                       End Sub)
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly App As Application
        Private ReadOnly Owner As Workbook

        Friend Sub New(ByVal App As Application, ByVal Owner As Workbook)
            Me.App = App
            Me.Owner = Owner
        End Sub

        ''' <summary>The sheet at a 1-based position.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
            Get
                ' Takes only a number, so a sheet name such as "Sheet1" fails in CInt here, where
                ' Excel also accepts names.
                Return New Worksheet(App, Owner, Owner.Book.GetSheetAt(CInt(Index) - 1))
            End Get
        End Property

        ''' <summary>Adds a sheet before the active one and makes it active.</summary>
        Public Function Add() As Worksheet
            Dim Sheet As ISheet = Nothing
            App.Change(Sub()
                           Dim At As Integer = Owner.Book.ActiveSheetIndex
                           Sheet = Owner.Book.CreateSheet("Sheet" & (Owner.Book.NumberOfSheets + 1))
                           Owner.Book.SetSheetOrder(Sheet.SheetName, At)
                           Owner.Book.SetActiveSheet(At)
                           Owner.Book.SetSelectedTab(At)
                       End Sub)
            Return New Worksheet(App, Owner, Sheet)
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly App As Application
        Private ReadOnly Owner As Workbook
        Private ReadOnly Sheet As ISheet

        Friend Sub New(ByVal App As Application, ByVal Owner As Workbook, ByVal Sheet As ISheet)
            Me.App = App
            Me.Owner = Owner
            Me.Sheet = Sheet
        End Sub

        Public Property Name As String
            Get
                Return Sheet.SheetName
            End Get
            Set(ByVal value As String)
                App.Change(Sub() Owner.Book.SetSheetName(Owner.Book.GetSheetIndex(Sheet), value))
            End Set
        End Property

        Public Sub Activate()
            App.Change(Sub()
                           Owner.Book.SetActiveSheet(Owner.Book.GetSheetIndex(Sheet))
                           App.Active = Owner
                       End Sub)
        End Sub
    End Class

    Public Class Windows
        Private ReadOnly App As Application

        Friend Sub New(ByVal App As Application)
            Me.App = App
        End Sub

        ''' <summary>One window a open workbook.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return App.Books.Count
            End Get
        End Property
    End Class

    Public Class Window
        Private ReadOnly Book As Workbook

        Friend Sub New(ByVal Book As Workbook)
            Me.Book = Book
        End Sub

        ''' <summary>
        ''' Stored but ignored here; in Excel, False hides the window.
        ''' </summary>
        Public Property Visible As Boolean = True

        Public Sub Close()
            Book.Close()
        End Sub
    End Class

    Public Class Range
        Private ReadOnly App As Application
        Private ReadOnly Sheet As ISheet
        Private ReadOnly Area As CellRangeAddress

        Friend Sub New(ByVal App As Application, ByVal Sheet As ISheet, ByVal Area As CellRangeAddress)
            Me.App = App
            Me.Sheet = Sheet
            Me.Area = Area
        End Sub

        Private Function Cell(ByVal Row As Integer, ByVal Column As Integer) As ICell
            Return CellUtil.GetCell(CellUtil.GetRow(Row, Sheet), Column)
        End Function

        Private Sub EachCell(ByVal Work As Action(Of ICell), Optional ByVal Rows As Integer = -1, Optional ByVal Columns As Integer = -1)
            App.Change(Sub()
                           For Row As Integer = If(Rows < 0, Area.FirstRow, Rows) To If(Rows < 0, Area.LastRow, Rows)
                               For Column As Integer = If(Columns < 0, Area.FirstColumn, Columns) To If(Columns < 0, Area.LastColumn, Columns)
                                   Work(Cell(Row, Column))
                               Next
                           Next
                       End Sub)
        End Sub

        ''' <summary>The text of the first cell ("" when blank); set, the value of every cell.</summary>
        Public Property FormulaR1C1 As Object
            Get
                SyncLock App
                    Dim Row As IRow = Sheet.GetRow(Area.FirstRow)
                    Dim First As ICell = If(Row Is Nothing, Nothing, Row.GetCell(Area.FirstColumn))
                    If First Is Nothing Then Return ""
                    Select Case First.CellType
                        Case CellType.Numeric
                            ' Reads only the range's first cell, where Excel gives an array for a
                            ' multi-cell range. A formula comes back in A1 notation from NPOI, not
                            ' the R1C1 notation Excel returns.
                            If DateUtil.IsCellDateFormatted(First) Then Return First.DateCellValue.ToString("d")
                            Return First.NumericCellValue.ToString()
                        Case CellType.Boolean
                            Return First.BooleanCellValue.ToString()
                        Case CellType.Formula
                            Return "=" & First.CellFormula
                        Case Else
                            Return First.StringCellValue
                    End Select
                End SyncLock
            End Get
            Set(ByVal value As Object)
                EachCell(Sub(Target)
                             If value Is Nothing OrElse TypeOf value Is String AndAlso CStr(value) = "" Then
                                 Target.SetCellType(CellType.Blank)
                             ElseIf TypeOf value Is Date Then
                                 Target.SetCellValue(CDate(value))
                                 CellUtil.SetCellStyleProperty(Target, Sheet.Workbook, CellUtil.DATA_FORMAT, HSSFDataFormat.GetBuiltinFormat("m/d/yy"))
                             ElseIf TypeOf value Is String Then
                                 ' Text is stored as a text cell as given, where Excel parses it:
                                 ' "12" becomes a number and "=A1" becomes a formula.
                                 Target.SetCellValue(CStr(value))
                             ElseIf TypeOf value Is Boolean Then
                                 Target.SetCellValue(CBool(value))
                             Else
                                 Target.SetCellValue(CDbl(value))
                             End If
                         End Sub)
            End Set
        End Property

        ''' <summary>
        ''' Does nothing in this stub; Excel makes the range the current selection.
        ''' </summary>
        Public Sub [Select]()
        End Sub

        Public Sub Merge()
            If Area.NumberOfCells > 1 Then App.Change(Sub() Sheet.AddMergedRegion(Area))
        End Sub

        Public WriteOnly Property HorizontalAlignment As Object
            Set(ByVal value As Object)
                ' Only xlCenter and xlLeft are recognised; every other value, including xlGeneral
                ' and xlJustify, becomes right-aligned here.
                Dim Align As Short = If(CInt(value) = Constants.xlCenter, NPOI.SS.UserModel.HorizontalAlignment.Center, If(CInt(value) = Constants.xlLeft, NPOI.SS.UserModel.HorizontalAlignment.Left, NPOI.SS.UserModel.HorizontalAlignment.Right))
                EachCell(Sub(Target) CellUtil.SetCellStyleProperty(Target, Sheet.Workbook, CellUtil.ALIGNMENT, Align))
            End Set
        End Property

        Public WriteOnly Property VerticalAlignment As Object
            Set(ByVal value As Object)
                ' Anything but xlCenter becomes bottom-aligned, so xlTop, which Excel honours, is
                ' lost here.
                Dim Align As Short = If(CInt(value) = Constants.xlCenter, NPOI.SS.UserModel.VerticalAlignment.Center, NPOI.SS.UserModel.VerticalAlignment.Bottom)
                EachCell(Sub(Target) CellUtil.SetCellStyleProperty(Target, Sheet.Workbook, CellUtil.VERTICAL_ALIGNMENT, Align))
            End Set
        End Property

        Public WriteOnly Property ColumnWidth As Object
            Set(ByVal value As Object)
                App.Change(Sub()
                               For Column As Integer = Area.FirstColumn To Area.LastColumn
                                   Sheet.SetColumnWidth(Column, CInt(CDbl(value) * 256))
                               Next
                           End Sub)
            End Set
        End Property

        Public ReadOnly Property Borders(ByVal Index As XlBordersIndex) As Border
            Get
                Return New Border(Me, Index)
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        ''' <summary>Draws one edge of the range: the cells along it get that border.</summary>
        Friend Sub Edge(ByVal Index As XlBordersIndex, ByVal Weight As XlBorderWeight)
            Dim Style As Short = If(Weight = XlBorderWeight.xlMedium, BorderStyle.Medium, If(Weight = XlBorderWeight.xlThick, BorderStyle.Thick, If(Weight = XlBorderWeight.xlHairline, BorderStyle.Hair, BorderStyle.Thin)))
            Select Case Index
                Case XlBordersIndex.xlEdgeLeft
                    EachCell(Sub(Target) CellUtil.SetCellStyleProperty(Target, Sheet.Workbook, CellUtil.BORDER_LEFT, Style), Columns:=Area.FirstColumn)
                Case XlBordersIndex.xlEdgeRight
                    EachCell(Sub(Target) CellUtil.SetCellStyleProperty(Target, Sheet.Workbook, CellUtil.BORDER_RIGHT, Style), Columns:=Area.LastColumn)
                Case XlBordersIndex.xlEdgeTop
                    EachCell(Sub(Target) CellUtil.SetCellStyleProperty(Target, Sheet.Workbook, CellUtil.BORDER_TOP, Style), Rows:=Area.FirstRow)
                Case XlBordersIndex.xlEdgeBottom
                    EachCell(Sub(Target) CellUtil.SetCellStyleProperty(Target, Sheet.Workbook, CellUtil.BORDER_BOTTOM, Style), Rows:=Area.LastRow)
            End Select
        End Sub

        Friend Sub FontSize(ByVal Size As Double)
            EachCell(Sub(Target)
                         Dim Book As IWorkbook = Sheet.Workbook
                         Dim Used As IFont = Book.GetFontAt(Target.CellStyle.FontIndex)
                         Dim Sized As IFont = Book.FindFont(Used.Boldweight, Used.Color, CShort(Size * 20), Used.FontName, Used.IsItalic, Used.IsStrikeout, Used.TypeOffset, Used.Underline)
                         If Sized Is Nothing Then
                             Sized = Book.CreateFont()
                             Sized.FontName = Used.FontName
                             Sized.FontHeight = Size * 20
                         End If
                         CellUtil.SetCellStyleProperty(Target, Book, CellUtil.FONT, Sized.Index)
                     End Sub)
        End Sub
    End Class

    Public Class Border
        Private ReadOnly Owner As Range
        Private ReadOnly Index As XlBordersIndex

        Friend Sub New(ByVal Owner As Range, ByVal Index As XlBordersIndex)
            Me.Owner = Owner
            Me.Index = Index
        End Sub

        Public WriteOnly Property Weight As Object
            Set(ByVal value As Object)
                Owner.Edge(Index, CType(value, XlBorderWeight))
            End Set
        End Property
    End Class

    Public Class Font
        Private ReadOnly Owner As Range

        Friend Sub New(ByVal Owner As Range)
            Me.Owner = Owner
        End Sub

        Public WriteOnly Property Size As Object
            Set(ByVal value As Object)
                Owner.FontSize(CDbl(value))
            End Set
        End Property
    End Class

End Namespace
