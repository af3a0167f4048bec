' Sends Trace output to a WinForms TextBox. Write and WriteLine pass each message through
' Control.Invoke, so TextAppend runs on the thread that owns the box even when another thread
' traces. When an append would reach MaxLength, the box is cleared to a notice first.
Imports System.Windows.Forms
Public Class TextBoxTraceListener
    Inherits TraceListener
    Private mtxtBox As TextBox
    Private TextChangerDeleg As New TextCallback(AddressOf TextAppend)
    Sub New(ByRef txtBox As TextBox)
        mtxtBox = txtBox
    End Sub
    Sub TextAppend(ByVal newText As String)
        ' For example, with MaxLength 100, 95 characters shown and a 5-character message, 100 >=
        ' 100, so the old text is replaced before the message is appended.
        If mtxtBox.Text.Length + newText.Length >= mtxtBox.MaxLength Then
            mtxtBox.Text = "Maximum length reached, previous output lost" & vbCrLf
        End If
        mtxtBox.Text &= newText
    End Sub
    Public Overrides Sub Write(ByVal message As String)
        mtxtBox.Invoke(TextChangerDeleg, message)
    End Sub
    Public Overrides Sub WriteLine(ByVal message As String)
        ' The message is indented by IndentLevel * IndentSize spaces and ends the line. Write adds
        ' no indent.
        mtxtBox.Invoke(TextChangerDeleg, Space(Me.IndentLevel * Me.IndentSize) & message & vbCrLf)
    End Sub
End Class
