' STAND-IN: a plain stand-in for the Excel application, for machines without COM (compiled in
' only where the OS is not Windows). CreateObject("Excel.Application") makes it through its
' ProgId. It has only the members that the program calls: each sheet keeps its name and cell
' values, and formatting members only hold what they are given. When it is made visible, it
' prints its newest workbook to standard output: each sheet's name, then its rows, the cells
' separated by tabs.

<Runtime.InteropServices.ProgId("Excel.Application")> _
Public Class ExcelApplication
    ''' <summary>
    ''' The stand-in last created in this program, which GetObject hands back.
    ''' </summary>
    Friend Shared Running As ExcelApplication

    ''' <summary>
    ''' This value is fixed here, while Excel reports the version that is actually installed.
    ''' </summary>
    Public ReadOnly Property Version As String = "16.0"
    Public ReadOnly Property Workbooks As New ExcelWorkbooks
    Public ReadOnly Property ActiveWindow As New ExcelWindow
    Public Property DisplayAlerts As Boolean = True
    Public Property ReferenceStyle As Integer = 1       'xlA1
    Public Property ScreenUpdating As Boolean = True
    Public Property UserControl As Boolean = False
    Private m_blnVisible As Boolean = False

    Public Sub New()
        Running = Me
    End Sub

    Public Property Visible As Boolean
        Get
            Return m_blnVisible
        End Get
        Set(ByVal value As Boolean)
            m_blnVisible = value
            If value = True AndAlso Workbooks.Items.Count <> 0 Then
                ' Setting Visible to True writes the newest workbook to standard output in this
                ' stub, whereas Excel shows its window and prints nothing.
                Console.Write(Workbooks.Items(Workbooks.Items.Count - 1).ToString)
            End If
        End Set
    End Property

    Public Function InchesToPoints(ByVal Inches As Double) As Double
        Return Inches * 72
    End Function
End Class

Public Class ExcelWorkbooks
    Public ReadOnly Items As New List(Of ExcelWorkbook)

    Public Function Add() As ExcelWorkbook
        Dim objWBK As New ExcelWorkbook
        ' Each new workbook gets exactly one sheet here, while Excel gives it as many sheets as
        ' its SheetsInNewWorkbook setting says.
        objWBK.Worksheets.Add()
        Items.Add(objWBK)
        Return objWBK
    End Function
End Class

Public Class ExcelWorkbook
    Public ReadOnly Property Worksheets As New ExcelWorksheets

    ''' <summary>
    ''' Each sheet's name, then its rows, the cells separated by tabs.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder
        For Each objSheet As ExcelWorksheet In Worksheets.Items
            sb.AppendLine(objSheet.Name)
            For intRow As Integer = 1 To objSheet.MaxRow
                Dim tblCell(objSheet.MaxCol - 1) As String
                For intCol As Integer = 1 To objSheet.MaxCol
                    tblCell(intCol - 1) = String.Empty & CStr(objSheet.CellValue(intRow, intCol))
                Next
                sb.AppendLine(String.Join(ControlChars.Tab, tblCell))
            Next
        Next
        Return sb.ToString
    End Function
End Class

<Reflection.DefaultMember("Item")> _
Public Class ExcelWorksheets
    Public ReadOnly Items As New List(Of ExcelWorksheet)

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As ExcelWorksheet
        Get
            Return Items(Index - 1)
        End Get
    End Property

    Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing) As ExcelWorksheet
        Dim objSheet As New ExcelWorksheet(Me)
        objSheet.Name = "Sheet" & (Items.Count + 1).ToString
        ' A Before argument is ignored, so the sheet goes last. Excel puts the sheet ahead of
        ' Before, and with no argument ahead of the active sheet.
        If After IsNot Nothing Then
            Items.Insert(Items.IndexOf(CType(After, ExcelWorksheet)) + 1, objSheet)
        Else
            Items.Add(objSheet)
        End If
        Return objSheet
    End Function
End Class

Public Class ExcelWorksheet
    Private ReadOnly m_objParent As ExcelWorksheets
    Private ReadOnly m_dicValue As New Dictionary(Of String, Object)
    Public Property Name As String
    Public ReadOnly Property PageSetup As New ExcelPageSetup
    Friend MaxRow As Integer = 0
    Friend MaxCol As Integer = 0

    Friend Sub New(ByVal objParent As ExcelWorksheets)
        m_objParent = objParent
    End Sub

    Friend Property CellValue(ByVal intRow As Integer, ByVal intCol As Integer) As Object
        Get
            Dim objValue As Object = Nothing
            m_dicValue.TryGetValue(intRow & "," & intCol, objValue)
            Return objValue
        End Get
        Set(ByVal value As Object)
            m_dicValue(intRow & "," & intCol) = value
            MaxRow = Math.Max(MaxRow, intRow)
            MaxCol = Math.Max(MaxCol, intCol)
        End Set
    End Property

    Public Sub Activate()
    End Sub

    Public Sub Delete()
        ' Removes the sheet at once, whatever DisplayAlerts holds, whereas Excel asks the user to
        ' confirm while DisplayAlerts is True.
        m_objParent.Items.Remove(Me)
    End Sub

    ''' <summary>
    ''' One cell, or with no arguments the whole sheet.
    ''' </summary>
    Public Function Cells(Optional ByVal RowIndex As Integer = 0, Optional ByVal ColumnIndex As Integer = 0) As ExcelRange
        Return New ExcelRange(Me, RowIndex, ColumnIndex, RowIndex, ColumnIndex)
    End Function

    ''' <summary>
    ''' An address such as "$A$1", "A2" or "$A$1:$E$1", or the block between two cells.
    ''' </summary>
    Public Function Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As ExcelRange
        If TypeOf Cell1 Is ExcelRange Then
            Dim objFrom As ExcelRange = CType(Cell1, ExcelRange)
            Dim objTo As ExcelRange = CType(Cell2, ExcelRange)
            Return New ExcelRange(Me, objFrom.Row, objFrom.Column, objTo.Row, objTo.Column)
        End If
        Dim tblPart() As String = CStr(Cell1).Replace("$", "").Split(":"c)
        Dim objLast As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(tblPart(tblPart.Length - 1), "^([A-Z]*)(\d*)$")
        Dim objFirst As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(tblPart(0), "^([A-Z]*)(\d*)$")
        Return New ExcelRange(Me, CInt(Val(objFirst.Groups(2).Value)), FP_ColumnNo(objFirst.Groups(1).Value), _
                              CInt(Val(objLast.Groups(2).Value)), FP_ColumnNo(objLast.Groups(1).Value))
    End Function

    Public Function Columns(ByVal Index As Object) As ExcelRange
        Return Range(Index)
    End Function

    Public ReadOnly Property Rows As ExcelRange
        Get
            Return Cells()
        End Get
    End Property

    Private Shared Function FP_ColumnNo(ByVal strLetters As String) As Integer
        Dim intCol As Integer = 0
        For Each chrLetter As Char In strLetters
            intCol = intCol * 26 + (AscW(chrLetter) - AscW("A"c) + 1)
        Next
        Return intCol
    End Function
End Class

''' <summary>
''' A block of cells; row or column 0 stands for all rows or all columns.
''' </summary>
Public Class ExcelRange
    Inherits ExcelBordered
    Private ReadOnly m_objSheet As ExcelWorksheet
    Public ReadOnly Row As Integer
    Public ReadOnly Column As Integer
    Private ReadOnly m_intLastRow As Integer
    Private ReadOnly m_intLastCol As Integer
    Public ReadOnly Property Font As New ExcelFormat
    Public ReadOnly Property Interior As New ExcelFormat
    Public ReadOnly Property FormatConditions As New ExcelFormatConditions
    Public Property ColumnWidth As Object
    Public Property NumberFormatLocal As Object
    Public Property HorizontalAlignment As Object
    Public Property VerticalAlignment As Object
    Public Property WrapText As Object

    Friend Sub New(ByVal objSheet As ExcelWorksheet, ByVal intRow As Integer, ByVal intCol As Integer, ByVal intLastRow As Integer, ByVal intLastCol As Integer)
        m_objSheet = objSheet
        Row = intRow
        Column = intCol
        m_intLastRow = intLastRow
        m_intLastCol = intLastCol
    End Sub

    ''' <summary>
    ''' The first cell's value. A 2-D array sets the block from the first cell on.
    ''' </summary>
    Public Property Value As Object
        Get
            ' Only the first cell's value comes back here, whereas Excel returns a two-dimensional
            ' array for a range of several cells.
            Return m_objSheet.CellValue(Row, Column)
        End Get
        Set(ByVal value As Object)
            Dim tblValue As Array = TryCast(value, Array)
            If tblValue Is Nothing OrElse tblValue.Rank <> 2 Then
                ' A single value lands only in the first cell, whereas Excel writes it into every
                ' cell of the range.
                m_objSheet.CellValue(Row, Column) = value
                Exit Property
            End If
            For intRow As Integer = 0 To Math.Min(tblValue.GetUpperBound(0), m_intLastRow - Row)
                For intCol As Integer = 0 To Math.Min(tblValue.GetUpperBound(1), m_intLastCol - Column)
                    m_objSheet.CellValue(Row + intRow, Column + intCol) = tblValue.GetValue(intRow, intCol)
                Next
            Next
        End Set
    End Property

    ''' <summary>
    ''' AutoFilter, AutoFit and Select change nothing in this stub, unlike Excel, which toggles a
    ''' filter, resizes to the contents and selects the range.
    ''' </summary>
    Public Sub AutoFilter()
    End Sub

    Public Sub AutoFit()
    End Sub

    Public Sub [Select]()
    End Sub
End Class

''' <summary>
''' A range or format condition: each of its borders holds what it is given.
''' </summary>
Public MustInherit Class ExcelBordered
    Private ReadOnly m_dicBorders As New Dictionary(Of Integer, ExcelFormat)

    Public ReadOnly Property Borders(ByVal Index As Integer) As ExcelFormat
        Get
            If m_dicBorders.ContainsKey(Index) = False Then
                m_dicBorders(Index) = New ExcelFormat
            End If
            Return m_dicBorders(Index)
        End Get
    End Property
End Class

''' <summary>
''' A font, border or interior: it holds what it is given.
''' </summary>
Public Class ExcelFormat
    Public Property Name As Object
    Public Property FontStyle As Object
    Public Property Size As Object
    Public Property ColorIndex As Object
    Public Property LineStyle As Object
    Public Property Weight As Object
    Public Property Pattern As Object
    Public Property PatternColorIndex As Object
End Class

<Reflection.DefaultMember("Item")> _
Public Class ExcelFormatConditions
    Private ReadOnly m_lstItem As New List(Of ExcelFormatCondition)

    Public Sub Delete()
        m_lstItem.Clear()
    End Sub

    Public Function Add(ByVal Type As Integer, Optional ByVal Formula1 As Object = Nothing) As ExcelFormatCondition
        Dim objCondition As New ExcelFormatCondition With {.Type = Type, .Formula1 = Formula1}
        m_lstItem.Add(objCondition)
        Return objCondition
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Integer) As ExcelFormatCondition
        Get
            Return m_lstItem(Index - 1)
        End Get
    End Property
End Class

Public Class ExcelFormatCondition
    Inherits ExcelBordered
    Public Property Type As Integer
    Public Property Formula1 As Object
End Class

Public Class ExcelWindow
    Public Property FreezePanes As Boolean
End Class

Public Class ExcelPageSetup
    Public Property LeftHeader As Object
    Public Property CenterHeader As Object
    Public Property RightHeader As Object
    Public Property LeftFooter As Object
    Public Property CenterFooter As Object
    Public Property RightFooter As Object
    Public Property PrintTitleRows As Object
    Public Property PrintTitleColumns As Object
    Public Property PrintArea As Object
    Public Property LeftMargin As Object
    Public Property RightMargin As Object
    Public Property TopMargin As Object
    Public Property BottomMargin As Object
    Public Property HeaderMargin As Object
    Public Property FooterMargin As Object
    Public Property PrintHeadings As Object
    Public Property PrintGridlines As Object
    Public Property CenterHorizontally As Object
    Public Property CenterVertically As Object
    Public Property Orientation As Object
    Public Property Draft As Object
    Public Property PaperSize As Object
    Public Property FirstPageNumber As Object
    Public Property Zoom As Object
    Public Property FitToPagesWide As Object
    Public Property FitToPagesTall As Object
End Class
