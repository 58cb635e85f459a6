' Turns launching at Windows sign-in on and off for the current user through a named value under
' the per-user Run registry key. The value holds the quoted path of the executing assembly, and
' any non-empty string there counts as enabled.
Imports Microsoft.Win32
Imports System.Reflection

Public Module StartupHelper

    Private Const RUN_KEY As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const APP_NAME As String = "BrireNix"

    Public Function IsRunAtStartupEnabled() As Boolean
        Using key = Registry.CurrentUser.OpenSubKey(RUN_KEY, False)
            If key Is Nothing Then Return False
            ' TryCast gives Nothing when the value is missing or is not a string, so both cases
            ' read as disabled.
            Dim value = TryCast(key.GetValue(APP_NAME), String)
            Return Not String.IsNullOrEmpty(value)
        End Using
    End Function

    Public Sub EnableRunAtStartup()
        Dim exePath As String = Assembly.GetExecutingAssembly().Location

        Using key = Registry.CurrentUser.OpenSubKey(RUN_KEY, writable:=True)
            ' Quote the path to handle spaces
            key.SetValue(APP_NAME, """" & exePath & """")
        End Using
    End Sub

    Public Sub DisableRunAtStartup()
        Using key = Registry.CurrentUser.OpenSubKey(RUN_KEY, writable:=True)
            If key Is Nothing Then Return
            ' Passing False makes removing an absent value a no-op instead of an error.
            key.DeleteValue(APP_NAME, False)
        End Using
    End Sub

End Module
