' Scans pages from WIA scanners into PDF bytes or into image files. Entry points find a device by
' name or take the first one, try to switch it to its feeder, and then get pages in one of two
' ways. AcquireWithoutDialog pulls pages with no UI: the feeder loop first, then one direct
' transfer. The WIA common dialog takes a single page. Each page is saved to a uniquely named temp
' file and added to a list the caller owns. The PDF paths pass that list to PdfHelper and then
' delete the files, while ScanDocument leaves them for its caller.
Imports System
Imports System.Collections.Generic
Imports System.IO

Partial Public Class WiaScannerService
    ''' <summary>
    ''' Keeps the interface's one-argument form and defaults to Batch, so no dialog is shown.
    ''' </summary>
    Public Function ScanToPdf(scannerName As String) As Byte()
        Return ScanToPdf(scannerName, ScanMode.Batch)
    End Function

    Public Function ScanToPdf(scannerName As String, mode As ScanMode) As Byte()
        Dim device = GetWiaDevice(scannerName)
        If device Is Nothing Then
            Throw New Exception("WIA scanner not found.")
        End If

        Dim dialog As New WIA.CommonDialog()

        Dim tempImages As New List(Of String)()
        Try
            ' Feeder selection is best effort: a device that lacks property 3088 or rejects the
            ' value can still scan, for example through the single direct transfer.
            Try
                ConfigureFeeder(device)
            Catch
            End Try

            Select Case mode
                Case ScanMode.Batch
                    AcquireWithoutDialog(device, dialog, tempImages)

                ' Any mode other than Batch, including undefined enum values, takes the dialog
                ' path.
                Case Else
                    AcquireSinglePageInteractive(device, dialog, tempImages)

            End Select

            ' Batch already throws on zero pages inside AcquireWithoutDialog; this check matters
            ' for the interactive path, where a cancelled dialog adds nothing.
            If tempImages.Count = 0 Then
                Throw New Exception("WIA scanning did not return any images.")
            End If

            Return PdfHelper.CreatePdfFromImages(tempImages)

        Catch ex As Exception
            ' Wraps failures raised inside the Try, including the empty-result ones, so a message
            ' reads like "Error during WIA scanning: WIA scanning did not return any images.";
            ' device-not-found is thrown earlier and stays unwrapped.
            Throw New Exception("Error during WIA scanning: " & ex.Message, ex)
        Finally
            ' Runs on success or failure; each delete error is swallowed so cleanup never replaces
            ' the returned bytes or the original exception.
            For Each tempFile In tempImages
                Try
                    If File.Exists(tempFile) Then File.Delete(tempFile)
                Catch
                End Try
            Next
        End Try
    End Function

    ''' <summary>
    ''' Optionally applies resolution and colour settings, then takes one image through the WIA
    ''' dialog and returns it both as the saved file's bytes and as a one-page PDF.
    ''' </summary>
    Public Function ScanPhoto(scannerName As String, settings As ScanSettingsDto) As ScanPhotoResult
        Dim device = GetWiaDevice(scannerName)
        If device Is Nothing Then
            Throw New Exception("WIA scanner not found for photo scan.")
        End If

        Dim dialog As New WIA.CommonDialog()

        ' Settings errors are ignored, for example a device with no items or a rejected property
        ' value, so the scan goes on with the device's current values.
        Try
            If settings IsNot Nothing Then
                ApplyWiaSettings(device, settings)
            End If
        Catch ex As Exception
        End Try

        Dim result As New ScanPhotoResult()
        ' With CancelError False, cancelling returns Nothing instead of raising, and the check
        ' below turns that into an exception.
        Dim image As WIA.ImageFile = dialog.ShowAcquireImage(
            DeviceType:=WIA.WiaDeviceType.ScannerDeviceType,
            Intent:=WIA.WiaImageIntent.UnspecifiedIntent,
            Bias:=WIA.WiaImageBias.MinimizeSize,
            FormatID:="{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}",
            AlwaysSelectDevice:=True,
            UseCommonUI:=True,
            CancelError:=False)

        If image Is Nothing Then
            Throw New Exception("Scan was cancelled or returned no image.")
        End If

        ' Fresh Guids keep names unique across calls, so concurrent scans do not overwrite each
        ' other's files.
        Dim tempJpgPath As String = Path.Combine(Path.GetTempPath(),
                                  $"velveria_photo_{Guid.NewGuid():N}.jpg")
        Dim tempPdfPath As String = Path.Combine(Path.GetTempPath(),
                                  $"velveria_photo_{Guid.NewGuid():N}.pdf")
        Try
            If File.Exists(tempJpgPath) Then File.Delete(tempJpgPath)
            image.SaveFile(tempJpgPath)
            result.ImageBytes = File.ReadAllBytes(tempJpgPath)

            ' The PDF is built from the file on disk, so the JPG must still exist here; the
            ' Finally block deletes it only afterwards.
            result.PdfBytes = PdfHelper.CreatePdfFromImages(New List(Of String) From {tempJpgPath})
            Return result
        Finally
            Try
                If File.Exists(tempJpgPath) Then File.Delete(tempJpgPath)
            Catch
            End Try
            Try
                If File.Exists(tempPdfPath) Then File.Delete(tempPdfPath)
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Calls ShowTransfer on the first item again and again, saving each page, until it returns
    ''' Nothing or throws; unlike AcquireFromFeeder it has no page cap and no status check.
    ''' </summary>
    Private Sub AcquireFromFeederX(device As WIA.Device,
                           dialog As WIA.CommonDialog,
                           tempImages As List(Of String))
        ' WIA collections are 1-based, so Items(1) is the first item; the empty check keeps that
        ' index valid.
        If device.Items Is Nothing OrElse device.Items.Count = 0 Then
            Return
        End If

        ' we know which item is the scanner path from previous test (Canon N650u is .Items(1))
        Dim item As WIA.Item = device.Items(1)

        While True
            ' Try to transfer one page
            Try
                Dim image As WIA.ImageFile = dialog.ShowTransfer(item, "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}", False)

                If image Is Nothing Then
                    Exit While ' end of feeder
                End If

                ' Save to temp file
                Dim tempPath As String = Path.Combine(Path.GetTempPath(),
                                              $"velveria_wia_page_{Guid.NewGuid():N}.jpg")
                If File.Exists(tempPath) Then File.Delete(tempPath)
                image.SaveFile(tempPath)
                tempImages.Add(tempPath)

                ' Continue trying to transfer more pages
                Continue While

            Catch ex As Exception
                Exit While
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Transfers feeder pages one by one and stops on Nothing, on any transfer error, after 50
    ''' pages, or when the document-handling status no longer has bit 0 set.
    ''' </summary>
    Private Sub AcquireFromFeeder(device As WIA.Device,
                              dialog As WIA.CommonDialog,
                              tempImages As List(Of String))
        If device.Items Is Nothing OrElse device.Items.Count = 0 Then
            Return
        End If

        Dim item As WIA.Item = device.Items(1)

        ' Document Handling Status property (3087)
        Dim docStatusProp As WIA.Property = Nothing
        ' When no status property 3087 exists, only the other stop conditions apply.
        For Each p As WIA.Property In device.Properties
            If p.PropertyID = 3087 Then ' WIA_DPS_DOCUMENT_HANDLING_STATUS
                docStatusProp = p
                Exit For
            End If
        Next

        Dim pagesScanned As Integer = 0
        For pageNum As Integer = 1 To 50 ' max pages failsafe
            Try
                Dim image = CType(dialog.ShowTransfer(item, "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}", False), WIA.ImageFile)
                If image Is Nothing Then Exit For

                Dim tmp As String = Path.Combine(Path.GetTempPath(),
                                          $"velveria_wia_page_{Guid.NewGuid():N}.jpg")
                If File.Exists(tmp) Then File.Delete(tmp)
                image.SaveFile(tmp)
                tempImages.Add(tmp)

                ' Checked after the page is saved, so the page just transferred is kept even if
                ' the status reports an empty feeder; for example 5 (binary 101) continues and 4
                ' (binary 100) stops.
                If docStatusProp IsNot Nothing Then
                    Dim s As Integer = CInt(docStatusProp.Value)
                    If (s And 1) <> 1 Then Exit For
                End If

            Catch ex As Exception
                Exit For
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Makes one transfer from the first item with no UI; a Nothing result or any error leaves the
    ''' list unchanged, and the caller detects that.
    ''' </summary>
    Private Sub AcquireSinglePageHeadless(device As WIA.Device,
                                          dialog As WIA.CommonDialog,
                                          tempImages As List(Of String))
        If device.Items Is Nothing OrElse device.Items.Count = 0 Then
            Return
        End If

        ' Use the first item (flatbed usually)
        Dim item As WIA.Item = device.Items(1)

        Try
            Dim image As WIA.ImageFile = CType(
                dialog.ShowTransfer(item, "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}", False),
                WIA.ImageFile)

            If image Is Nothing Then
                Return
            End If

            Dim tempPath As String = Path.Combine(Path.GetTempPath(),
                                                  $"velveria_wia_single_{Guid.NewGuid():N}.jpg")
            If File.Exists(tempPath) Then File.Delete(tempPath)
            image.SaveFile(tempPath)
            tempImages.Add(tempPath)
        Catch
            ' ignore, no page
        End Try
    End Sub

    ''' <summary>
    ''' Shows the WIA acquire dialog for one page; a cancel adds nothing to the list.
    ''' </summary>
    Private Sub AcquireSinglePageInteractive(device As WIA.Device,
                                             dialog As WIA.CommonDialog,
                                             tempImages As List(Of String))
        Dim image As WIA.ImageFile = dialog.ShowAcquireImage(
            DeviceType:=WIA.WiaDeviceType.ScannerDeviceType,
            Intent:=WIA.WiaImageIntent.UnspecifiedIntent,
            Bias:=WIA.WiaImageBias.MinimizeSize,
            FormatID:="{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}",
            AlwaysSelectDevice:=True,
            UseCommonUI:=True,
            CancelError:=False)

        If image IsNot Nothing Then
            Dim tempPath As String = Path.Combine(Path.GetTempPath(),
                                  $"velveria_wia_interactive_{Guid.NewGuid():N}.jpg")
            If File.Exists(tempPath) Then File.Delete(tempPath)
            image.SaveFile(tempPath)
            tempImages.Add(tempPath)
        End If
    End Sub


    ''' <summary>
    ''' Returns False when property 3086 is absent; a value of 3 has bit 0 set and gives True, while
    ''' 2 gives False.
    ''' </summary>
    Private Function DeviceSupportsFeeder(device As WIA.Device) As Boolean
        For Each prop As WIA.Property In device.Properties
            If prop.PropertyID = 3086 Then ' WIA_DPS_DOCUMENT_HANDLING_SELECT
                Return (CInt(prop.Value) And 1) = 1 ' bit 0 = feeder (ADF)
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Connects the WIA device whose name matches, ignoring case; Nothing when none does.
    ''' </summary>
    Protected Function GetWiaDevice(scannerName As String) As WIA.Device
        ' Walks every enumerated WIA device and connects the first name match, so duplicate names
        ' resolve in enumeration order.
        For Each info As WIA.DeviceInfo In New WIA.DeviceManager().DeviceInfos
            If String.Equals(CStr(info.Properties("Name").Value), scannerName, StringComparison.OrdinalIgnoreCase) Then
                Return info.Connect()
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Selects the feeder (WIA_DPS_DOCUMENT_HANDLING_SELECT, 3088: bit 0 feeder, bit 2 duplex).
    ''' </summary>
    Protected Sub ConfigureFeeder(device As WIA.Device, Optional duplex As Boolean = False)
        ' duplex True writes 5 (bits 0 and 2), otherwise 1; a missing property throws, which
        ' ScanToPdf catches but ScanDocument does not.
        device.Properties(3088).Value = If(duplex, 5, 1)
    End Sub

    ''' <summary>
    ''' Sets the scanning item's resolution (6147, 6148) and colour intent (6146: 1 colour,
    ''' 2 gray, 4 black and white) from the request's settings; what is not given is left as is.
    ''' </summary>
    Private Sub ApplyWiaSettings(device As WIA.Device, settings As ScanSettingsDto)
        Dim item As WIA.Item = device.Items(1)
        ' Both properties get the same value, for example 300 each; a null resolution changes
        ' neither.
        If settings.resolution.HasValue Then
            item.Properties(6147).Value = settings.resolution.Value
            item.Properties(6148).Value = settings.resolution.Value
        End If
        ' A null colorMode becomes empty and matches no case, and lower-casing makes "Gray" select
        ' 2 just as "gray" does.
        Select Case If(settings.colorMode, String.Empty).ToLowerInvariant()
            Case "color"
                item.Properties(6146).Value = 1
            Case "gray"
                item.Properties(6146).Value = 2
            Case "bw"
                item.Properties(6146).Value = 4
        End Select
    End Sub

    ''' <summary>
    ''' Lists the name of every enumerated device; these names are what GetWiaDevice matches
    ''' against.
    ''' </summary>
    Public Function GetScannerDevices() As IList(Of ScannerDeviceInfo)
        Dim devices As New List(Of ScannerDeviceInfo)()
        For Each info As WIA.DeviceInfo In New WIA.DeviceManager().DeviceInfos
            devices.Add(New ScannerDeviceInfo With {.Name = CStr(info.Properties("Name").Value)})
        Next
        Return devices
    End Function

    ''' <summary>
    ''' Scans the first WIA device's feeder (one side or both) without a dialog; its pages stay
    ''' as image files for the caller.
    ''' </summary>
    Public Function ScanDocument(documentType As String, Optional twoSides As Boolean = False) As ScanResultInfo
        ' Takes the first enumerated device, whatever its name.
        Dim first = New WIA.DeviceManager().DeviceInfos.Cast(Of WIA.DeviceInfo)().FirstOrDefault()
        If first Is Nothing Then
            Throw New Exception("WIA scanner not found.")
        End If

        Dim device = first.Connect()
        Dim pages As New List(Of String)()
        ' Unlike the PDF path, feeder setup is not guarded here, so its failure ends the scan.
        ConfigureFeeder(device, twoSides)
        ' AcquireWithoutDialog throws when no page arrives, so a returned result holds at least
        ' one path; these files are not deleted here.
        AcquireWithoutDialog(device, New WIA.CommonDialog(), pages)
        Return New ScanResultInfo With {.DocumentType = documentType, .PagePaths = pages}
    End Function

    ''' <summary>
    ''' Feeder first, then one direct transfer from the first item; throws when neither gives a page.
    ''' </summary>
    Private Sub AcquireWithoutDialog(device As WIA.Device, dialog As WIA.CommonDialog, tempImages As List(Of String))
        ' Tries the feeder only when bit 0 of property 3086 is set; a device without a feeder or
        ' whose feeder yields nothing falls back to one direct transfer.
        If DeviceSupportsFeeder(device) Then
            AcquireFromFeeder(device, dialog, tempImages)
        End If

        If tempImages.Count = 0 Then
            AcquireSinglePageHeadless(device, dialog, tempImages)
        End If

        If tempImages.Count = 0 Then
            Throw New Exception("WIA scanning did not return any images.")
        End If
    End Sub

End Class
