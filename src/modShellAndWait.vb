' Starts an external program with System.Diagnostics.Process and blocks until it exits or is
' flagged as terminated, then can append a timing line to a log file. The caller fills a
' udtShellAndWait and passes it ByRef to ShellAndWait, which records the start time, launches the
' process, polls it, and then hands the same structure to WriteLogFile. ShellAndWaitTerminate uses
' the Process stored in that structure to close the program's main window, and sets bTerminated,
' which the polling loop checks. Both log writers first call KillLogFileIfTooBig, so the log is
' deleted and started again once it reaches its size limit.
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports Microsoft.VisualBasic

Module modShellAndWait
#Region "Constants"

    ''' <summary>
    ''' Log size limit in bytes, used when lMaxSize is 0; a log at or above this size is deleted
    ''' before the next write.
    ''' </summary>
    Private Const mclMaxDefault As Integer = 102400
    ''' <summary>
    ''' Polling interval for the wait loop when lMilliseconds is zero or negative.
    ''' </summary>
    Private Const mclMillisecondsDefault As Integer = 1000 ' i.e. 1 Sec
    ''' <summary>
    ''' Passed to WaitForExit so that it waits with no time limit when bNoTerminate is set.
    ''' </summary>
    Private Const INFINITE As Long = -1
#End Region
#Region "Structures"

    Structure udtShellAndWait
        ' To be populated:
        Dim sCommand As String
        Dim sArguments As String
        Dim bShellAndWaitRunning As Boolean
        Dim bNoTerminate As Boolean        ' optional
        ''' <summary>
        ''' ShellAndWait overwrites this with the interval it actually used: 0 becomes 1000, and any
        ''' value becomes -1 when bNoTerminate is True.
        ''' </summary>
        Dim lMilliseconds As Integer       ' 1000 (= 1 Sec) default        ' optional
        Dim bLogFile As Boolean            ' optional
        Dim sLogFile As String             ' optional
        Dim lMaxSize As Integer            ' 102400 default        ' optional
        ''' <summary>
        ''' dStart is set by ShellAndWait; dFinish, dDiff and lSeconds are filled by WriteLogFile
        ''' when the run ends.
        ''' </summary>
        Dim dStart As DateTime
        Dim dFinish As DateTime
        Dim dDiff As DateTime
        Dim lSeconds As Long

        ' Returning values:
        Dim bTerminated As Boolean
        Dim dTerminated As DateTime
        ''' <summary>
        ''' Holds the started Process after ShellAndWait returns, and ShellAndWaitTerminate closes
        ''' this process.
        ''' </summary>
        Dim tProcess As PROCESS_INFORMATION ' Returning values

        ' Internal use:
        Private tStart As STARTUPINFO
    End Structure

    Structure PROCESS_INFORMATION
        Dim pProcess As Process
    End Structure

    Private Structure STARTUPINFO
        Private iDummy As Integer
    End Structure
#End Region

    ''' <summary>
    ''' Returns True whenever the loop ends; an exception from Process.Start, such as for a missing
    ''' executable, reaches the caller because nothing here catches it.
    ''' </summary>
    Function ShellAndWait(ByRef tShellAndWait As udtShellAndWait) As Boolean
        Dim bContinue As Boolean
        Dim pProcess As Process

        With tShellAndWait
            Dim lWaitMilliseconds As Integer

            ' Taken before the process starts, so the logged duration includes launch time.
            .dStart = Now
            .bTerminated = False

            lWaitMilliseconds = .lMilliseconds
            If lWaitMilliseconds <= 0 Then
                lWaitMilliseconds = mclMillisecondsDefault
            End If
            If .bNoTerminate = True Then
                lWaitMilliseconds = INFINITE
            End If
            .lMilliseconds = lWaitMilliseconds
            .bShellAndWaitRunning = True

            .tProcess.pProcess = New Process

            pProcess = .tProcess.pProcess

            pProcess.EnableRaisingEvents = True
            pProcess.StartInfo.FileName = .sCommand
            If Not String.IsNullOrEmpty(.sArguments) Then
                pProcess.StartInfo.Arguments = .sArguments
            End If
            pProcess.Start()

            ' Each pass first honours the termination flag, then checks for exit, and otherwise
            ' blocks for at most lWaitMilliseconds before checking again; with INFINITE, the
            ' single WaitForExit call returns only when the process exits.
            Do While True
                bContinue = True
                If .bTerminated = True Then
                    bContinue = False
                ElseIf pProcess.HasExited Then
                    bContinue = False
                Else
                    pProcess.WaitForExit(lWaitMilliseconds)
                End If
                If bContinue = False Then
                    Exit Do
                End If
            Loop
            ' Clears only the local reference; .tProcess.pProcess still refers to the process.
            pProcess = Nothing

            .bShellAndWaitRunning = False
        End With

        ' Fills the finish and duration fields even when bLogFile is False.
        WriteLogFile(tShellAndWait)

        Return True
    End Function

    ''' <summary>
    ''' Returns True when a running call was flagged and False when nothing was running; after an
    ''' error, the Catch block logs it and the function falls through to its default False.
    ''' </summary>
    Function ShellAndWaitTerminate(ByRef tShellAndWait As udtShellAndWait) As Boolean
        Dim sCommand As String

        Try
            If tShellAndWait.bShellAndWaitRunning Then
                With tShellAndWait
                    .tProcess.pProcess.CloseMainWindow()
                    ' Set whatever CloseMainWindow returns, so the wait loop exits on its next
                    ' pass even if the program ignores the close request.
                    .bTerminated = True
                    .dTerminated = Now
                End With
                WriteLogFileTerminated(tShellAndWait)
                Return True
            Else
                Return False
            End If
        Catch
            ' The error text replaces sCommand, so WriteLogFile records it in the command column.
            sCommand = "Forced termination in function ShellAndWaitTerminate. " & Err.Number & ", " & Err.Description

            With tShellAndWait
                .sCommand = sCommand
                .bTerminated = True
                .dTerminated = Now
            End With
            WriteLogFile(tShellAndWait)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after a line is written; when logging is off, or when any file error jumps
    ''' to NoPrivileges, it returns the default False.
    ''' </summary>
    Private Function WriteLogFile(ByRef tShellAndWait As udtShellAndWait) As Boolean
        Dim lFile As Integer
        On Error GoTo NoPrivileges

        With tShellAndWait
            .dFinish = Now
            ' Subtracting OLE Automation dates gives the elapsed time as a date near day zero; for
            ' example, start 10:00:00 and finish 10:01:30 differ by 90/86400 of a day, which is
            ' printed below as 00:01:30.
            .dDiff = DateTime.FromOADate(.dFinish.ToOADate() - .dStart.ToOADate())

            .lSeconds = DateDiff(DateInterval.Second, .dStart, .dFinish)
            If .bLogFile = True Then
                KillLogFileIfTooBig(tShellAndWait)

                lFile = FreeFile()
                FileOpen(lFile, .sLogFile, OpenMode.Append)
                ' Each line holds the start, finish, elapsed time and command, separated by
                ' commas.
                Print(lFile, Format(.dStart, "general date") & ", ")
                Print(lFile, Format(.dFinish, "general date") & ", ")
                Print(lFile, Format(.dDiff, "HH:mm:ss"))
                Print(lFile, ", ")
                PrintLine(lFile, .sCommand)
                FileClose(lFile)

                Return True
            End If
        End With

        Exit Function
NoPrivileges:
    End Function

    Private Function WriteLogFileTerminated(ByRef tShellAndWait As udtShellAndWait) As Boolean
        Dim lFile As Integer
        Dim lLen As Integer
        On Error GoTo NoPrivileges

        lLen = Len(Format(Now, "general date")) + 2

        With tShellAndWait
            If .bLogFile = True Then
                KillLogFileIfTooBig(tShellAndWait)

                lFile = FreeFile()
                FileOpen(lFile, .sLogFile, OpenMode.Append)
                ' Termination lines carry only the time and a marker, unlike the four-field lines
                ' from WriteLogFile.
                Print(lFile, Format(.dTerminated, "general date"))
                PrintLine(lFile, ", Forced Termination")
                FileClose(lFile)

                Return True
            End If
        End With

        Exit Function
NoPrivileges:
    End Function

    Private Function KillLogFileIfTooBig(ByRef tShellAndWait As udtShellAndWait) As Boolean
        Dim lFile As Integer
        Dim lSize As Long
        Dim lMaxSize As Long

        With tShellAndWait
            If .bLogFile Then
                ' A limit of 0 means the default; with the default, a 102400-byte log is deleted
                ' and a 102399-byte one is kept.
                If .lMaxSize = 0 Then
                    lMaxSize = mclMaxDefault
                Else
                    lMaxSize = .lMaxSize
                End If

                ' Get the size of the log file:
                On Error GoTo Err_GetFileSize
                lFile = FreeFile()
                ' Opening for Input fails when the log does not exist yet; the error handler then
                ' skips the size check and returns False, and the following write creates the
                ' file.
                FileOpen(lFile, .sLogFile, OpenMode.Input)
                lSize = LOF(lFile)
                FileClose(lFile)

                If Not (lSize < lMaxSize) Then
                    Kill(.sLogFile)
                    Return True
                End If
            End If
        End With

Err_GetFileSize:
    End Function
End Module
