''' <summary>
''' Runs the built executable on the bundled example and checks what it prints and the files it
''' leaves: the result CSV, the log beside it, and a second run's CSV. The first test does not take
''' the program's word for the zoning. It rebuilds each tract's connectivity from the example's PAT
''' and AAT, then checks thresholds, a single region and contiguity. The second test checks argument
''' handling, stopping the process once the window starts.
''' </summary>
Public Class CommandLineTests

    <Fact>
    Public Sub ZonesTheExampleIntoContiguousTractsWithinThresholds()
        Dim out As String = Path.Combine(NewDir(), "zones")
        ' The log is read from the same stem with .log, so the run writes its log beside the CSV
        ' it was given.
        Dim printed As String = RunExe("example/config.xml example/zones.pat " & out & ".csv")
        Assert.Contains("Tract composition saved", printed)
        Dim result As Dictionary(Of Integer, Integer) = ReadResult(out & ".csv")
        Dim log As String = File.ReadAllText(out & ".log")
        Assert.Contains("Random seed used: 12345", log)
        Assert.Contains("38 building blocks read", log)
        Assert.Contains("Run 5", log)
        Assert.Contains("Best iteration: ", log)

        ' Every block but the outside one is in one tract; each tract is within its thresholds
        ' and joined through boundaries of its own region that have a length or are island links.
        Dim blocks As New Dictionary(Of Integer, String())
        ' Skip(2) leaves out the first two lines, so the outside block is not among the blocks
        ' expected in the result; field 1 is the region and fields 3 and 4 the summed variables.
        For Each l As String In File.ReadAllLines(Path.Combine(RepoDir, "example", "zones.pat")).Skip(2)
            blocks.Add(CInt(l.Split(","c)(0)), l.Split(","c))
        Next
        ' Equal sorted keys mean no block is missing, none appears twice and the outside block is
        ' not written.
        Assert.Equal(blocks.Keys.OrderBy(Function(k) k), result.Keys.OrderBy(Function(k) k))
        Dim links As New List(Of Integer())
        For Each l As String In File.ReadAllLines(Path.Combine(RepoDir, "example", "zones.aat"))
            Dim f() As String = l.Split(","c)
            ' Only zero-length boundaries are dropped, so island links with negative lengths still
            ' count; links that touch a block not in blocks, such as the outside one, are dropped
            ' too.
            If CDbl(f(2)) <> 0 AndAlso blocks.ContainsKey(CInt(f(0))) AndAlso blocks.ContainsKey(CInt(f(1))) Then links.Add({CInt(f(0)), CInt(f(1))})
        Next
        For Each tract As IGrouping(Of Integer, Integer) In result.Keys.GroupBy(Function(b) result(b))
            Assert.InRange(tract.Sum(Function(b) CInt(blocks(b)(3))), 400, 900)
            Assert.True(tract.Sum(Function(b) CInt(blocks(b)(4))) >= 150)
            Assert.Single(tract.Select(Function(b) blocks(b)(1)).Distinct())
            ' Flood fill from the tract's first block, passing over the links until a pass adds
            ' nothing.
            Dim reached As New HashSet(Of Integer) From {tract.First()}
            Dim grew As Boolean = True
            While grew
                grew = False
                For Each link As Integer() In links
                    ' The <> test picks links with exactly one end reached, so reached only grows
                    ' and each pass that sets grew adds at least one block.
                    If tract.Contains(link(0)) AndAlso tract.Contains(link(1)) AndAlso reached.Contains(link(0)) <> reached.Contains(link(1)) Then
                        reached.Add(link(0)) : reached.Add(link(1)) : grew = True
                    End If
                Next
            End While
            ' Equal counts mean every block of the tract was reached, so the tract is connected.
            Assert.Equal(tract.Count(), reached.Count)
        Next

        ' The same config with its fixed seed must give an identical CSV.
        RunExe("example/config.xml example/zones.pat " & out & "2.csv")
        Assert.Equal(File.ReadAllText(out & ".csv"), File.ReadAllText(out & "2.csv"))
    End Sub

    <Fact>
    Public Sub ReportsAMissingConfigAndAWrongArgumentCount()
        Assert.Contains("Can't find the XML Config file: example/none.xml", RunExe("example/none.xml example/zones.pat out.csv"))
        ' With two arguments the usage text is printed and the main window opens.
        Dim printed As String = RunExe("example/config.xml example/zones.pat", "Starting GUI")
        Assert.Contains("Expecting AZTool_M.exe XMLFile PATFile OutputFile [RegionToUse]", printed)
    End Sub

End Class
