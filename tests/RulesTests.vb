''' <summary>
''' The rules that the runs rest on: contiguity, tract shape, score comparison and input parsing.
''' </summary>
Public Class RulesTests

    ''' <summary>
    ''' A 2 by 2 grid whose boundary 1-2 is 10 long, a corner touch 1-4 of no length, and an island
    ''' block 5 linked to 4.
    ''' </summary>
    Private Shared Function Boundaries(ByVal o As ProgramOptions) As BuildingBlocks
        ' Blocks 1 and 2 are the top row and 3 and 4 the bottom; 1 and 3 are W, 2 and 4 E. Aat(0)
        ' is the first boundary the grid writes, 1-2, shortened here from 100 to 10.
        Dim g As New Grid(2, 2, AddressOf Even)
        g.Aat(0) = "1,2,10"
        ' The island link has length -1, and block 5's own boundary to the outside is 50 long.
        g.Aat.AddRange({"1,4,0", "4,5,-1", "5,0,50"})
        g.Pat.Add("5,E,2500,100,0,4")
        Return Load(o, g)
    End Function

    <Fact>
    Public Sub LeavesOutBoundariesThatDoNotCountForContiguity()
        Dim o As ProgramOptions = Options()
        o.IgnoreBishopsContig = True : o.MinBdyLenSet = True : o.MinBdyLenPerc = 5
        Dim bbs As BuildingBlocks = Boundaries(o)
        Dim bb1 As BuildingBlock = bbs.GetBuildingBlockByID(1)
        ' 310 = 10 to block 2 + 100 to block 3 + 100 + 100 to the outside on the left and top; the
        ' zero-length corner adds nothing.
        Assert.Equal(310, bb1.Perimeter)
        ' IgnoreBishopsContig drops the corner touch of no length.
        Assert.False(bb1.NeighbourExists(4))
        ' The 10 boundary is about 3% of the 310 perimeter of either block, under the 5% minimum,
        ' so it is dropped on both sides while the 100 boundary to 3 stays.
        Assert.False(bb1.NeighbourExists(2))
        Assert.False(bbs.GetBuildingBlockByID(2).NeighbourExists(1))
        Assert.True(bb1.NeighbourExists(3))
        ' The island link has no length, yet it joins 4 and 5 both ways.
        Assert.True(bbs.GetBuildingBlockByID(4).NeighbourExists(5))
        Assert.True(bbs.GetBuildingBlockByID(5).NeighbourExists(4))

        ' With default options, both the short boundary and the corner touch count.
        bb1 = Boundaries(Options()).GetBuildingBlockByID(1)
        Assert.True(bb1.NeighbourExists(4))
        Assert.True(bb1.NeighbourExists(2))

        o = Options()
        o.RespectRegions = True
        bb1 = Boundaries(o).GetBuildingBlockByID(1)
        ' RespectRegions drops 1-2 because 1 is W and 2 is E, keeps 1-3 in W, and marks 1 as lying
        ' on a region boundary.
        Assert.False(bb1.NeighbourExists(2))
        Assert.True(bb1.NeighbourExists(3))
        Assert.True(bb1.OnRegionBdy())
    End Sub

    <Fact>
    Public Sub FindsDonutHolesAndCutPoints()
        ' The 3 by 3 grid reads 1 2 3 / 4 5 6 / 7 8 9, so the ring's eight blocks surround block
        ' 5.
        Dim bbs As BuildingBlocks = Load(Options(), New Grid(3, 3, AddressOf Even))
        Dim ring As Tract = bbs.GetBuildingBlockByID(1).CreateNewTract(1)
        For Each id As Integer In {2, 3, 4, 6, 7, 8, 9}
            ring.AddBuildingBlock(bbs.GetBuildingBlockByID(id))
        Next
        Dim hole As Tract = bbs.GetBuildingBlockByID(5).CreateNewTract(2)
        ' Block 5's tract touches only the ring, so it is a hole; the ring itself borders the
        ' outside.
        Assert.True(hole.IsDonutHole())
        Assert.False(ring.IsDonutHole())

        ' Top row {1,2,3} beside the rest: 2 joins 1 and 3, so it may not leave.
        For Each id As Integer In {1, 2, 3}
            ring.RemoveBuildingBlock(bbs.GetBuildingBlockByID(id))
        Next
        ' The hole's tract takes over the ring's remaining blocks 4 and 6 to 9, leaving the top
        ' row for a tract of its own.
        hole.SubsumeTract(ring)
        Dim top As Tract = bbs.GetBuildingBlockByID(1).CreateNewTract(3)
        top.AddBuildingBlock(bbs.GetBuildingBlockByID(2))
        top.AddBuildingBlock(bbs.GetBuildingBlockByID(3))
        ' Taking 2 out would leave 1 and 3 with no boundary between them, while 3 is an end of the
        ' row.
        Assert.False(top.IsBBSuitableToRemove(bbs.GetBuildingBlockByID(2)))
        Assert.True(top.IsBBSuitableToRemove(bbs.GetBuildingBlockByID(3)))
        top.RemoveBuildingBlock(bbs.GetBuildingBlockByID(2))
        hole.AddBuildingBlock(bbs.GetBuildingBlockByID(2))
        ' After 2 moves, the top tract holds 1 and 3 only, which do not touch.
        Assert.False(top.IsInternallyContiguous())
    End Sub

    <Fact>
    Public Sub AcceptsWorseSwapsEarlyWithAnnealing()
        opt = Options(PopVar(100))
        opt.NumberSwapIterations = 10 : opt.UseSA = True : opt.SAErrorMargin = 5
        Dim older As New Scores, newer As New Scores
        ' Index 0 holds the one variable's score; the newer score is 4% above the older one.
        older(0) = 100 : newer(0) = 104
        Dim scorer As New Scorer
        ' The margin falls from 5% at iteration 1 to nothing at iteration 6: 100/104 + 4% still
        ' passes 1 at iteration 2, 100/104 + 3% does not at iteration 3.
        Assert.Equal(Scorer.CompareResult.BETTER, scorer.CompareScores(older, newer, 2, False))
        Assert.Equal(Scorer.CompareResult.WORSE, scorer.CompareScores(older, newer, 3, False))
        opt.UseSA = False
        ' Without annealing, any rise is WORSE, an equal score is SAME and a fall is BETTER, so
        ' lower scores win.
        Assert.Equal(Scorer.CompareResult.WORSE, scorer.CompareScores(older, newer, 1, False))
        newer(0) = 100
        Assert.Equal(Scorer.CompareResult.SAME, scorer.CompareScores(older, newer, 1, False))
        newer(0) = 90
        Assert.Equal(Scorer.CompareResult.BETTER, scorer.CompareScores(older, newer, 1, False))
    End Sub

    <Fact>
    Public Sub ReadsPatFieldsByTheDelimiterOfTheFirstLine()
        ' Only the first line's separator matters: a comma gives comma and a tab gives tab, even
        ' when spaces follow.
        Assert.Equal(","c, GetStringDelimiter("1,W 2"))
        Assert.Equal(ControlChars.Tab, GetStringDelimiter("1" & ControlChars.Tab & "W 2"))
        Dim g As New Grid(1, 1, AddressOf Even)
        ' With no header, both lines are data, and population is field 4. It reads as 120 only if
        ' the doubled space counts as one separator.
        g.Pat = New List(Of String) From {"0  OUT -1 0", "1 W  10000 120"}
        Dim o As ProgramOptions = Options(PopVar())
        o.Header = False
        Dim bbs As BuildingBlocks = Load(o, g)
        Assert.True(bbs.GetBuildingBlockByID(0).IsExternal)
        Assert.Equal(120, bbs.GetBuildingBlockByID(1)(0))
    End Sub

End Class
