Imports System.Reflection
Imports System.Xml.Serialization

''' <summary>
''' The main window as main() starts it with no arguments, driven by its own buttons.
''' </summary>
Public Class MainWindowTests

    ''' <summary>
    ''' Sets MainModule's non-public shared mainForm field to this form by reflection, since the
    ''' test cannot assign it directly; the options are reset first so state from another test is
    ''' not used.
    ''' </summary>
    Private Shared Function StartWindow(ByVal xml As String, ByVal output As String) As frm_Main
        opt = New ProgramOptions
        Dim form As New frm_Main
        GetType(MainModule).GetField("mainForm", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, form)
        form.Show()
        form.tbxXMLFile.Text = xml
        form.tbxOutputFile.Text = output
        Return form
    End Function

    ''' <summary>
    ''' Pumps the message loop while polling, because RunWorkerCompleted, which re-enables Run, is
    ''' raised on this UI thread only as messages are processed; the condition must hold within 60
    ''' seconds.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As DateTime = DateTime.Now.AddSeconds(60)
        While Not condition() AndAlso DateTime.Now < deadline
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Assert.True(condition())
    End Sub

    <Fact>
    Public Sub RunsInTheBackgroundWhileTheOutputWindowShowsTheLog()
        ' The relative paths such as example/config.xml resolve against the repository.
        Environment.CurrentDirectory = RepoDir
        Dim output As String = Path.Combine(NewDir(), "gui.csv")
        Dim form As frm_Main = StartWindow("example/config.xml", output)
        ' A second click checks that Run comes back enabled and the output window can be used
        ' again after Close.
        For Each runNumber As Integer In {1, 2}
            form.btnRun.PerformClick()
            ' Run is disabled as soon as it is clicked, while the worker is still going.
            Assert.False(form.btnRun.Enabled)
            Assert.Equal("Cancel", frmOut.btnCancelClose.Text)
            WaitFor(Function() form.btnRun.Enabled)
            Assert.Equal("Close", frmOut.btnCancelClose.Text)
            Assert.Contains("Tract composition saved to " & output, frmOut.tbxOutputArea.Text)
            ' 37 rows: the command-line run reads 38 blocks, and the outside block gets no tract.
            Assert.Equal(37, ReadResult(output).Count)
            frmOut.btnCancelClose.PerformClick()
            File.Delete(output)
        Next
        form.Close()
    End Sub

    <Fact>
    Public Sub CancelStopsTheRunAtItsNextCheck()
        Dim longRun As ProgramOptions = GetOptions(Path.Combine(RepoDir, "example", "config.xml"))
        ' So many runs that the job is still going when Cancel is clicked.
        longRun.NumberRuns = 100000
        longRun.InputPATFile = Path.Combine(RepoDir, "example", "zones.pat")
        longRun.InputAATFile = Path.Combine(RepoDir, "example", "zones.aat")
        Dim dir As String = NewDir()
        Using s As New FileStream(Path.Combine(dir, "long.xml"), FileMode.Create)
            Call New XmlSerializer(GetType(ProgramOptions)).Serialize(s, longRun)
        End Using
        Dim form As frm_Main = StartWindow(Path.Combine(dir, "long.xml"), Path.Combine(dir, "long.csv"))
        form.btnRun.PerformClick()
        ' Waiting for the second run's log line means Cancel lands in the middle of the job.
        WaitFor(Function() frmOut.tbxOutputArea.Text.Contains("Run 2"))
        frmOut.btnCancelClose.PerformClick()
        WaitFor(Function() form.btnRun.Enabled)
        Assert.Contains("Cancelling AZM run", File.ReadAllText(Path.Combine(dir, "long.log")))
        ' A cancelled job leaves its log but writes no result.
        Assert.False(File.Exists(Path.Combine(dir, "long.csv")))
        frmOut.Close()
        form.Close()
    End Sub

End Class
