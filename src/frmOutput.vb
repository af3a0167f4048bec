''' <summary>
''' An output window whose single button acts as Cancel while work runs and as Close otherwise.
''' FlagProcessing sets the caption and the mode together. A click then either signals
''' cancelCloseFlag or closes the form, and each text change scrolls the box to its end.
''' </summary>
Public Class frmOutput
    Private processingFlag As Boolean
    Private Sub tbxOutputArea_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxOutputArea.TextChanged
        With Me.tbxOutputArea
            'Place cursor at end and scroll to caret (bottom of ctrl)
            .Select(.Text.Length, 0)
            .ScrollToCaret()
        End With
        Refresh()
    End Sub
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelClose.Click
        If processingFlag Then
            ' This only signals the flag; while processing is flagged, the form stays open.
            cancelCloseFlag.Set()
        Else
            Me.Close()

        End If
    End Sub
    Friend Sub FlagProcessing(ByVal flag As Boolean)
        If flag Then Me.btnCancelClose.Text = "Cancel" Else Me.btnCancelClose.Text = "Close"
        processingFlag = flag
    End Sub
End Class
