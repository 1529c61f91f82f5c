Imports System.IO

Namespace ExceptionManager
''' <summary>
''' Reports an exception: appends it to the log file in the user's application data folder
''' ("Help Generator") when LogToFile is set, and shows it when DisplayDialog is set.
''' </summary>
Public NotInheritable Class UnhandledExceptionManager
    Public Shared Property LogToFile As Boolean
    Public Shared Property DisplayDialog As Boolean

    Friend Shared ReadOnly Property LogFile As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Help Generator", "UnhandledExceptionLog.txt")
        End Get
    End Property

    Public Shared Sub ExceptionHandler(ByVal ex As Exception, ByVal userMessage As String, ByVal logMessage As String, ByVal technicalMessage As String)
        If LogToFile Then
            Directory.CreateDirectory(Path.GetDirectoryName(LogFile))
            File.AppendAllText(LogFile, DateTime.Now.ToString("u") & vbCrLf & userMessage & vbCrLf & logMessage & vbCrLf & technicalMessage & vbCrLf & ex.ToString() & vbCrLf & vbCrLf)
        End If
        If DisplayDialog Then
            MessageBox.Show(userMessage & vbCrLf & vbCrLf & logMessage & vbCrLf & technicalMessage & vbCrLf & vbCrLf & ex.Message, "Help Generator", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
End Class
End Namespace
