''' <summary>
''' The day's log file: the prefix passed to New followed by today's date (ddMMyyyy) and ".log".
''' Each line is flushed as it is written, because End skips finalizers.
''' </summary>
Public Class WELDAVIKLogFile
    Public ReadOnly FullFileName As String
    Private objWriter As IO.StreamWriter

    Sub New(ByVal FilePrefix As String)
        FullFileName = FilePrefix & Format(Now, "ddMMyyyy") & ".log"
    End Sub

    ''' <summary>
    ''' Never throws: WriteErrorToLog calls this from its own error handler.
    ''' </summary>
    Public Sub WriteLineToTextFile(ByVal aText As String)
        Try
            If objWriter Is Nothing Then objWriter = New IO.StreamWriter(FullFileName, True)
            objWriter.WriteLine(aText)
            objWriter.Flush()
        Catch
        End Try
    End Sub

    Public Sub CloseFile()
        Try
            If objWriter IsNot Nothing Then objWriter.Close()
            objWriter = Nothing
        Catch
        End Try
    End Sub
End Class
