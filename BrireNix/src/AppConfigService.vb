Imports System.Text.Json
Imports System.Security.Cryptography

Public Class AppConfigService
End Class
