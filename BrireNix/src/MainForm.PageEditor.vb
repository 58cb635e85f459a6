Imports System.IO
Imports DevExpress.XtraEditors

' The controls and members that the page buttons and the priority mode use: the page editor over a
' scanned document, the priority toggle, the signed-in user's line and the session's logging.
Partial Public Class MainForm

    ' The signed-in user; the sign-in stand-in signs in the user that the settings name.
    Friend UserSessionInfo As UserSessionInfo = SignInService.SignIn()

    ' The scanned document's pages (image files, in page order) and the selected page.
    Private _pagePaths As New List(Of String)()
    Private _currentPageIndex As Integer = -1

    Friend WithEvents _scanButton As SimpleButton
    Friend WithEvents _btnPriorityMode As SimpleButton
    Friend WithEvents _btnDuplicatePage As SimpleButton
    Friend WithEvents _btnDeletePage As SimpleButton
    Friend WithEvents _btnRotateClockwise As SimpleButton
    Friend WithEvents _btnRotateCounterClockwise As SimpleButton
    Friend WithEvents _btnMovePageUp As SimpleButton
    Friend WithEvents _btnMovePageDown As SimpleButton
    Friend _thumbPanel As FlowLayoutPanel
    Friend _userInfoLabel As LabelControl
    Private _settingsPanel As Panel
    Private _popupOverlay As Panel

    ' Named by the handlers but not part of this form; their uses check for Nothing.
    Private _logoPictureBox As Object
    Private _scannerListBox As ListBox
    Private _singleSidePopup, _doubleSidePopup, _singleSheet, _multiMulti, _idBookletBtn, _photoCenterBtn,
            _PhoneLineRockets, _SmartLineRockets, _SmartTechLineRockets, _HalalDeaL, _UploadFiles As SimpleButton

    ''' <summary>
    ''' Adds the page editor below the designer's controls, in a panel of its own docked at the
    ''' bottom of a form made that much taller.
    ''' </summary>
    Private Sub InitializePageEditor()
        Dim editor As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 240, .Padding = New Padding(8, 4, 8, 4)}
        _scanButton = PageButton(editor, "Scan Pages", AddressOf _scanButton_Click)
        _btnPriorityMode = PageButton(editor, " Priority OFF ", AddressOf _btnPriorityMode_Click)
        _userInfoLabel = New LabelControl() With {.AutoSize = True, .Margin = New Padding(8, 10, 3, 3)}
        editor.Controls.Add(_userInfoLabel)
        editor.SetFlowBreak(_userInfoLabel, True)
        _btnDuplicatePage = PageButton(editor, "Duplicate", AddressOf _btnDuplicatePage_Click)
        _btnDeletePage = PageButton(editor, "Delete", AddressOf _btnDeletePage_Click)
        _btnRotateClockwise = PageButton(editor, "Rotate ⟳", AddressOf _btnRotateClockwise_Click)
        _btnRotateCounterClockwise = PageButton(editor, "Rotate ⟲", AddressOf _btnRotateCounterClockwise_Click)
        _btnMovePageUp = PageButton(editor, "Move Up", AddressOf _btnMovePageUp_Click)
        _btnMovePageDown = PageButton(editor, "Move Down", AddressOf _btnMovePageDown_Click)
        editor.SetFlowBreak(_btnMovePageDown, True)
        _thumbPanel = New FlowLayoutPanel() With {.Size = New Size(ClientSize.Width - 24, 150), .AutoScroll = True, .BorderStyle = BorderStyle.FixedSingle}
        _settingsPanel = New Panel() With {.Visible = False}
        _popupOverlay = New Panel() With {.Visible = False}
        editor.Controls.AddRange({_thumbPanel, _settingsPanel, _popupOverlay})
        Controls.Add(editor)
        ClientSize = New Size(ClientSize.Width, ClientSize.Height + editor.Height)
    End Sub

    Private Function PageButton(editor As FlowLayoutPanel, text As String, onClick As EventHandler) As SimpleButton
        Dim button As New SimpleButton() With {.Text = text, .AutoSize = True}
        AddHandler button.Click, onClick
        editor.Controls.Add(button)
        Return button
    End Function

    ''' <summary>
    ''' Scans a document through the scanner service, of the pending request's document type where
    ''' there is one, and shows its pages with the first one selected.
    ''' </summary>
    Private Sub _scanButton_Click(sender As Object, e As EventArgs)
        Try
            Dim documentType = If(_pendingScanRequest IsNot Nothing, _pendingScanRequest.documentType, Nothing)
            Dim result = _scannerService.ScanDocument(documentType)
            _pagePaths = result.PagePaths
            RefreshThumbnails(_thumbPanel)
            SelectPage(0)
            LogInfo($"Scanned {_pagePaths.Count} page(s).")
        Catch ex As Exception
            LogInfo("Page scan failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>One thumbnail per page, in page order; a click on one selects its page.</summary>
    Private Sub RefreshThumbnails(panel As FlowLayoutPanel)
        For Each old As PictureBox In panel.Controls.Cast(Of PictureBox)().ToList()
            old.Image.Dispose()
            old.Dispose()
        Next
        For index = 0 To _pagePaths.Count - 1
            Dim thumb As New PictureBox() With {.Size = New Size(90, 120), .SizeMode = PictureBoxSizeMode.Zoom, .Tag = index}
            Using stream = File.OpenRead(_pagePaths(index)), page = Image.FromStream(stream)
                thumb.Image = New Bitmap(page, ThumbnailSize(page.Size))
            End Using
            AddHandler thumb.Click, Sub(s, args) SelectPage(CInt(CType(s, PictureBox).Tag))
            panel.Controls.Add(thumb)
        Next
        SelectPage(_currentPageIndex)
    End Sub

    Private Shared Function ThumbnailSize(page As Size) As Size
        Dim scale = Math.Min(90 / page.Width, 120 / page.Height)
        Return New Size(Math.Max(1, CInt(page.Width * scale)), Math.Max(1, CInt(page.Height * scale)))
    End Function

    ''' <summary>Makes the page the current one and marks its thumbnail.</summary>
    Private Sub SelectPage(index As Integer)
        _currentPageIndex = index
        For Each thumb As PictureBox In _thumbPanel.Controls
            thumb.BackColor = If(CInt(thumb.Tag) = index, Color.FromArgb(43, 87, 154), Color.Transparent)
            thumb.Padding = New Padding(If(CInt(thumb.Tag) = index, 3, 0))
        Next
    End Sub

    ''' <summary>Hands the scanner service's log lines on to the form's log, and opens it.</summary>
    Private Sub InitializeLogging()
        If _scannerService IsNot Nothing Then
            AddHandler _scannerService.Log, AddressOf LogInfo
        End If
        LogInfo("Logging started.")
    End Sub

End Class
