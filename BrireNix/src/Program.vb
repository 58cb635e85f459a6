Module Program
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Dim createdNew As Boolean
        Dim mutexName As String = "BrireNix_Mutex"

        Using mutex As New System.Threading.Mutex(True, mutexName, createdNew)
            If Not createdNew Then
                ' Another instance is already running
                MessageBox.Show(
                    "VelveRia Scanner Agent is already running in the system tray." & Environment.NewLine &
                    "You can access it from the notification area near the clock.",
                    "Already Running",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                Return
            End If

            ' Run as a tray app with no initial visible form; MainForm will be
            ' shown from the context menu when requested.
            Application.Run(New ScanAgentContext())
        End Using
    End Sub
End Module
