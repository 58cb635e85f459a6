' Stand-in for the WIA automation library (not served by any registry). A small working scanner
' over the folders of SCANNER_STUB_DIR: a subfolder named "WIA-<name>" is the WIA device <name>
' (and, to TWAIN, its "WIA-" pseudo source); its image files, in name order, are the sheets in its
' feeder. No dialog is shown: the device picker takes the device that was connected last.
Imports System.Collections
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Enum WiaDeviceType
    ScannerDeviceType = 1
End Enum

Public Enum WiaImageIntent
    UnspecifiedIntent = 0
    ColorIntent = 1
    GrayscaleIntent = 2
End Enum

Public Enum WiaImageBias
    MinimizeSize = 65536
End Enum

Public Class DeviceManager
    Friend Shared LastConnected As Device

    ''' <summary>One entry per "WIA-" subfolder of SCANNER_STUB_DIR, in name order.</summary>
    Public ReadOnly Property DeviceInfos As List(Of DeviceInfo)
        Get
            Dim root = Environment.GetEnvironmentVariable("SCANNER_STUB_DIR")
            If String.IsNullOrEmpty(root) OrElse Not Directory.Exists(root) Then Return New List(Of DeviceInfo)()
            ' This list counts from 0, unlike WIA's DeviceInfos collection, which counts from 1.
            Return Directory.GetDirectories(root, "WIA-*").OrderBy(Function(d) d, StringComparer.Ordinal).
                Select(Function(d) New DeviceInfo(d)).ToList()
        End Get
    End Property
End Class

Public Class DeviceInfo
    Private ReadOnly _folder As String

    Friend Sub New(folder As String)
        _folder = folder
        Properties.Add(New [Property](2, "Name", Path.GetFileName(folder).Substring("WIA-".Length)))
    End Sub

    Public ReadOnly Property Properties As New Properties()

    Public Function Connect() As Device
        DeviceManager.LastConnected = New Device(_folder)
        Return DeviceManager.LastConnected
    End Function
End Class

Public Class Device
    ' WIA_DPS_DOCUMENT_HANDLING_CAPABILITIES, _STATUS and _SELECT; bit 0 is the feeder.
    Private Const HandlingCapabilities As Integer = 3086
    Private Const HandlingStatus As Integer = 3087
    Private Const HandlingSelect As Integer = 3088

    Private ReadOnly _sheets As Queue(Of String)

    Friend Sub New(folder As String)
        Dim images = {".jpg", ".jpeg", ".png", ".bmp", ".gif", ".tif", ".tiff"}
        _sheets = New Queue(Of String)(Directory.GetFiles(folder).
            Where(Function(f) images.Contains(Path.GetExtension(f).ToLowerInvariant())).
            OrderBy(Function(f) f, StringComparer.Ordinal))
        Properties.Add(New [Property](HandlingCapabilities, "Document Handling Capabilities", 1))
        Properties.Add(New [Property](HandlingStatus, "Document Handling Status", If(_sheets.Count > 0, 1, 0)))
        Properties.Add(New [Property](HandlingSelect, "Document Handling Select", 0))
        Items.Add(New Item(Me))
    End Sub

    Public ReadOnly Property Properties As New Properties()
    Public ReadOnly Property Items As New Items()

    ''' <summary>Takes the next sheet; Nothing when the feeder is empty.</summary>
    Friend Function TakeSheet(item As Item, intent As WiaImageIntent) As ImageFile
        ' An empty feeder gives Nothing in this stub, where WIA raises a paper-empty error
        ' instead.
        If _sheets.Count = 0 Then Return Nothing
        Dim page As Bitmap
        Using image = System.Drawing.Image.FromFile(_sheets.Dequeue())
            page = New Bitmap(image)
        End Using
        Properties(HandlingStatus).Value = If(_sheets.Count > 0, 1, 0)
        If intent = WiaImageIntent.UnspecifiedIntent Then intent = CType(CInt(item.Properties(item.IntentId).Value), WiaImageIntent)
        If intent = WiaImageIntent.GrayscaleIntent Then ToGray(page)
        ' Only the horizontal resolution is read and set on both axes, whereas WIA keeps a
        ' separate vertical resolution.
        Dim dpi = CSng(item.Properties(item.ResolutionId).Value)
        page.SetResolution(dpi, dpi)
        Return New ImageFile(page)
    End Function

    Private Shared Sub ToGray(page As Bitmap)
        Dim data = page.LockBits(New Rectangle(0, 0, page.Width, page.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Dim pixels(data.Stride * data.Height - 1) As Byte
        Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
        For i = 0 To pixels.Length - 4 Step 4
            Dim gray = CByte((pixels(i) * 114 + pixels(i + 1) * 587 + pixels(i + 2) * 299) \ 1000)
            pixels(i) = gray
            pixels(i + 1) = gray
            pixels(i + 2) = gray
        Next
        Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
        page.UnlockBits(data)
    End Sub
End Class

''' <summary>The device's scanning item, with its resolution and colour intent.</summary>
Public Class Item
    Friend Const IntentId As Integer = 6146
    Friend Const ResolutionId As Integer = 6147

    Friend Sub New(device As Device)
        Me.Device = device
        Properties.Add(New [Property](IntentId, "Current Intent", CInt(WiaImageIntent.ColorIntent)))
        Properties.Add(New [Property](ResolutionId, "Horizontal Resolution", 200))
        Properties.Add(New [Property](6148, "Vertical Resolution", 200))
    End Sub

    Friend ReadOnly Property Device As Device
    Public ReadOnly Property Properties As New Properties()
End Class

Public Class [Property]
    Friend Sub New(id As Integer, name As String, value As Object)
        PropertyID = id
        Me.Name = name
        Me.Value = value
    End Sub

    Public ReadOnly Property PropertyID As Integer
    Public ReadOnly Property Name As String
    Public Property Value As Object
End Class

''' <summary>Properties found by PropertyID or by name.</summary>
Public Class Properties
    Implements IEnumerable(Of [Property])

    Private ReadOnly _properties As New List(Of [Property])()

    Friend Sub Add(p As [Property])
        _properties.Add(p)
    End Sub

    Default Public ReadOnly Property Item(key As Object) As [Property]
        Get
            Dim found = _properties.Find(Function(p) If(TypeOf key Is String, p.Name = CStr(key), p.PropertyID = CInt(key)))
            If found Is Nothing Then Throw New ArgumentException("No WIA property " & key.ToString())
            Return found
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of [Property]) Implements IEnumerable(Of [Property]).GetEnumerator
        Return _properties.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

''' <summary>The device's items, counted from 1 as in WIA.</summary>
Public Class Items
    Private ReadOnly _items As New List(Of Item)()

    Friend Sub Add(item As Item)
        _items.Add(item)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As Item
        Get
            Return _items(index - 1)
        End Get
    End Property
End Class

Public Class ImageFile
    Private ReadOnly _page As Bitmap

    Friend Sub New(page As Bitmap)
        _page = page
    End Sub

    ''' <summary>
    ''' Writes the image as JPEG, the format that its callers ask for, with its resolution in the
    ''' JFIF header (dots per inch), which Mono's encoder leaves unset.
    ''' </summary>
    Public Sub SaveFile(path As String)
        If File.Exists(path) Then Throw New IOException("The file exists: " & path)
        Using stream As New MemoryStream()
            _page.Save(stream, ImageFormat.Jpeg)
            Dim bytes = stream.ToArray()
            Dim dpi = CInt(_page.HorizontalResolution)
            bytes(13) = 1
            bytes(14) = CByte(dpi >> 8)
            bytes(15) = CByte(dpi And 255)
            bytes(16) = bytes(14)
            bytes(17) = bytes(15)
            File.WriteAllBytes(path, bytes)
        End Using
    End Sub
End Class

Public Class CommonDialog
    ''' <summary>
    ''' formatID and cancelError are ignored and no progress dialog appears, unlike WIA's
    ''' ShowTransfer, which shows one during the transfer.
    ''' </summary>
    Public Function ShowTransfer(item As Item, formatID As String, cancelError As Boolean) As Object
        Return item.Device.TakeSheet(item, WiaImageIntent.UnspecifiedIntent)
    End Function

    Public Function ShowAcquireImage(DeviceType As WiaDeviceType, Intent As WiaImageIntent, Bias As WiaImageBias,
                                     FormatID As String, AlwaysSelectDevice As Boolean, UseCommonUI As Boolean,
                                     CancelError As Boolean) As ImageFile
        Dim device = DeviceManager.LastConnected
        If device Is Nothing Then
            Dim infos = New DeviceManager().DeviceInfos
            If infos.Count = 0 Then Return Nothing
            device = infos(0).Connect()
        End If
        Return device.TakeSheet(device.Items(1), Intent)
    End Function
End Class
