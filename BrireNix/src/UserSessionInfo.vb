''' <summary>
''' The user signed in to the agent. A new session is signed out until the sign-in service signs
''' someone in; UserType "15" is an admin.
''' </summary>
Public Class UserSessionInfo
    Public Property IsLoggedIn As Boolean
    Public Property DisplayName As String
    Public Property UserType As String

    Public Function BuildDisplayString() As String
        If Not IsLoggedIn Then Return "Not logged in"
        Return $"Logged in as {DisplayName} (user type {UserType})"
    End Function
End Class
