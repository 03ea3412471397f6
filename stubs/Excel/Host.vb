' Stand-in for Excel, the host program, which cannot be had here. It does Excel's part for TorneTor
' and no more: it loads the add-in as Office does, routes toolbar clicks and picks, serves =RTD
' formulas through the RTD servers and runs macro calls on TorneTor.OrderBook, one typed command at
' a time, and gives back what Excel would show.
Imports System.Text.RegularExpressions
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel

Public Class Host

    ''' <summary>
    ''' The callback an RTD server gets at ServerStart; UpdateNotify marks it for the next refresh.
    ''' </summary>
    Private Class UpdateEvent
        Implements IRTDUpdateEvent
        Public Notified As Boolean = False

        Public Sub UpdateNotify() Implements IRTDUpdateEvent.UpdateNotify
            Notified = True
        End Sub
    End Class

    Private Class Formula
        Public Sheet As Worksheet
        Public Row, Column As Integer
        Public ProgId As String
    End Class

    Public ReadOnly Application As New Application
    Public ReadOnly AddIn As IDTExtensibility2
    Private custom As System.Array = New Object() {}
    Private ReadOnly servers As New Dictionary(Of String, IRtdServer)
    Private ReadOnly callbacks As New Dictionary(Of String, UpdateEvent)
    Private ReadOnly formulas As New Dictionary(Of Integer, Formula)
    Private lastTopic As Integer = 0
    Private orderBook As Object = Nothing

    Public Sub New()
        Application.Workbooks.Add()
        AddIn = CType(CreateObject("TorneTor.Connect"), IDTExtensibility2)
        AddIn.OnConnection(Application, ext_ConnectMode.ext_cm_Startup, Nothing, custom)
        AddIn.OnStartupComplete(custom)
    End Sub

    ''' <summary>
    ''' Runs one command line and gives what Excel would show. A word in double quotes may hold
    ''' spaces or be empty.
    ''' </summary>
    Public Function Run(ByVal line As String) As String
        Dim words As String() = Regex.Matches(line, """[^""]*""|\S+").Cast(Of Match)().Select(Function(m) m.Value.Trim(""""c)).ToArray()
        If words.Length = 0 Then Return ""
        Select Case words(0)
            Case "toolbar"
                Return Toolbar()
            Case "click"
                Control(words(1)).Execute()
                Return Toolbar()
            Case "pick"
                Dim combo = CType(Control("FillsReport"), CommandBarComboBox)
                combo.ListIndex = CInt(words(1))
                combo.Execute()
                Return Sheet(Nothing)
            Case "rtd"
                Return Rtd(words(1), words(2), words.Skip(3).ToArray())
            Case "clear"
                Clear(words(1))
                Return Sheet(Nothing)
            Case "vba"
                Return Vba(words(1), words.Skip(2).ToArray())
            Case "sheet"
                Return Sheet(If(words.Length > 1, words(1), Nothing))
            Case "sheets"
                Return String.Join(Environment.NewLine, From s As Worksheet In Application.ActiveWorkbook.Worksheets Select s.Name)
            Case Else
                Return "commands: toolbar, click <tag>, pick <n>, rtd <cell> <progId> <topic> ..., clear <cell>, vba <name> [<arg> ...], sheet [<name>], sheets, quit"
        End Select
    End Function

    ''' <summary>
    ''' Closes the add-in and the RTD servers as Excel does when it shuts down.
    ''' </summary>
    Public Sub Quit()
        AddIn.OnBeginShutdown(custom)
        AddIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
        For Each server As IRtdServer In servers.Values
            server.ServerTerminate()
        Next
    End Sub

    Private Function Toolbar() As String
        Dim lines As New List(Of String)
        For Each c As CommandBarControl In Application.CommandBars("RalsaLor").Controls
            Dim line As String = c.Tag & ": caption " & c.Caption & ", visible " & c.Visible & ", tooltip " & c.TooltipText
            If TypeOf c Is CommandBarButton Then
                line &= ", face " & CType(c, CommandBarButton).FaceId
            Else
                Dim combo = CType(c, CommandBarComboBox)
                line &= ", items [" & String.Join(", ", combo.Items) & "], list index " & combo.ListIndex
            End If
            lines.Add(line)
        Next
        Return String.Join(Environment.NewLine, lines)
    End Function

    Private Function Control(ByVal tag As String) As CommandBarControl
        For Each c As CommandBarControl In Application.CommandBars("RalsaLor").Controls
            If c.Tag = tag Then Return c
        Next
        Throw New ArgumentException("No control tagged " & tag)
    End Function

    Private Function Rtd(ByVal cell As String, ByVal progId As String, ByVal topics As String()) As String
        Clear(cell)
        If Not servers.ContainsKey(progId) Then
            Dim server = CType(CreateObject(progId), IRtdServer)
            Dim callback As New UpdateEvent
            If server.ServerStart(callback) = 0 Then Return cell & " = #N/A (" & progId & " did not start)"
            servers(progId) = server
            callbacks(progId) = callback
        End If
        lastTopic += 1
        Dim place = Address(cell)
        formulas(lastTopic) = New Formula With {.Sheet = Application.ActiveWorkbook.ActiveSheet, .Row = place(0), .Column = place(1), .ProgId = progId}
        Dim strings As System.Array = topics
        Dim value As Object = servers(progId).ConnectData(lastTopic, strings, True)
        formulas(lastTopic).Sheet.Cells(place(0), place(1)) = value
        Return cell & " = " & CStr(value)
    End Function

    ''' <summary>
    ''' Removes the formula of a cell of the active sheet; a server left with no cell is terminated.
    ''' </summary>
    Private Sub Clear(ByVal cell As String)
        Dim place = Address(cell)
        Dim sheet As Worksheet = Application.ActiveWorkbook.ActiveSheet
        For Each topic In formulas.Where(Function(f) f.Value.Sheet Is sheet And f.Value.Row = place(0) And f.Value.Column = place(1)).ToList()
            Dim progId As String = topic.Value.ProgId
            servers(progId).DisconnectData(topic.Key)
            formulas.Remove(topic.Key)
            If Not formulas.Values.Any(Function(f) f.ProgId = progId) Then
                servers(progId).ServerTerminate()
                servers.Remove(progId)
                callbacks.Remove(progId)
            End If
        Next
        sheet.Cells(place(0), place(1)) = Nothing
    End Sub

    ''' <summary>
    ''' Calls a member of TorneTor.OrderBook as a macro does; a property given an argument is set.
    ''' </summary>
    Private Function Vba(ByVal name As String, ByVal args As String()) As String
        If orderBook Is Nothing Then orderBook = CreateObject("TorneTor.OrderBook")
        Dim result As Object
        If orderBook.GetType().GetProperty(name) IsNot Nothing Then
            If args.Length > 0 Then CallByName(orderBook, name, CallType.Let, args(0))
            result = CallByName(orderBook, name, CallType.Get)
        Else
            result = CallByName(orderBook, name, CallType.Method, args.Cast(Of Object)().ToArray())
        End If
        If TypeOf result Is System.Array Then
            Return String.Join(Environment.NewLine, CType(result, System.Array).Cast(Of Object)())
        End If
        Return CStr(result)
    End Function

    ''' <summary>
    ''' Takes the new values of every server that has called UpdateNotify, then gives the cells of
    ''' the sheet that hold a value.
    ''' </summary>
    Private Function Sheet(ByVal name As String) As String
        For Each progId As String In callbacks.Keys.ToList()
            If callbacks(progId).Notified Then
                callbacks(progId).Notified = False
                Dim count As Integer
                Dim values As System.Array = servers(progId).RefreshData(count)
                For i As Integer = 0 To count - 1
                    Dim formula As Formula = Nothing
                    If formulas.TryGetValue(CInt(values.GetValue(0, i)), formula) Then
                        formula.Sheet.Cells(formula.Row, formula.Column) = values.GetValue(1, i)
                    End If
                Next
            End If
        Next
        Dim shown As Worksheet = If(name Is Nothing, Application.ActiveWorkbook.ActiveSheet, Application.ActiveWorkbook.Worksheets(name))
        Dim lines As New List(Of String) From {shown.Name}
        For Each cell As KeyValuePair(Of Tuple(Of Integer, Integer), Object) In shown.UsedRange
            lines.Add(ColumnName(cell.Key.Item2) & cell.Key.Item1 & " = " & CStr(cell.Value))
        Next
        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>
    ''' "B3" gives row 3, column 2.
    ''' </summary>
    Private Shared Function Address(ByVal cell As String) As Integer()
        Dim parts As Match = Regex.Match(cell.ToUpperInvariant(), "^([A-Z]+)([0-9]+)$")
        If Not parts.Success Then Throw New ArgumentException("Not a cell: " & cell)
        Dim column As Integer = 0
        For Each letter As Char In parts.Groups(1).Value
            column = column * 26 + (AscW(letter) - AscW("A"c) + 1)
        Next
        Return {CInt(parts.Groups(2).Value), column}
    End Function

    Private Shared Function ColumnName(ByVal column As Integer) As String
        ColumnName = ""
        Do While column > 0
            ColumnName = ChrW(AscW("A"c) + (column - 1) Mod 26) & ColumnName
            column = (column - 1) \ 26
        Loop
    End Function

End Class
