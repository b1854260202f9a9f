Imports System.IO

''' <summary>
''' The add-in's log. Each line holds the time, the module, the level and the indented text, and
''' is appended to PropPublisher.log in the user's temp folder.
''' </summary>
Public Class CLogging
    Private _Indent As Integer

    Public Property LoggingModule As String = ""
    Public ReadOnly Property LogFile As String = Path.Combine(Path.GetTempPath(), "PropPublisher.log")

    Public Sub IndentLog()
        _Indent += 1
    End Sub

    Public Sub UnindentLog()
        _Indent -= 1
    End Sub

    ''' <summary>
    ''' Writes under the current LoggingModule.
    ''' </summary>
    Public Sub WriteLog(ByVal level As Integer, ByVal text As String)
        WriteLog(LoggingModule, level, 0, text)
    End Sub

    Public Sub WriteLog(ByVal logModule As String, ByVal level As Integer, ByVal text As String)
        WriteLog(logModule, level, 0, text)
    End Sub

    ''' <param name="indent">Indentation of this line on top of the current one.</param>
    Public Sub WriteLog(ByVal logModule As String, ByVal level As Integer, ByVal indent As Integer, ByVal text As String)
        File.AppendAllText(LogFile, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1,-4} {2} {3}{4}{5}", Now, logModule, level, New String(" "c, 2 * (_Indent + indent)), text, Environment.NewLine))
    End Sub
End Class

Public Module Logging
    Public g_Logging As New CLogging
End Module
