' Stand-in for the sign-in service, which is not in the source: at start it signs in the user
' that the agent's settings name (SignInUserName, SignInUserType in BrireNix.exe.config). With no
' name set, the session stays signed out. It compiles into BrireNix, whose session type it fills.
Friend Module SignInService

    Friend Function SignIn() As UserSessionInfo
        Dim session As New UserSessionInfo()
        If Not String.IsNullOrWhiteSpace(My.Settings.SignInUserName) Then
            session.IsLoggedIn = True
            session.DisplayName = My.Settings.SignInUserName
            session.UserType = If(String.IsNullOrWhiteSpace(My.Settings.SignInUserType), Nothing, My.Settings.SignInUserType)
        End If
        Return session
    End Function

End Module
