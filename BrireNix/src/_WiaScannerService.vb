Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class _WiaScannerService
    Inherits WiaScannerService

    ''' <summary>
    ''' Tries the feeder first and falls back to one page through the dialog only if the feeder
    ''' gave nothing. Temp images are deleted whether this succeeds or fails.
    ''' </summary>
    Public Function ScanToPdf(scannerName As String) As Byte()
        Dim device = GetWiaDevice(scannerName)
        If device Is Nothing Then
            Throw New Exception("WIA scanner not found.")
        End If

        Dim dialog As New WIA.CommonDialog()

        ' Feeder setup is best effort, so a device that rejects it can still scan from the
        ' flatbed or the dialog.
        Try
            ConfigureFeeder(device)
        Catch
        End Try

        Dim tempImages As New List(Of String)()
        Try
            If DeviceSupportsFeeder(device) Then
                AcquireFromFeeder(device, dialog, tempImages)
            End If

            If tempImages.Count = 0 Then
                AcquireSinglePage(device, dialog, tempImages)
            End If

            If tempImages.Count = 0 Then
                Throw New Exception("WIA scanning did not return any images.")
            End If

            Return PdfHelper.CreatePdfFromImages(tempImages)
        Catch ex As Exception
            Throw New Exception("Error during WIA scanning: " & ex.Message, ex)
        Finally
            ' Delete errors are swallowed so they cannot replace the returned PDF or the
            ' original exception.
            For Each tempFile In tempImages
                Try
                    If File.Exists(tempFile) Then File.Delete(tempFile)
                Catch
                End Try
            Next
        End Try
    End Function

    ''' <summary>
    ''' Checks if the device supports feeder (ADF).  It does this by inspecting
    ''' the Document Handling Select property (3086).  Bit 0 indicates ADF.
    ''' </summary>
    Private Function DeviceSupportsFeeder(device As WIA.Device) As Boolean
        For Each prop As WIA.Property In device.Properties
            If prop.PropertyID = 3086 Then ' WIA_DPS_DOCUMENT_HANDLING_SELECT
                ' Only bit 0 is tested. For example, 3 And 1 = 1 means feeder, and 2 And 1 = 0
                ' means no feeder.
                Return (CInt(prop.Value) And 1) = 1
            End If
        Next
        ' A device without this property is treated as having no feeder.
        Return False
    End Function

    ''' <summary>
    ''' Acquire images from the feeder.  Loops until no more pages.  This handles
    ''' devices where the first item is a feeder that can hold multiple pages.
    ''' </summary>
    Private Sub AcquireFromFeeder(device As WIA.Device,
                                  dialog As WIA.CommonDialog,
                                  tempImages As List(Of String))
        If device.Items Is Nothing OrElse device.Items.Count = 0 Then
            Return
        End If

        Dim item As WIA.Item = device.Items(1)

        Dim pagesScanned As Integer = 1

        While True
            Try
                ' This loop has no page limit. Only a Nothing image or an exception stops it.
                Dim image = CType(dialog.ShowTransfer(item, "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}", False), WIA.ImageFile)
                If image Is Nothing Then
                    Exit While
                End If

                ' A new GUID per page keeps file names distinct across pages and across scans.
                ' Any leftover file at the path is removed before saving.
                Dim tmp As String = Path.Combine(Path.GetTempPath(), $"velveria_wia_page_{Guid.NewGuid():N}.jpg")
                If File.Exists(tmp) Then
                    File.Delete(tmp)
                End If
                image.SaveFile(tmp)
                tempImages.Add(tmp)
                pagesScanned += 1
            Catch ex As Exception
                ' Probably no more pages in the feeder.
                Exit While
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Acquires a single page directly via the WIA dialog.  This will display a modal
    ''' interface depending on device configuration (resolution, bit depth, etc.).
    ''' </summary>
    Private Sub AcquireSinglePage(device As WIA.Device,
                                  dialog As WIA.CommonDialog,
                                  tempImages As List(Of String))
        ' CancelError:=False makes a cancelled dialog return Nothing instead of throwing.
        ' AlwaysSelectDevice shows the device picker, and the device argument is not passed
        ' into this call.
        Dim image As WIA.ImageFile = dialog.ShowAcquireImage(
        DeviceType:=WIA.WiaDeviceType.ScannerDeviceType,
        Intent:=WIA.WiaImageIntent.GrayscaleIntent,
        Bias:=WIA.WiaImageBias.MinimizeSize,
        FormatID:="{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}",
        AlwaysSelectDevice:=True,
        UseCommonUI:=True,
        CancelError:=False)

        If image IsNot Nothing Then
            Dim tmp As String = Path.Combine(Path.GetTempPath(),
                                  $"velveria_wia_single_{Guid.NewGuid():N}.jpg")
            If File.Exists(tmp) Then
                File.Delete(tmp)
            End If
            image.SaveFile(tmp)
            tempImages.Add(tmp)
        End If
    End Sub

End Class
