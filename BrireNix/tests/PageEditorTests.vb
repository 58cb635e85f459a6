Imports System.Reflection

''' <summary>The page editor and the priority toggle, through the form's own buttons.</summary>
Public Class PageEditorTests
    Implements IDisposable

    Private ReadOnly _form As MainForm
    Private ReadOnly _messages As New List(Of String)()
    ''' <summary>
    ''' Created with DialogResult.Yes, and the tests read the message texts back from _messages; the
    ''' delete test pauses it so that a No answerer can take its place.
    ''' </summary>
    Private ReadOnly _answering As Timer

    Public Sub New()
        ' The "=3" is what the tests' three-page counts rest on, such as "Scanned 3 page(s)." and
        ' "Page 3 of 3" after one scan.
        Scanners("Alpha=3")
        _form = OpenAgent()
        _answering = AnswerMessageBoxes(DialogResult.Yes, _messages)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _answering.Dispose()
        CloseAgent(_form)
    End Sub

    Private Function PagePaths() As List(Of String)
        ' Returns the form's own private list, not a copy, so a caller that keeps it sees later
        ' edits; ScanAndSelect copies it to get a before-snapshot.
        Return CType(GetType(MainForm).GetField("_pagePaths", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_form), List(Of String))
    End Function

    Private Function Current() As Integer
        ' The selected page, counted from 0.
        Return CInt(GetType(MainForm).GetField("_currentPageIndex", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_form))
    End Function

    ''' <summary>Scans the three sheets with the scan button and selects a page by its thumbnail.</summary>
    Private Function ScanAndSelect(page As Integer) As List(Of String)
        ' A second scan replaces the document rather than adding to it: the rotate test still
        ' finds three pages after scanning twice.
        _form._scanButton.PerformClick()
        Dim thumb = _form._thumbPanel.Controls(page)
        ' OnClick is protected and a thumbnail has no PerformClick, so it is invoked by reflection
        ' to raise the Click that a user's click would.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(thumb, {EventArgs.Empty})
        ' Confirms the selection took before any button acts on it.
        Assert.Equal(page, Current())
        Return PagePaths().ToList()
    End Function

    Private Sub AssertShown(expected As List(Of String))
        ' The path list and the thumbnail panel must agree, one thumbnail per path, after every
        ' edit.
        Assert.Equal(expected, PagePaths())
        Assert.Equal(expected.Count, _form._thumbPanel.Controls.Count)
    End Sub

    <Fact>
    Public Sub LoadWritesTheLoggingAndUserLines()
        Assert.Contains("Logging started.", _form.memoLog.Text)
        Assert.Contains("UserLoginInfo after MainForm_Load: Not logged in", _form.memoLog.Text)
        ' The load lines exist before any scan; the scan then adds its own two.
        ScanAndSelect(0)
        Assert.Contains("] Document scan via TWAIN succeeded.", _form.memoLog.Text)
        Assert.Contains("Scanned 3 page(s).", _form.memoLog.Text)
    End Sub

    <Fact>
    Public Sub DuplicateInsertsACopyAfterThePage()
        Dim before = ScanAndSelect(1)
        ' With index 1 selected, [p0, p1, p2] becomes [p0, p1, copy, p2]: the copy sits right
        ' after its page, has the same bytes under a new path, and becomes the selection at index
        ' 2.
        _form._btnDuplicatePage.PerformClick()
        Dim after = PagePaths()
        AssertShown(after)
        Assert.Equal({before(0), before(1), after(2), before(2)}, after)
        Assert.Equal(File.ReadAllBytes(before(1)), File.ReadAllBytes(after(2)))
        Assert.Equal(2, Current())
    End Sub

    <Fact>
    Public Sub DeleteAsksAndRemovesThePageAndItsFile()
        Dim before = ScanAndSelect(2)
        ' The Yes answerer is paused so that the No answerer, which records into the same list,
        ' answers the first confirmation, and the page must stay.
        _answering.Stop()
        Using AnswerMessageBoxes(DialogResult.No, _messages)
            _form._btnDeletePage.PerformClick()
        End Using
        AssertShown(before)
        _answering.Start()
        _form._btnDeletePage.PerformClick()
        ' Both confirmations are recorded, and "Page 3 of 3" counts from 1 where Current counts
        ' from 0.
        Assert.Equal({"Delete this page? (Page 3 of 3)", "Delete this page? (Page 3 of 3)"}, _messages)
        AssertShown({before(0), before(1)}.ToList())
        Assert.False(File.Exists(before(2)))
        ' Deleting the last page moves the selection to the page before it.
        Assert.Equal(1, Current())
    End Sub

    <Fact>
    Public Sub RotateTurnsThePageEitherWay()
        Dim pages = ScanAndSelect(0)
        ' A quarter turn swaps width and height, so the 60x40 result means the sheet was 40 wide
        ' and 60 tall; (55, 3) lies near the new top right.
        _form._btnRotateClockwise.PerformClick()
        Using page As New Bitmap(pages(0))
            Assert.Equal(New Size(60, 40), page.Size)
            Assert.True(page.GetPixel(55, 3).GetBrightness() < 0.2, "clockwise takes the top-left mark to the top right")
        End Using
        ' This scan replaces the page rotated above, so the paths are read again before the second
        ' turn.
        ScanAndSelect(1)
        pages = PagePaths()
        _form._btnRotateCounterClockwise.PerformClick()
        Using page As New Bitmap(pages(1))
            Assert.Equal(New Size(60, 40), page.Size)
            Assert.True(page.GetPixel(3, 35).GetBrightness() < 0.2, "counter-clockwise takes the top-left mark to the bottom left")
        End Using
        AssertShown(pages)
    End Sub

    <Fact>
    Public Sub MoveUpAndDownSwapPagesAndFollowThem()
        Dim before = ScanAndSelect(1)
        ' Moves carry the selection along: from index 1, up gives [b1, b0, b2] at 0; two downs
        ' then give [b0, b1, b2] at 1 and [b0, b2, b1] at 2.
        _form._btnMovePageUp.PerformClick()
        AssertShown({before(1), before(0), before(2)}.ToList())
        Assert.Equal(0, Current())
        _form._btnMovePageDown.PerformClick()
        _form._btnMovePageDown.PerformClick()
        AssertShown({before(0), before(2), before(1)}.ToList())
        Assert.Equal(2, Current())
    End Sub

    <Fact>
    Public Sub EdgesAndAnEmptyDocumentOnlyShowTheirMessages()
        ' With nothing scanned, each of the six buttons only shows a message, and only the text
        ' before each message's first carriage return is compared.
        For Each button In {_form._btnDuplicatePage, _form._btnDeletePage, _form._btnRotateClockwise,
                            _form._btnRotateCounterClockwise, _form._btnMovePageUp, _form._btnMovePageDown}
            button.PerformClick()
        Next
        Assert.Equal({"No pages in document.", "No pages to delete.", "No pages to rotate.", "No pages to rotate.",
                      "No pages to move.", "No pages to move."}, _messages.Select(Function(m) m.Split(ChrW(13))(0)))
        _messages.Clear()

        Dim pages = ScanAndSelect(0)
        ' Moving the first page up and the last page down are both refused with two-line messages,
        ' and the order stays as it was.
        _form._btnMovePageUp.PerformClick()
        ScanAndSelect(2)
        pages = PagePaths()
        _form._btnMovePageDown.PerformClick()
        Assert.Equal({"Cannot move first page up." & vbCrLf & "This is already page 1.",
                      "Cannot move last page down." & vbCrLf & "This is already page 3."}, _messages)
        AssertShown(pages)
    End Sub

    <Fact>
    Public Sub PriorityIsForASignedInAdminOnly()
        ' Signed out, and then signed in as type "3", both clicks are refused and the mode stays
        ' OFF.
        _form._btnPriorityMode.PerformClick()
        _form.UserSessionInfo = New UserSessionInfo With {.IsLoggedIn = True, .DisplayName = "Dana", .UserType = "3"}
        _form._btnPriorityMode.PerformClick()
        Assert.Equal({"You must be logged in to change scan mode.", "Only admin users can change scan mode."}, _messages)
        Assert.Equal(" Priority OFF ", _form._btnPriorityMode.Text)

        ' Type "15" is let through, and switching ON and back OFF logs the user's name, recolours
        ' the scan button while ON, and adds no message box, so the count stays at 2.
        _form.UserSessionInfo.UserType = "15"
        _form._btnPriorityMode.PerformClick()
        Assert.Equal(" Priority ON ", _form._btnPriorityMode.Text)
        Assert.Equal(Color.FromArgb(180, 60, 60), _form._scanButton.BackColor)
        Assert.Contains("Priority scan mode is now ON (only priority commands accepted). User: Dana", _form.memoLog.Text)
        _form._btnPriorityMode.PerformClick()
        Assert.Equal(" Priority OFF ", _form._btnPriorityMode.Text)
        Assert.Contains("Priority scan mode is now OFF. User: Dana", _form.memoLog.Text)
        Assert.Equal(2, _messages.Count)
    End Sub
End Class
