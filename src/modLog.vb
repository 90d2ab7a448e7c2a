''' <summary>
''' Builds time-stamped log file names in the application folder, appends text to the file named by
''' logFileName, and dumps byte arrays as hex text into the shared ErrInfo string. logFileName must
''' be set, for example from GetLogFileName, before SaveToLog is called.
''' </summary>
Module modLog
    Public infoScan As String = ""
    Public logFileName As String = ""
    ''' <summary>
    ''' Get log file name
    ''' </summary>
    ''' <returns>Return log file name with full path.</returns>
    Public Function GetLogFileName() As String
        ' Removing the colons leaves a 14-digit stamp, so two calls within the same second give
        ' the same name.
        Return My.Application.Info.DirectoryPath & "\" & Replace(Format(Now, "yyyy:MM:dd:HH:mm:ss"), ":", "") & ".log"
    End Function

    ''' <summary>
    ''' Save to log, file name by logFileName
    ''' </summary>
    ''' <param name="warning">Text to save</param>
    Public Sub SaveToLog(ByRef warning As String)
        Dim myStream As System.IO.FileStream = Nothing
        Dim myWriter As System.IO.StreamWriter = Nothing

        Try
            myStream = New System.IO.FileStream(logFileName, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None)
            myWriter = New System.IO.StreamWriter(myStream)
            myWriter.WriteLine(warning)
        Catch ex As ArgumentNullException
            ErrInfo &= "modLog<SaveToLog>: Path is null" & vbNewLine
        Catch ex As ArgumentOutOfRangeException
            ErrInfo &= "modLog<SaveToLog>: Mode is not a field of FileMode or Access is not a field of FileAccess or Share is not a field of FileShare or BufferSize is not a positive number" & vbNewLine
        Catch ex As ArgumentException
            ErrInfo &= "modLog<SaveToLog>: Path is an empty string" & vbNewLine
        Catch ex As System.IO.FileNotFoundException
            ErrInfo &= "modLog<SaveToLog>: File cannot be found" & vbNewLine
        Catch ex As System.IO.FileLoadException
            ErrInfo &= "modLog<SaveToLog>: File was found but could not be loaded" & vbNewLine
        Catch ex As System.IO.IOException
            ErrInfo &= "modLog<SaveToLog>: An IO error has occured" & vbNewLine
        Catch ex As Exception
            ErrInfo &= "modLog<SaveToLog>: An error has occured" & vbNewLine
        End Try
        ' The writer is closed first so its buffered text is flushed into the stream.
        If myWriter IsNot Nothing Then myWriter.Close()
        If myStream IsNot Nothing Then myStream.Close()
    End Sub

    ''' <summary>
    ''' Save to log a byte array
    ''' </summary>
    ''' <param name="data">Array of bytes</param>
    ''' <param name="pDrive">Physical drive number which is used to get bytes per sector</param>
    ''' <remarks>The procedure uses drvFast type drvFast[pDrive].bytesPerSector variable</remarks>
    Public Sub SaveToLogWithData(ByRef data() As Byte, ByVal pDrive As Integer)
        Dim i As Integer
        Dim tmpText As String = ""

        ' Each byte becomes two hex digits and a space, with 16 per line and a blank line at every
        ' sector boundary: with 512 bytes per sector, index 16 starts a new line, index 512 also
        ' adds an empty line, and byte 10 prints as "0A ".
        For i = 0 To data.GetUpperBound(0)

            ' Not applies to the whole comparison, so this is a line start that is not a sector
            ' start. Index 0 counts as a sector start.
            If i Mod 16 = 0 And Not i Mod drvFast(pDrive).bytesPerSector = 0 Then
                If i <> 0 Then
                    ErrInfo &= tmpText & vbNewLine
                End If
                If data(i) >= 16 Then
                    tmpText = Hex(data(i)) & " "
                Else
                    tmpText = "0" & Hex(data(i)) & " "
                End If
            ElseIf i Mod 16 = 0 And i Mod drvFast(pDrive).bytesPerSector = 0 Then
                If i <> 0 Then
                    ErrInfo &= tmpText & vbNewLine
                    ErrInfo &= vbNewLine
                End If
                If data(i) >= 16 Then
                    tmpText = Hex(data(i)) & " "
                Else
                    tmpText = "0" & Hex(data(i)) & " "
                End If
            Else
                If data(i) >= 16 Then
                    tmpText &= Hex(data(i)) & " "
                Else
                    tmpText &= "0" & Hex(data(i)) & " "
                End If
            End If

        Next
        ' Flushes the last partial line.
        ErrInfo &= tmpText & vbNewLine
    End Sub

End Module
