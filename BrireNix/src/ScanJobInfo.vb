Imports System.Threading

''' <summary>
''' Shared by the waiting request thread and NotifyJobCompleted; results are set before the event is
''' signalled.
''' </summary>
Public Class ScanJobInfo
    Public Property Request As ScanRequestDto
    Public Property CompletedEvent As ManualResetEventSlim
    Public Property Success As Boolean
    Public Property ErrorMessage As String
End Class
