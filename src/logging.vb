''' <summary>
''' Writes one "timestamp,text" line per append to a CSV file in My Documents\PATSlog. When no
''' stream is open, or the file could only be opened read-only, append writes nothing.
''' </summary>
Public Class logging

    Private ServerString As String = ""
    Private localString As String = ""

    ' Global variable to hold the path to the price data folder under MyDocuments
    Private PriceDataFolderName As String = "PATSlog"

    ' Full path to the Data File used to save information locally
    Private FileNameToWatch As String = ""
    ' FileStream to the log file
    ' used for 1. writes
    '          2. file size
    Private myStream As System.IO.FileStream = Nothing

    ' FLAG used to proceed with the save of any data to disk
    Private SaveToDisk As Boolean = True

    ' FLAG to respond to new data available event
    Private LastWriteDateTime As Date = Nothing

    ''' <summary>
    ''' SaveToDisk starts False and turns True only after a read-write open or a create succeeds.
    ''' The result is True only when an existing file was opened, read-write or read-only. A newly
    ''' created file returns False even though myStream is set.
    ''' </summary>
    Public Function OpenFile(ByVal fileName As String) As Boolean
        Dim UDFExists As Boolean = False
        Dim PriceDataPath As String

        ' Default to non-Save logging condition
        SaveToDisk = False
        localString = Environment.GetFolderPath(Environment.SpecialFolder.Personal)

        Dim MyPriceDataDirectory As System.IO.DirectoryInfo = Nothing
        Try
            ' Build path to Price Data folder under MyDocuments
            PriceDataPath = localString & "\" & PriceDataFolderName
            ' Check to see if the PriceDataFolder exists
            MyPriceDataDirectory = New System.IO.DirectoryInfo(PriceDataPath)
            ' Create the Price Data folder at the beginning
            If Not MyPriceDataDirectory.Exists Then
                ' A failed create is swallowed, so Exists stays False below and no file is opened.
                MyPriceDataDirectory.Create()
                MyPriceDataDirectory.Refresh()
            End If
        Catch
            ' if failure occurs, the folder will not exist and all will fail
        End Try
        ' If the data folder exists, save the data history
        ' If the data folder does not exists, drop data history
        If MyPriceDataDirectory.Exists Then
            ' Provide a DATE specific filename to log events to
            Dim CurrentDateTime As Date = Now
            Dim CurrentDateTimeString As String
            Dim CurrentDirectoryString As String
            ' Assign month numbers that are less than 10 with a leading zero
            If CurrentDateTime.Month < 10 Then
                ' Only the month is padded; the day never is. Month 3, day 5 gives "-03-5", month
                ' 11, day 5 gives "-11-5".
                CurrentDateTimeString = CurrentDateTime.Year & "-0" & CurrentDateTime.Month & "-" & CurrentDateTime.Day
            Else
                CurrentDateTimeString = CurrentDateTime.Year & "-" & CurrentDateTime.Month & "-" & CurrentDateTime.Day
            End If
            ' This is the PATSlog folder itself, so the log file sits directly in it.
            CurrentDirectoryString = MyPriceDataDirectory.FullName
            ' Check to see if the CURRENT Data subdirectory exists, if not, create it

            Dim CurrentDirectoryName As System.IO.DirectoryInfo
            Try
                CurrentDirectoryName = New System.IO.DirectoryInfo(CurrentDirectoryString)
                ' Create the data directory for today
                If Not CurrentDirectoryName.Exists Then
                    CurrentDirectoryName.Create()
                End If
            Catch
                ' if failure occurs, the folder will not exist and all will fail
            End Try
            ' If the data directory exists, save the data history
            ' If the data directory does not exists, drop data history
            CurrentDirectoryName = New System.IO.DirectoryInfo(CurrentDirectoryString)
            If CurrentDirectoryName.Exists Then
                Dim NewFlag As Boolean = False
                Dim SaveDataFileFlag As Boolean = False
                ' With fileName "trades", month 3 and day 5, the name ends in "-03-5-trades.csv".
                FileNameToWatch = CurrentDirectoryName.FullName & "\" & CurrentDateTimeString & "-" & fileName & ".csv"
                Dim udfinfo As New System.IO.FileInfo(FileNameToWatch)
                ' Check to see if the file exists
                If udfinfo.Exists Then
                    ' UDF exists, attempt to open it for Read/Write
                    Try
                        ' Other programs may read the log while it is open, but not write to it.
                        Me.myStream = udfinfo.Open(IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.Read)
                        ' Seek to the end so new lines follow the existing ones instead of
                        ' overwriting them.
                        Me.myStream.Seek(0, IO.SeekOrigin.End)
                        SaveDataFileFlag = True
                        UDFExists = True
                    Catch ex1 As System.UnauthorizedAccessException
                        SaveDataFileFlag = False
                    Catch ex2 As System.IO.DirectoryNotFoundException
                        SaveDataFileFlag = False
                    Catch ex3 As System.IO.EndOfStreamException
                        SaveDataFileFlag = False
                    Catch ex4 As System.IO.FileLoadException
                        SaveDataFileFlag = False
                    Catch ex5 As System.IO.FileNotFoundException
                        SaveDataFileFlag = False
                    Catch ex6 As System.IO.InternalBufferOverflowException
                    Catch ex7 As System.IO.IOException
                        SaveDataFileFlag = False
                    Catch
                        SaveDataFileFlag = False
                    End Try
                    ' On this fallback the stream is read-only and SaveDataFileFlag stays False,
                    ' so SaveToDisk is False while OpenFile still returns True.
                    If SaveDataFileFlag = False Then
                        ' UDF file is open read only
                        Try
                            ' UDF exists but is not writable, try read only
                            udfinfo = New System.IO.FileInfo(FileNameToWatch)
                            Me.myStream = udfinfo.Open(IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                            UDFExists = True
                        Catch ex1 As System.UnauthorizedAccessException
                            SaveDataFileFlag = False
                        Catch ex2 As System.ArgumentException
                            SaveDataFileFlag = False
                        Catch ex3 As System.Security.SecurityException
                            SaveDataFileFlag = False
                        Catch ex4 As System.IO.DirectoryNotFoundException
                            SaveDataFileFlag = False
                        Catch ex5 As System.IO.EndOfStreamException
                            SaveDataFileFlag = False
                        Catch ex6 As System.IO.FileLoadException
                            SaveDataFileFlag = False
                        Catch ex7 As System.IO.FileNotFoundException
                            SaveDataFileFlag = False
                        Catch ex8 As System.IO.InternalBufferOverflowException
                            SaveDataFileFlag = False
                        Catch ex9 As System.IO.IOException
                            SaveDataFileFlag = False
                        Catch
                            SaveDataFileFlag = False
                        End Try
                    End If ' UDF file is open read only
                Else
                    ' Create the log file, it does not exist yet
                    SaveDataFileFlag = False
                    Try
                        ' CreateNew throws IOException if the file exists by now. myStream is then
                        ' left as it was, and OpenFile returns False.
                        Me.myStream = New System.IO.FileStream(FileNameToWatch, IO.FileMode.CreateNew, IO.FileAccess.ReadWrite, IO.FileShare.Read)
                        NewFlag = False
                        SaveDataFileFlag = True
                        UDFExists = False
                    Catch ex8 As System.IO.IOException
                        NewFlag = True
                        UDFExists = False
                    Catch
                    End Try
                End If ' save the UDF file

                ' Save the current state of saving data to disk
                SaveToDisk = SaveDataFileFlag
            Else
                UDFExists = False
            End If ' the data directory exists
        Else
            UDFExists = False
        End If ' The PriceData Folder exists

        ' This line is written only if a stream was opened for writing above.
        Me.append("OpenFile, Logging file opened")
        OpenFile = UDFExists
    End Function

    ''' <summary>
    ''' Writes a closing line before the stream is closed and then clears myStream, so a second call
    ''' does nothing. All errors are swallowed.
    ''' </summary>
    Public Function CloseFile()
        ' Close the data file
        Try
            If Not myStream Is Nothing Then
                Me.append("CloseFile, Log file closing...")
                ' Close the data file
                Me.myStream.Close()
                myStream = Nothing
            End If
        Catch
        End Try
    End Function

    Sub New(ByVal fileName As String)
        ' Open the log file
        ' Seek the EOF before managing info
        Try
            ' A created file returns False and needs no seek, since it is empty. Exceptions are
            ' swallowed, so the object may end up with no stream.
            If OpenFile(fileName) Then
                ' Open file should leave the myStream object set to EOF
                Me.myStream.Seek(0, IO.SeekOrigin.End)
            End If
        Catch
        End Try

    End Sub
    Public Sub append(ByVal aString As String)
        ' Append info to the end of the log file

        ' Append aString to the end of the data file
        If myStream IsNot Nothing And SaveToDisk Then
            ' Text containing commas adds columns; "OpenFile, Logging file opened" gives three
            ' fields.
            Dim logString As String = Now.ToString & "," & aString
            ' The line is written as UTF-8 and ends with CR and LF, so no character is lost.
            Dim myData() As Byte = System.Text.Encoding.UTF8.GetBytes(logString & vbCrLf)
            Me.myStream.Write(myData, 0, myData.Length)
            ' Flush each line so it reaches the file even if CloseFile is never called.
            Me.myStream.Flush()
        End If
    End Sub
End Class
