' Two process-level helpers: getmain probes the process heap for the largest block it can obtain,
' and cmdshell runs an external program with no window and returns what it printed. cmdshell and
' its two event handlers share the module field stdout and its lock. The handlers append lines on
' reader threads while cmdshell waits for the process to finish.
Option Strict Off
Option Explicit On
Module Module2

    Declare Function GetProcessHeap Lib "kernel32" () As Integer

    Declare Function HeapAlloc Lib "kernel32" (ByVal hHeap As Integer, ByVal dwFlags As Integer, ByVal dwBytes As Integer) As Integer

    Private Declare Function HeapFree Lib "kernel32" (ByVal hHeap As Integer, ByVal dwFlags As Integer,
                                              ByVal lpMem As IntPtr) As Integer

    ''' <summary>
    ''' Tries blocks from 16384 bytes upward in steps of 1048000, freeing each one at once, and
    ''' returns the last size that succeeded, or 0 if none did. A failure pushes hmem past the limit
    ''' so the loop ends. For example, if 16384 and 1064384 succeed but 2112384 fails, the result is
    ''' 1064384.
    ''' </summary>
    Function getmain() As Integer
        Dim hmem As Long, ptr As IntPtr
        Dim mem1 As Integer

        hmem = 16384
        mem1 = 0
        Do
            ptr = HeapAlloc(GetProcessHeap(), 0, hmem)
            If ptr <> 0 Then
                mem1 = hmem
                HeapFree(GetProcessHeap, 0, ptr)
            Else
                hmem = 10000000001
            End If
            hmem = hmem + 1048000
        Loop While hmem <= 1000000000
        getmain = mem1
    End Function

    Private stdout As String
    Private ReadOnly stdoutLock As New Object()

    Public Function cmdshell(cmd1 As String, cmd2 As String) As String
        Dim proc As New Process()
        proc.StartInfo.UseShellExecute = False
        proc.StartInfo.RedirectStandardOutput = True
        proc.StartInfo.RedirectStandardError = True
        ' Quotes are stripped so that a quoted path works both as the executable and in
        ' GetDirectoryName, which makes the program's own folder the working directory.
        proc.StartInfo.FileName = Replace(cmd1, """", "")
        proc.StartInfo.Arguments = cmd2
        proc.StartInfo.WorkingDirectory = System.IO.Path.GetDirectoryName(Replace(cmd1, """", ""))
        proc.StartInfo.CreateNoWindow = True
        ' The field is reset before the handlers are attached, so the result holds only this run's
        ' lines, from both streams, in the order they arrived.
        stdout = ""
        AddHandler proc.OutputDataReceived, AddressOf processOutputHandler
        AddHandler proc.ErrorDataReceived, AddressOf errOutputHandler
        proc.Start()
        proc.BeginOutputReadLine()
        proc.BeginErrorReadLine()
        proc.WaitForExit()
        Application.DoEvents()
        proc.Dispose()
        Return stdout
    End Function

    Private Sub processOutputHandler(sendingProcess As Object, outLine As DataReceivedEventArgs)
        ' Blank lines and the closing null are dropped. Each kept line ends with a caret before
        ' the CRLF, so "ok" becomes "ok^" and a line break.
        If (Not String.IsNullOrEmpty(outLine.Data)) Then
            SyncLock stdoutLock
                stdout += (outLine.Data + ("^" + vbCrLf))
            End SyncLock
        End If
    End Sub

    Private Sub errOutputHandler(sendingProcess As Object, outLine As DataReceivedEventArgs)
        If (Not String.IsNullOrEmpty(outLine.Data)) Then
            SyncLock stdoutLock
                stdout += (outLine.Data + ("^" + vbCrLf))
            End SyncLock
        End If
    End Sub

End Module
