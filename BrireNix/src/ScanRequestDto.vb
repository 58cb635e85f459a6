Public Class ScanRequestDto
    ''' <summary>
    ''' Invoice serial number, if scanning should be linked to a specific invoice.
    ''' </summary>
    Public Property sn As String

    ''' <summary>
    ''' Student identifier.
    ''' </summary>
    Public Property studentId As Integer

    ''' <summary>
    ''' Document type (same as in the web upload dialog).
    ''' </summary>
    Public Property documentType As String

    ''' <summary>
    ''' Optional description for the uploaded document.
    ''' </summary>
    Public Property description As String

    ''' <summary>
    ''' Whether to merge files into a single document/PDF.
    ''' </summary>
    Public Property mergeFiles As Boolean

    ''' <summary>
    ''' JWT token provided by the web client (optional but recommended).
    ''' </summary>
    Public Property authToken As String

    ''' <summary>
    ''' Optional explicit API base URL. If not set, agent falls back to its local config.
    ''' </summary>
    Public Property apiBaseUrl As String

    ''' <summary>
    ''' Upload endpoint. If not set, agent falls back to its local config.
    ''' Best practice: let the web app dictate this path.
    ''' </summary>
    Public Property uploadEndpoint As String

    ''' <summary>
    ''' Additional metadata JSON (future-proofing).
    ''' Keep as string to avoid schema rigidity.
    ''' </summary>
    Public Property metadataJson As String

    ''' <summary>
    ''' Scan settings (resolution, grayscale/color, etc).
    ''' </summary>
    Public Property settings As ScanSettingsDto
End Class
