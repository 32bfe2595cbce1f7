''' <summary>
''' Each instance records one line: the constructor creates the folder when needed and appends the
''' timestamped title, so creating the object is the whole call.
''' </summary>
Public Class Cls_Recorder

    'appends "<time> <title>" to <folder>/<name>.log beside the program
    Public Sub New(ByVal name As String, ByVal folder As String, ByVal title As String)
        Dim dir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder)
        IO.Directory.CreateDirectory(dir)
        IO.File.AppendAllText(IO.Path.Combine(dir, name + ".log"), Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + title + vbNewLine)
    End Sub
End Class
