' Holds one public integer constant, SageCompileVersion, reachable anywhere in the project through
' the module.
Option Strict Off
Option Explicit On

Module Globals_version

    Public Const SageCompileVersion As Integer = 2020

End Module
