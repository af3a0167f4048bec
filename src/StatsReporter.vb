' Computes summary statistics and scores over a Tracts collection and appends them to a file as
' one delimited row per subject. Initialise builds a dictionary of statistic names from the shared
' opt settings. WriteHeaders truncates the file and writes those names. Each CalcWriteStats call
' rebuilds the dictionary, fills it and appends the values. Headers and rows line up only while
' opt stays unchanged between these calls, because both follow the order in which keys were added.
Imports System.IO
Class StatsReporter
    Private mStatsDict As Dictionary(Of String, Double)
    Private mDelim As Char
    Private mFilename As String
    Sub New(ByVal Filename As String, ByVal Delimiter As Char)
        mDelim = Delimiter
        mFilename = Filename
        mStatsDict = New Dictionary(Of String, Double)
        Me.Initialise()
    End Sub
    Public Sub Initialise()
        mStatsDict.Clear()
        mStatsDict.Add("Count", 0)
        Dim s As String
        For i As Integer = 0 To opt.TargVarCount - 1
            Dim tv As TargetThresholdVar = opt.TargThreshVars(i)
            s = tv.Name
            ' Min starts at Double.MaxValue and Max at Double.MinValue, so the first tract
            ' replaces both.
            mStatsDict.Add(s & "_Min", Double.MaxValue)
            mStatsDict.Add(s & "_Max", Double.MinValue)
            mStatsDict.Add(s & "_Mean", 0)
            mStatsDict.Add(s & "_SD", 0)
        Next
        s = "P2A"
        mStatsDict.Add(s & "_Min", Double.MaxValue)
        mStatsDict.Add(s & "_Max", Double.MinValue)
        mStatsDict.Add(s & "_Mean", 0)
        mStatsDict.Add(s & "_SD", 0)
        ' Score columns are added only for variables with TargetSet, and below only for P2A or IAC
        ' when those are set, which matches what CalcWriteStats fills.
        For i As Integer = 0 To opt.TargVarCount - 1
            Dim tv As TargetThresholdVar = opt.TargThreshVars(i)
            If tv.TargetSet Then
                s = opt.TargThreshVars(i).Name
                mStatsDict.Add(s & "_Score", 0)
            End If
        Next
        If opt.P2ASet Then mStatsDict.Add("P2A_Score", 0)
        If opt.IACSet Then mStatsDict.Add("IAC_Score", 0)
    End Sub
    Public ReadOnly Property Delimiter() As Char
        Get
            Return mDelim
        End Get
    End Property
    Public ReadOnly Property Filename() As String
        Get
            Return mFilename
        End Get
    End Property
    Public Sub WriteHeaders()
        Dim headings(mStatsDict.Count - 1) As String
        ' Passing False opens the file for overwriting, which discards rows from earlier runs.
        Dim fIO As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(mFilename, False)
        mStatsDict.Keys.CopyTo(headings, 0)
        fIO.WriteLine("Subject" & mDelim & String.Join(mDelim, headings))
        fIO.Close()
    End Sub
    Public Sub CalcWriteStats(ByVal tracts As Tracts, ByVal subject As String)
        ' Resets every statistic so that nothing carries over from the previous subject.
        Me.Initialise()
        Dim count As Integer = tracts.count
        mStatsDict("Count") = count
        Dim tempVal As Double
        Dim tempName As String
        'Averages
        For Each t As Tract In tracts
            For i As Integer = 0 To opt.TargVarCount - 1
                Dim tv As TargetThresholdVar = opt.TargThreshVars(i)
                tempName = tv.Name
                If mStatsDict(tempName & "_Min") > t(i) Then mStatsDict(tempName & "_Min") = t(i)
                If mStatsDict(tempName & "_Max") < t(i) Then mStatsDict(tempName & "_Max") = t(i)
                ' The mean builds up as each value divided by count: values 2, 4 and 6 give 0.667
                ' + 1.333 + 2 = 4. t(i) is read at the same index as TargThreshVars(i).
                mStatsDict(tempName & "_Mean") += t(i) / count
            Next
            ' Perimeter squared over area; for example, perimeter 40 and area 100 give 16.
            tempVal = t.TotalPerimeter ^ 2 / t.area
            If mStatsDict("P2A_Min") > tempVal Then mStatsDict("P2A_Min") = tempVal
            If mStatsDict("P2A_Max") < tempVal Then mStatsDict("P2A_Max") = tempVal
            mStatsDict("P2A_Mean") += tempVal / count
        Next
        ' A second pass is needed because the squared deviations use the completed mean.
        For Each t As Tract In tracts
            For i As Integer = 0 To opt.TargVarCount - 1
                Dim tv As TargetThresholdVar = opt.TargThreshVars(i)
                tempName = tv.Name
                mStatsDict(tempName & "_SD") += (mStatsDict(tempName & "_Mean") - t(i)) ^ 2
            Next
            tempVal = t.TotalPerimeter ^ 2 / t.area
            mStatsDict("P2A_SD") += (mStatsDict("P2A_Mean") - tempVal) ^ 2
        Next
        'Standard deviations
        For i As Integer = 0 To opt.TargVarCount - 1
            Dim tv As TargetThresholdVar = opt.TargThreshVars(i)
            tempName = tv.Name
            ' Divides by count rather than count - 1: values 2, 4 and 6 with mean 4 give sqrt(8 /
            ' 3), about 1.633.
            mStatsDict(tempName & "_SD") = Math.Sqrt(mStatsDict(tempName & "_SD") / count)
        Next
        mStatsDict("P2A_SD") = Math.Sqrt(mStatsDict("P2A_SD") / count)
        'Score
        Dim scorer As New Scorer
        Dim scores As Scores = scorer.GetScores(tracts)
        For i As Integer = 0 To scores.TarScoreCount - 1
            ' TarVarIndex(i) maps the i-th score to its variable's position in TargThreshVars.
            Dim tv As TargetThresholdVar = opt.TargThreshVars(scores.TarVarIndex(i))
            tempName = tv.Name
            mStatsDict(tempName & "_Score") = scores(i)
        Next
        If opt.P2ASet Then mStatsDict("P2A_Score") = scores.P2AScore
        If opt.IACSet Then mStatsDict("IAC_Score") = scores.IACScore
        Dim writer As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(mFilename, True)
        Dim sbuilder As String = subject
        For Each val As Double In mStatsDict.Values
            ' Each value is rounded to at most three decimals, so 1.63299 becomes 1.633, and
            ' values are written in the same order as the headings.
            sbuilder &= mDelim & Format(val, "#.###")
        Next
        writer.WriteLine(sbuilder)
        writer.Close()
    End Sub
End Class
