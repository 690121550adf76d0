Imports System.Text

''' <summary>
''' Writes the program's entries to the event log under the source ApplicationName.
''' </summary>
Public Class cls_LogEvents

    Enum EventPriority ' LogEventPriority
        Events0Main
        Events1Middle
        Events2Scan
        Events3Redundance
        ''' <summary>
        ''' Members 0 to 3 are numbered implicitly, and 9 equals the default gl_iEventlogRate.
        ''' </summary>
        Events9All = 9
    End Enum

    Public ApplicationName As String = ""
    Public PathAllUserApplication As String = ""
    ''' <summary>
    ''' Entries whose priority lies above this rate are dropped.
    ''' </summary>
    Public EventlogRate As Integer = EventPriority.Events9All

    ''' <summary>
    ''' The first line of the text names the procedure, the rest is the message.
    ''' </summary>
    Public Sub Eventlog(ByVal sbLog As StringBuilder, ByVal ePriority As EventPriority, ByVal eType As EventLogEntryType, ByVal bWrite As Boolean)
        Dim asText() As String = Split(sbLog.ToString, Environment.NewLine, 2)
        Eventlog(asText(0), If(asText.Length > 1, asText(1), ""), ePriority, eType, bWrite)
    End Sub

    ''' <summary>
    ''' Never throws: an entry that cannot be written is lost.
    ''' </summary>
    Public Sub Eventlog(ByVal sProcedure As String, ByVal sMessage As String, ByVal ePriority As EventPriority, ByVal eType As EventLogEntryType, ByVal bWrite As Boolean)
        If Not bWrite Or ePriority > EventlogRate Then Exit Sub
        Try
            System.Diagnostics.EventLog.WriteEntry(ApplicationName, _
                                String.Format("{0} - {1} - {2}", DateTime.Now.ToString, sProcedure, sMessage), _
                                eType)
        Catch
        End Try
    End Sub

End Class
