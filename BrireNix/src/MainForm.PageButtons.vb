Imports System.Windows.Forms

' ═══════════════════════════════════════════════════════════════
' Page editor click handlers
' ═══════════════════════════════════════════════════════════════

Partial Public Class MainForm

    ' ─────────────────────────────────────────────────────────────
    ' 📄 DUPLICATE PAGE
    ' ─────────────────────────────────────────────────────────────
    Private Sub _btnDuplicatePage_Click(sender As Object, e As EventArgs)

        ' Check if there are pages
        If _pagePaths Is Nothing OrElse _pagePaths.Count = 0 Then
            ' OrElse stops before Count is read, so a Nothing list reaches the message instead of
            ' throwing.
            MessageBox.Show("No pages in document." & vbCrLf &
                       "Current pages = 0",
                       "Error",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Warning)
            Return
        End If

        ' The index must lie in 0 to Count - 1; it is -1 when no page has been selected yet.
        If _currentPageIndex < 0 OrElse _currentPageIndex >= _pagePaths.Count Then
            MessageBox.Show("Invalid page selected.",
                       "Error",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Warning)
            Return
        End If

        ' Duplicate the page
        ImageRotationHelper.DuplicatePage(_pagePaths(_currentPageIndex), _pagePaths, _currentPageIndex)

        ' Check if _thumbPanel exists
        If _thumbPanel IsNot Nothing AndAlso Not _thumbPanel.IsDisposed Then
            ' RefreshThumbnails rebuilds every thumbnail from the list and reselects the current
            ' index, which still names the original page at this point.
            RefreshThumbnails(_thumbPanel)
        End If

        ' Select next page
        If _currentPageIndex + 1 < _pagePaths.Count Then
            ' The copy sits at index + 1 and the count has grown by one, so this test holds; for
            ' example with 3 pages and index 2, the copy goes to 3, Count is 4, and page 3 is
            ' selected.
            _currentPageIndex += 1
            SelectPage(_currentPageIndex)
        Else
            _currentPageIndex = _pagePaths.Count - 1
            SelectPage(_currentPageIndex)
        End If

        ' Written to the form log, not shown to the user.
        LogInfo("✅ Page duplicated successfully.")

    End Sub

    ' ─────────────────────────────────────────────────────────────
    ' 🗑️ DELETE PAGE
    ' ─────────────────────────────────────────────────────────────
    Private Sub _btnDeletePage_Click(sender As Object, e As EventArgs)
        ' Check current state
        If _pagePaths Is Nothing OrElse _pagePaths.Count = 0 Then
            ' Same preconditions as duplicate: a non-empty list and an index in range.
            MessageBox.Show("No pages to delete." & vbCrLf &
                       "Current pages = 0",
                       "Error",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Warning)
            Return
        End If

        If _currentPageIndex < 0 OrElse _currentPageIndex >= _pagePaths.Count Then
            MessageBox.Show("No page selected for deletion.",
                       "Error",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Warning)
            Return
        End If

        ' Confirm deletion
        Dim result As DialogResult = MessageBox.Show(
        $"Delete this page? (Page {_currentPageIndex + 1} of {_pagePaths.Count})",
        "Confirm Deletion",
        MessageBoxButtons.YesNo,
        MessageBoxIcon.Warning)

        ' Any answer other than No goes on to delete the page's file, which is removed from disk
        ' and not only from the list.
        If result = DialogResult.No Then Return

        ' Delete the page
        ImageRotationHelper.DeletePage(_pagePaths(_currentPageIndex), _pagePaths)

        ' Check if _thumbPanel exists
        If _thumbPanel IsNot Nothing AndAlso Not _thumbPanel.IsDisposed Then
            ' After the removal the index names the page that slid into its place, or one past the
            ' end when the last page was deleted, so no thumbnail may be marked until the clamp
            ' below.
            RefreshThumbnails(_thumbPanel)
        End If

        ' Select next page
        If _pagePaths.Count > 0 Then
            ' Clamp to the new last page: deleting index 2 of 3 pages leaves 2 pages and selects
            ' index 1; deleting a middle page keeps the index, so the next page becomes current.
            If _currentPageIndex >= _pagePaths.Count Then
                _currentPageIndex = _pagePaths.Count - 1
            End If
            ' When the last remaining page is deleted, this block is skipped and the index stays
            ' as it was, but the empty-list check stops later clicks.
            SelectPage(_currentPageIndex)
        End If

        LogInfo("✅ Page deleted successfully.")

    End Sub

    ' ─────────────────────────────────────────────────────────────
    ' 🔄 ROTATE CLOCKWISE
    ' ─────────────────────────────────────────────────────────────
    Private Sub _btnRotateClockwise_Click(sender As Object, e As EventArgs)
        ' Check if there are pages
        If _pagePaths Is Nothing OrElse _pagePaths.Count = 0 Then
            ' Same preconditions as the other page actions.
            MessageBox.Show("No pages to rotate." & vbCrLf &
                       "Current pages = 0",
                       "Error",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Warning)
            Return
        End If

        If _currentPageIndex < 0 OrElse _currentPageIndex >= _pagePaths.Count Then
            MessageBox.Show("No page selected for rotation.",
                       "Error",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Warning)
            Return
        End If

        ' The image file is rewritten in place and the page list is unchanged, so the selection
        ' stays on the same page.
        ImageRotationHelper.RotateClockwise(_pagePaths(_currentPageIndex))

        ' Check if _thumbPanel exists
        If _thumbPanel IsNot Nothing AndAlso Not _thumbPanel.IsDisposed Then
            ' Thumbnails are re-read from disk, which is what makes the turned image appear.
            RefreshThumbnails(_thumbPanel)
        End If

        LogInfo("✅ Page rotated clockwise.")

    End Sub

    ' ─────────────────────────────────────────────────────────────
    ' 🔄 ROTATE COUNTER-CLOCKWISE
    ' ─────────────────────────────────────────────────────────────
    Private Sub _btnRotateCounterClockwise_Click(sender As Object, e As EventArgs)

        If _pagePaths Is Nothing OrElse _pagePaths.Count = 0 Then
            ' Same checks as the clockwise handler.
            MessageBox.Show("No pages to rotate." & vbCrLf &
                       "Current pages = 0",
                       "Error",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Warning)
            Return
        End If

        If _currentPageIndex < 0 OrElse _currentPageIndex >= _pagePaths.Count Then
            MessageBox.Show("No page selected for rotation.",
                       "Error",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Warning)
            Return
        End If

        ' Rewrites the file turned the other way; list order and selection are untouched.
        ImageRotationHelper.RotateCounterClockwise(_pagePaths(_currentPageIndex))

        If _thumbPanel IsNot Nothing AndAlso Not _thumbPanel.IsDisposed Then
            ' Rebuilds thumbnails from disk so the new orientation shows.
            RefreshThumbnails(_thumbPanel)
        End If

        LogInfo("✅ Page rotated counter-clockwise.")

    End Sub

    ' ─────────────────────────────────────────────────────────────
    ' ⬆️ MOVE PAGE UP
    ' ─────────────────────────────────────────────────────────────
    Private Sub _btnMovePageUp_Click(sender As Object, e As EventArgs)

        If _pagePaths Is Nothing OrElse _pagePaths.Count = 0 Then
            ' A non-empty list is required before the index is looked at.
            MessageBox.Show("No pages to move." & vbCrLf &
                       "Current pages = 0",
                       "Error",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Warning)
            Return
        End If

        If _currentPageIndex < 0 OrElse _currentPageIndex = 0 Then
            ' Index 0 cannot move up, and a negative index means no page is selected; both get the
            ' same message.
            MessageBox.Show("Cannot move first page up." & vbCrLf &
                       "This is already page 1.",
                       "Error",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Warning)
            Return
        End If

        ' MoveUp swaps the page with the one before it and decrements the index through ByRef, so
        ' the selection follows it: at index 2, pages 1 and 2 swap and the index becomes 1.
        ImageRotationHelper.MoveUp(_pagePaths(_currentPageIndex), _pagePaths, _currentPageIndex)

        If _thumbPanel IsNot Nothing AndAlso Not _thumbPanel.IsDisposed Then
            RefreshThumbnails(_thumbPanel)
        End If
        ' The refresh reselected the old index, so SelectPage is called again to mark the page at
        ' its new position.
        SelectPage(_currentPageIndex)
        LogInfo("✅ Page moved up.")

    End Sub

    ' ─────────────────────────────────────────────────────────────
    ' ⬇️ MOVE PAGE DOWN
    ' ─────────────────────────────────────────────────────────────
    Private Sub _btnMovePageDown_Click(sender As Object, e As EventArgs)

        If _pagePaths Is Nothing OrElse _pagePaths.Count = 0 Then
            ' A non-empty list is required before the index is looked at.
            MessageBox.Show("No pages to move." & vbCrLf &
                       "Current pages = 0",
                       "Error",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Warning)
            Return
        End If

        ' The index must be at most Count - 2: with 4 pages, index 3 is refused and the message
        ' names page 4.
        If _currentPageIndex < 0 OrElse _currentPageIndex >= _pagePaths.Count - 1 Then
            MessageBox.Show("Cannot move last page down." & vbCrLf &
                       $"This is already page {_pagePaths.Count}.",
                       "Error",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Warning)
            Return
        End If

        ' MoveDown swaps with the following page and increments the index: at index 1, pages 1 and
        ' 2 swap and the index becomes 2.
        ImageRotationHelper.MoveDown(_pagePaths(_currentPageIndex), _pagePaths, _currentPageIndex)

        If _thumbPanel IsNot Nothing AndAlso Not _thumbPanel.IsDisposed Then
            RefreshThumbnails(_thumbPanel)
        End If
        ' Marks the moved page's thumbnail at its new index, after the refresh marked the old one.
        SelectPage(_currentPageIndex)
        LogInfo("✅ Page moved down.")

    End Sub

End Class
