' Holds process-wide paths and state shared across the program; AmplReader.Init sets MyPath,
' stubPath and ModelLoaded.
Option Strict Off
Option Explicit On

Module modGlobal
    Public Const VersionNumber As String = "0.1"
    Public Const VersionDate As String = "March  13, 2003"

    Public DataPath As String
    Public ModelPath As String
    Public MyPath As String
    Public AMPLPath As String
    Public stubPath As String
    Public ModelLoaded As Boolean
End Module
