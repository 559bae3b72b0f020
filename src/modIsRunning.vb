' Reports whether a process, given by its id, is still running by reading its exit code through
' kernel32 calls.
Option Strict Off
Option Explicit On

Friend Module modIsRunning

    Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Const PROCESS_QUERY_INFORMATION As Int32 = &H400


    Function IsRunning(ByRef idProg As Integer) As Boolean
        Dim hProcess As Integer, lpExitCode As Integer

        hProcess = OpenProcess(PROCESS_QUERY_INFORMATION, 0, idProg)
        If hProcess <> 0 Then
            GetExitCodeProcess(hProcess, lpExitCode)
        End If
        ' 259 is the Win32 STILL_ACTIVE exit code; if OpenProcess failed, lpExitCode stays 0, so
        ' the result is False.
        IsRunning = (lpExitCode = 259)
        CloseHandle(hProcess)

    End Function

End Module
