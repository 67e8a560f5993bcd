' Stand-in for Microsoft.Office.Interop.Excel: there is no Excel or COM on this machine. It holds only
' the members that ControllerManager.GetExcelData uses and reads the first sheet of a real .xlsx file
' with ExcelDataReader, giving values as Excel does: numbers as Double, a one-cell range's Value the
' value itself, a larger range's Value a 1-based Object(,).
Imports System.IO
Imports ExcelDataReader

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' The Type argument is ignored, so every kind of special cell asked for gives the last used
    ''' cell.
    ''' </summary>
    Public Enum XlCellType
        xlCellTypeLastCell = 11
    End Enum

    Public Class Application
        Public Property DisplayAlerts As Boolean = True
        Public ReadOnly Property Workbooks As New Workbooks
        Public ReadOnly Property WorksheetFunction As New WorksheetFunction

        ''' <summary>
        ''' Does nothing here. Excel's Quit ends the Excel application.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        ''' <summary>
        ''' ActiveSheet here is always the file's first sheet, read in full at Open. Excel opens on
        ''' the sheet that was active when the file was saved.
        ''' </summary>
        Public Function Open(Filename As String) As Workbook
            Return New Workbook(Filename)
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Property ActiveSheet As Worksheet

        Friend Sub New(Filename As String)
            Dim Cells As New Dictionary(Of Tuple(Of Integer, Integer), Object)
            Dim LastRow, LastColumn As Integer
            Using Stream As FileStream = File.Open(Filename, FileMode.Open, FileAccess.Read)
                Using Reader As IExcelDataReader = ExcelReaderFactory.CreateReader(Stream)
                    Dim Row As Integer = 0
                    While Reader.Read()
                        Row += 1
                        For Column As Integer = 1 To Reader.FieldCount
                            Dim Value As Object = Reader.GetValue(Column - 1)
                            If Value Is Nothing OrElse Value.Equals(String.Empty) Then Continue For
                            Cells(Tuple.Create(Row, Column)) = Value
                            LastRow = Math.Max(LastRow, Row)
                            LastColumn = Math.Max(LastColumn, Column)
                        Next
                    End While
                End Using
            End Using
            ActiveSheet = New Worksheet(New Sheet With {.Cells = Cells, .LastRow = LastRow, .LastColumn = LastColumn})
        End Sub

        ''' <summary>
        ''' The SaveChanges argument is ignored and nothing is closed. In Excel this closes the
        ''' workbook.
        ''' </summary>
        Public Sub Close(SaveChanges As Object)
        End Sub
    End Class

    Friend Class Sheet
        Public Cells As Dictionary(Of Tuple(Of Integer, Integer), Object)
        Public LastRow, LastColumn As Integer

        Public Function Value(Row As Integer, Column As Integer) As Object
            Dim Found As Object = Nothing
            Cells.TryGetValue(Tuple.Create(Row, Column), Found)
            Return Found
        End Function
    End Class

    Public Class Worksheet
        Public ReadOnly Property Cells As Range

        Friend Sub New(Sheet As Sheet)
            Cells = New Range(Sheet, 1, 1, Integer.MaxValue, Integer.MaxValue)
        End Sub
    End Class

    Public Class Range
        Friend ReadOnly Sheet As Sheet
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Private ReadOnly Rows, Columns As Integer

        Friend Sub New(Sheet As Sheet, Row As Integer, Column As Integer, Rows As Integer, Columns As Integer)
            Me.Sheet = Sheet
            Me.Row = Row
            Me.Column = Column
            Me.Rows = Rows
            Me.Columns = Columns
        End Sub

        Default Public ReadOnly Property Cells(RowIndex As Integer, ColumnIndex As Integer) As Range
            Get
                Return New Range(Sheet, Row + RowIndex - 1, Column + ColumnIndex - 1, 1, 1)
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                If Rows = 1 And Columns = 1 Then Return Sheet.Value(Row, Column)
                Dim Values(,) As Object = CType(Array.CreateInstance(GetType(Object), {Rows, Columns}, {1, 1}), Object(,))
                For R As Integer = 1 To Rows
                    For C As Integer = 1 To Columns
                        Values(R, C) = Sheet.Value(Row + R - 1, Column + C - 1)
                    Next
                Next
                Return Values
            End Get
        End Property

        Public Function SpecialCells(Type As XlCellType) As Range
            Return New Range(Sheet, Math.Max(Sheet.LastRow, 1), Math.Max(Sheet.LastColumn, 1), 1, 1)
        End Function

        Public Function Resize(RowSize As Integer, ColumnSize As Integer) As Range
            Return New Range(Sheet, Row, Column, RowSize, ColumnSize)
        End Function

        Friend Function Count() As Integer
            Return Sheet.Cells.Keys.Where(Function(Key) Key.Item1 >= Row AndAlso Key.Item1 - Row < Rows AndAlso
                                              Key.Item2 >= Column AndAlso Key.Item2 - Column < Columns).Count()
        End Function
    End Class

    Public Class WorksheetFunction
        Public Function CountA(Range As Range) As Double
            Return Range.Count()
        End Function
    End Class

End Namespace

Namespace Global.Runtime.InteropServices

    ''' <summary>
    ''' Stands in for COM's release of this stand-in's own objects, which hold no COM reference;
    ''' anything else goes to the framework's Marshal.
    ''' </summary>
    Public Module Marshal
        Public Function ReleaseComObject(o As Object) As Integer
            If TypeOf o Is Microsoft.Office.Interop.Excel.Range Then Return 0
            Return System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
        End Function
    End Module

End Namespace
