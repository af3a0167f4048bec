''' <summary>
''' The main window: the XML options file, the output file and Run. PrepForRun opens the output
''' window and starts BackgroundWorker1, which does the run while the window shows the log.
''' </summary>
Public Class frm_Main
    Private Sub btnRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRun.Click
        outputFile = tbxOutputFile.Text
        PrepForRun(tbxXMLFile.Text)
    End Sub
    Friend Sub EnableRunButton(ByVal flag As Boolean)
        btnRun.Enabled = flag
    End Sub
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        RunProcess()
    End Sub
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        frmOut.FlagProcessing(False)
        EnableRunButton(True)
    End Sub
End Class
