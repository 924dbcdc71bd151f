''' <summary>
''' Appends lines, each with its time, to the toolbar's log file.
''' </summary>
Public Class toolbarAppLogHelper
    Public Shared ReadOnly LogFile As String = Path.Combine(Path.GetTempPath(), "ReasonableToolbar.log")

    Public Shared Sub LogText(ByVal text As String)
        File.AppendAllText(LogFile, DateTime.Now.ToString("s") & " " & text & Environment.NewLine)
    End Sub
End Class
