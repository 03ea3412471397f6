' Stand-in for the Excel interop assembly (Microsoft.Office.Interop.Excel): the RTD server
' interfaces, and an application, workbooks and sheets kept in memory. Only the members that
' TorneTor and the Excel stand-in program use are here.
Imports System.Collections.Generic
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Public Interface IRTDUpdateEvent
        Sub UpdateNotify()
    End Interface

    Public Interface IRtdServer
        Function ServerStart(ByVal CallbackObject As IRTDUpdateEvent) As Integer
        Function ConnectData(ByVal TopicID As Integer, ByRef Strings As System.Array, ByRef GetNewValues As Boolean) As Object
        Function RefreshData(ByRef TopicCount As Integer) As System.Array
        Sub DisconnectData(ByVal TopicID As Integer)
        Function Heartbeat() As Integer
        Sub ServerTerminate()
    End Interface

    Public Class Application
        Public ReadOnly Name As String = "Microsoft Excel"
        Public ReadOnly CommandBars As New CommandBars
        Public ReadOnly Workbooks As Workbooks
        Public Visible As Boolean = False

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property ActiveWorkbook() As Workbook
            Get
                Return Workbooks.Active
            End Get
        End Property
    End Class

    Public Class Workbooks
        Private ReadOnly app As Application
        Friend Active As Workbook

        Friend Sub New(ByVal app As Application)
            Me.app = app
        End Sub

        ''' <summary>
        ''' A new workbook holding "Sheet1"; it becomes the active one.
        ''' </summary>
        Public Function Add() As Workbook
            Active = New Workbook(app)
            Return Active
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Worksheets As Sheets
        Public ActiveSheet As Worksheet

        Friend Sub New(ByVal app As Application)
            Worksheets = New Sheets(Me, app)
            ActiveSheet = Worksheets.Add()
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly book As Workbook
        Private ReadOnly app As Application
        Private ReadOnly list As New List(Of Worksheet)
        Private made As Integer = 0

        Friend Sub New(ByVal book As Workbook, ByVal app As Application)
            Me.book = book
            Me.app = app
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return list.Count
            End Get
        End Property

        ''' <summary>
        ''' By 1-based position or by name; a name that no sheet has throws, as Excel does.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then
                    For Each sheet As Worksheet In list
                        If String.Compare(sheet.Name, CStr(Index), True) = 0 Then Return sheet
                    Next
                    Throw New ArgumentException("No sheet named " & CStr(Index))
                End If
                Return list(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>
        ''' A new sheet before Before, after After, or else before the active sheet.
        ''' </summary>
        Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing) As Worksheet
            made += 1
            Dim sheet As New Worksheet(book, app, "Sheet" & made)
            If After IsNot Nothing Then
                list.Insert(list.IndexOf(CType(After, Worksheet)) + 1, sheet)
            ElseIf Before IsNot Nothing Then
                list.Insert(list.IndexOf(CType(Before, Worksheet)), sheet)
            Else
                list.Insert(Math.Max(0, list.IndexOf(book.ActiveSheet)), sheet)
            End If
            book.ActiveSheet = sheet
            Return sheet
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly book As Workbook
        Public ReadOnly Application As Application
        Public Name As String
        Public ReadOnly Cells As New Range

        Friend Sub New(ByVal book As Workbook, ByVal app As Application, ByVal name As String)
            Me.book = book
            Application = app
            Me.Name = name
        End Sub

        Public ReadOnly Property UsedRange() As Range
            Get
                Return Cells
            End Get
        End Property

        Public Sub Activate()
            book.ActiveSheet = Me
        End Sub
    End Class

    ''' <summary>
    ''' All the cells of a sheet that hold a value, by row and column.
    ''' </summary>
    Public Class Range
        Implements IEnumerable

        Private ReadOnly values As New SortedDictionary(Of Tuple(Of Integer, Integer), Object)

        Default Public Property Item(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Object
            Get
                Dim value As Object = Nothing
                values.TryGetValue(Tuple.Create(RowIndex, ColumnIndex), value)
                Return value
            End Get
            Set(ByVal value As Object)
                If value Is Nothing Then
                    values.Remove(Tuple.Create(RowIndex, ColumnIndex))
                Else
                    values(Tuple.Create(RowIndex, ColumnIndex)) = value
                End If
            End Set
        End Property

        Public Sub Clear()
            values.Clear()
        End Sub

        ''' <summary>
        ''' Each filled cell as a pair of (row, column) and value, row by row.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return values.GetEnumerator()
        End Function
    End Class

End Namespace
