' The Excel stand-in as a console program: it starts the add-in, then reads one command a line and
' prints what Excel would show, until "quit" or the end of its input.
Module Program
    <STAThread>
    Sub Main()
        Dim excel As New Host
        Console.WriteLine("Excel stand-in: TorneTor loaded")
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing OrElse line.Trim() = "quit" Then Exit Do
            Try
                Console.WriteLine(excel.Run(line))
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
        Loop
        excel.Quit()
    End Sub
End Module
