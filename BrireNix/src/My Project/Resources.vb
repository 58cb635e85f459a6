Namespace My.Resources

    ''' <summary>
    ''' The program's resources. AppIcon, the tray icon, is a blank placeholder (AppIcon.ico).
    ''' </summary>
    Friend Module Resources

        Friend ReadOnly Property AppIcon As Icon
            Get
                Using stream = GetType(Resources).Assembly.GetManifestResourceStream("BrireNix.AppIcon.ico")
                    Return New Icon(stream)
                End Using
            End Get
        End Property

    End Module

End Namespace
