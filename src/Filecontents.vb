''' <summary>
''' Reads a whole text file into a string and writes a string over a file, reporting failures
''' instead of throwing them.
''' </summary>
Module Filecontents


    Public Function GetFileContents(ByVal Filename As String) As String
        ' If opening fails, the error is skipped and the result stays Nothing.
        On Error Resume Next
        Dim ts As System.IO.StreamReader
        ts = New System.IO.StreamReader(Filename)
        GetFileContents = ts.ReadToEnd
        ts.Close()

    End Function

    Public Function WriteFileContents(ByVal Filename As String, ByVal contents As String) As Long
        Try
            Dim os As System.IO.StreamWriter
            os = New System.IO.StreamWriter(Filename)
            os.Write(contents)
            os.Close()
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
End Module
