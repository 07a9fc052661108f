''' <summary>
''' The run's log: each line goes with its time to the console and to the day's log file beside the
''' program; the lines that tell of an error ("Fehler") are kept in errormailtext for the error mail.
''' </summary>
Public Class clslog
    Public errormailtext As String = ""

    Public Sub Writelog(ByVal text As String)
        Dim now As Date = Date.Now
        Dim line As String = now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text
        Console.WriteLine(line)
        IO.File.AppendAllText(ApplicationPath() & "Log_" & now.ToString("yyyyMMdd") & ".log", line & Environment.NewLine)
        If text.Contains("Fehler") Then
            errormailtext &= line & Environment.NewLine
        End If
    End Sub
End Class
