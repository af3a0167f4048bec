Imports System.Text.RegularExpressions

''' <summary>
''' Runs through PrepForRun and RunProcess as the command line does, one job each.
''' </summary>
Public Class RunTests

    <Fact>
    Public Sub ZonesOneRegionOnlyOrKeepsTractsInsideRegions()
        ' With 100 people a block, the 200 to 500 thresholds allow tracts of 2 to 5 blocks.
        Dim o As ProgramOptions = Options(PopVar(300, 0, 200, 500))
        o.RespectRegions = True
        ' The 4 by 3 grid's left two columns are W, so W holds blocks 1, 2, 5, 6, 9 and 10.
        Dim out As String = Run(o, New Grid(4, 3, AddressOf Even), "W")
        Assert.Contains("Only processing region: W", File.ReadAllText(out & ".log"))
        ' Given a region, the result holds only that region's blocks.
        Assert.Equal({1, 2, 5, 6, 9, 10}, ReadResult(out & ".csv").Keys.OrderBy(Function(k) k))

        ' Without a region, all 12 blocks are zoned, each inside its own region.
        Dim result As Dictionary(Of Integer, Integer) = ReadResult(Run(o, New Grid(4, 3, AddressOf Even)) & ".csv")
        Assert.Equal(12, result.Count)
        For Each tract As IGrouping(Of Integer, Integer) In result.Keys.GroupBy(Function(b) result(b))
            ' (b - 1) Mod 4 < 2 is True for the two west columns; a single value per tract means
            ' no tract crosses from W to E.
            Assert.Single(tract.Select(Function(b) (b - 1) Mod 4 < 2).Distinct())
        Next
    End Sub

    <Fact>
    Public Sub ScoresShapeAsPerimeterSquaredOverArea()
        ' Two blocks side by side: alone each is 400^2/10000 = 16, together 600^2/20000 = 18.
        Dim o As ProgramOptions = Options()
        ' TestSpreadsheetReqd writes the _ItnRep.txt report of old and new scores; one run keeps
        ' it to one line.
        o.P2ASet = True : o.P2AWeight = 1 : o.TestSpreadsheetReqd = True : o.NumberRuns = 1
        Dim out As String = Run(o, New Grid(2, 1, AddressOf Even))
        ' Joining lowers the shape score from 32 to 18, so both blocks end in one tract.
        Assert.Single(ReadResult(out & ".csv").Values.Distinct())
        Dim report() As String = File.ReadAllLines(out & "_ItnRep.txt")
        Assert.StartsWith("Iteration no,P2AOldScore,P2ANewScore,", report(0))
        Dim scores() As String = report(1).Split(","c)
        ' The old score 32 is the two lone blocks' 16 each added together. Each block's perimeter
        ' is 400 because the grid of one row writes both a top and a bottom boundary to the
        ' outside.
        Assert.Equal({"1", "32"}, scores.Take(2))
        Assert.Equal(18, CDbl(scores(2)), 6)
    End Sub

    <Fact>
    Public Sub ScoresHomogeneityFromThePatCategories()
        ' Blocks 1 and 2 hold only owners, 3 and 4 only renters; the target of two blocks a tract
        ' leaves tracts {1,2} and {3,4}, whose IAC is 15/7.
        Dim o As ProgramOptions = Options(PopVar(200, 0, 200, 300))
        ' IACStartIndex 5 points at the Own and Rent fields. In a 4-wide grid, blocks 1 and 2 are
        ' W with 4 owners, and blocks 3 and 4 are E with 4 renters.
        o.IACSet = True : o.IACWeight = 1 : o.IACStartIndex = 5 : o.ReportStatistics = True
        o.IACvarGroups.Add(New IACvarGroup("Tenure", 1, 2))
        Dim out As String = Run(o, New Grid(4, 1, AddressOf Even))
        Dim result As Dictionary(Of Integer, Integer) = ReadResult(out & ".csv")
        ' The 200 to 300 thresholds at 100 a block allow 2 or 3 blocks a tract, and the owners
        ' stay apart from the renters.
        Assert.Equal(result(1), result(2))
        Assert.Equal(result(3), result(4))
        Dim stats() As String = File.ReadAllLines(out & "_Stats.txt")
        Assert.EndsWith("IAC_Score", stats(0))
        ' 15/7 = 2.142857, shown to three decimals as the last field of the last line.
        Assert.EndsWith(ControlChars.Tab & "2.143", stats.Last())
    End Sub

    <Fact>
    Public Sub ReportsStatisticsOfBlocksAndBestSolution()
        Dim o As ProgramOptions = Options(PopVar(200, 0, 200, 300))
        o.ReportStatistics = True
        Dim out As String = Run(o, New Grid(4, 2, AddressOf Even))
        Dim stats() As String = File.ReadAllLines(out & "_Stats.txt")
        ' One header line, one line for the input blocks and one for the best solution.
        Assert.Equal(3, stats.Length)
        Assert.StartsWith("Subject" & ControlChars.Tab & "Count" & ControlChars.Tab & "Pop_Min" & ControlChars.Tab & "Pop_Max", stats(0))
        ' The 8 blocks each hold 100 people, so the minimum and maximum are both 100.
        Assert.StartsWith("Building Blocks" & ControlChars.Tab & "8" & ControlChars.Tab & "100" & ControlChars.Tab & "100", stats(1))
        ' 4 tracts of 200 each means every tract took exactly two blocks, though 3 blocks of 300
        ' would have been within the maximum.
        Assert.StartsWith("Best Solution" & ControlChars.Tab & "4" & ControlChars.Tab & "200" & ControlChars.Tab & "200", stats(2))
    End Sub

    <Fact>
    Public Sub ReportsEachRunsScoresAndWhetherItImproved()
        Dim o As ProgramOptions = Options(PopVar(300, 10, 100, 500))
        o.TestSpreadsheetReqd = True
        ' Populations rise from 60 for block 1 to 170 for block 12, so tracts differ and the
        ' scores are above zero.
        Dim out As String = Run(o, New Grid(4, 3, Function(id) 50 + 10 * id))
        Dim report() As String = File.ReadAllLines(out & "_ItnRep.txt")
        Assert.Equal("Iteration no,PopOldScore,PopNewScore,PopChangeRatio,PopWeight,OverallChangeRatio,Optimisation", report(0))
        ' A header and one line per run, for the three runs Options sets.
        Assert.Equal(4, report.Length)
        For i As Integer = 1 To 3
            Dim f() As String = report(i).Split(","c)
            Assert.Equal(CStr(i), f(0))
            Assert.True(CDbl(f(1)) > 0 AndAlso CDbl(f(2)) > 0)
            ' The last field reports whether the run improved on the best so far.
            Assert.Contains(f(6), {"Yes", "No"})
        Next
    End Sub

    <Fact>
    Public Sub SavesTheFirstAggregationWhenNothingIsSet()
        ' With no variable, shape or homogeneity scores set, the first aggregation is saved: 6
        ' blocks in 6 different tracts.
        Dim out As String = Run(Options(), New Grid(3, 2, AddressOf Even))
        Assert.Contains("Just doing Initial Random Aggregation", File.ReadAllText(out & ".log"))
        Dim result As Dictionary(Of Integer, Integer) = ReadResult(out & ".csv")
        Assert.Equal(6, result.Count)
        Assert.Equal(6, result.Values.Distinct().Count())
    End Sub

    <Fact>
    Public Sub MergesAggregationTowardTheTargetsTractCount()
        ' 1,600 people with a target of 400 imply 4 tracts; aggregation stops at 200 a tract.
        Dim o As ProgramOptions = Options(PopVar(400, 50))
        o.IRATargetBasedTractCount = True : o.NumberRuns = 1
        Dim out As String = Run(o, New Grid(4, 4, AddressOf Even))
        ' The log gives the tract counts before and after merging, and the ideal count worked out
        ' from the target.
        Dim m As Match = Regex.Match(File.ReadAllText(out & ".log"), "Reduced from (\d+) to (\d+) tracts, ideal is 4")
        Assert.True(m.Success)
        ' A smaller second count shows the merging ran.
        Assert.True(CInt(m.Groups(2).Value) < CInt(m.Groups(1).Value))
    End Sub

    <Fact>
    Public Sub KeepsOnlyTractsWithABlockBelowAMinimum()
        ' Only block 6, with 50 people, is under the minimum of 80.
        Dim o As ProgramOptions = Options(PopVar(minThresh:=80))
        o.IgnoreTractsWithUnbreachedBB = True
        ' The result keeps a single tract, it holds block 6, and it leaves out some of the 8
        ' blocks.
        Dim result As Dictionary(Of Integer, Integer) = ReadResult(Run(o, New Grid(4, 2, Function(id) If(id = 6, 50, 100))) & ".csv")
        Assert.Contains(6, result.Keys)
        Assert.Single(result.Values.Distinct())
        Assert.True(result.Count < 8)
    End Sub

    <Fact>
    Public Sub ReportsInputErrorsInTheLog()
        ' Block 3's 500 people exceed the maximum of 300 by itself, so no tract can hold it and no
        ' CSV is written.
        Dim g As New Grid(2, 2, Function(id) If(id = 3, 500, 100))
        Dim out As String = Run(Options(PopVar(maxThresh:=300)), g)
        Assert.Contains("Over threshold building block(s) found - no solution possible", File.ReadAllText(out & ".log"))
        Assert.False(File.Exists(out & ".csv"))

        ' Swaps that ignore the thresholds join the two blocks, over the maximum, on every run.
        Dim o As ProgramOptions = Options(PopVar(maxThresh:=150))
        o.P2ASet = True : o.P2AWeight = 1 : o.AllowUnderThresholdSwaps = True
        ' Both blocks hold 100, so the joined tract of 200 is over 150 on each run.
        out = Run(o, New Grid(2, 1, AddressOf Even))
        Assert.Contains("No tracts built on any run - no solution found", File.ReadAllText(out & ".log"))
        Assert.False(File.Exists(out & ".csv"))

        g = New Grid(2, 2, AddressOf Even)
        ' The outside block already has area -1; block 9 adds a second area below zero, which
        ' stops the run.
        g.Pat.Add("9,W,-5,0,0,0")
        out = Run(Options(), g)
        Assert.Contains("area < 0 (second instance)", File.ReadAllText(out & ".log"))
        Assert.False(File.Exists(out & ".csv"))

        g = New Grid(2, 2, AddressOf Even)
        ' A boundary to block 77, which the PAT lacks, is logged; the test does not check whether
        ' a CSV is still written.
        g.Aat.Add("1,77,100")
        out = Run(Options(), g)
        Assert.Contains("No matching Building Block loaded for Contiguity Right ID : 77", File.ReadAllText(out & ".log"))

        Prepare(Options(), g)
        ' The options come from Prepare; the AAT path now names a file that does not exist.
        opt.InputAATFile = Path.ChangeExtension(opt.InputAATFile, "missing")
        PrepForRun("config.xml")
        ' The log is written at the output path with .log, even though the run could not start.
        Assert.Contains("Error. Cannot find the input PAT & AAT files", File.ReadAllText(Path.ChangeExtension(outputFile, "log")))
    End Sub

End Class
