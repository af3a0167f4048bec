Option Explicit On

Imports System.IO

' ***************************************
' Class Tract:
'
' Written:  4th May 2011
'
' ***************************************

Public Class Tract
    Private mID As Integer
    Private mBuildingBlocks As BuildingBlocks
    'Cached values for target variables.
    Private mTargVars(opt.TargVarCount - 1) As Double

    'IAC Category counts and proportions:
    Private mIACComponentCounts(opt.NumberOfIACCategories - 1) As Integer
    ''' <summary>
    ''' These arrays are sized from opt when the tract is constructed and are never resized.
    ''' </summary>
    Private mIACComponentProp(opt.NumberOfIACCategories - 1) As Double

    'Counts for groups :
    Private mIACGroupCounts(opt.IACvarGroups.Count - 1) As Integer


    Public Sub New()
        mBuildingBlocks = New BuildingBlocks
    End Sub

    'Public Properties: ID, TargV, area, Region
    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property

    Default Public Property TargV(ByVal index As Integer) As Double
        Get
            Return mTargVars(index)
        End Get
        Set(ByVal Value As Double)
            mTargVars(index) = Value
        End Set
    End Property

    Public ReadOnly Property area() As Double
        Get
            area = BuildingBlocks.TotalArea
        End Get
    End Property
    Public ReadOnly Property Region() As String
        Get
            ' The region is read from the first block, so all blocks are expected to share one
            ' region.
            If BuildingBlocks.Count = 0 Then
                'The tract recycle bin ends up with 0 BB
                Return ""
            Else
                Return BuildingBlocks.First.Region
            End If
        End Get
    End Property

    Public Function ListBBIDs() As String
        Dim BBIDList(mBuildingBlocks.Count - 1) As String
        Dim sortedKeys() As Integer = mBuildingBlocks.GetKeys()
        ' Keys are sorted as integers, so 12, 3 and 7 give "3,7,12". A tract with no blocks gives
        ' "".
        Array.Sort(sortedKeys)
        Dim i As Integer
        For i = 0 To sortedKeys.GetUpperBound(0)
            BBIDList(i) = sortedKeys(i)
        Next
        Return String.Join(",", BBIDList)
    End Function

#Region "Neighbour bits"
    Public Function TotalPerimeter() As Double
        TotalPerimeter = 0
        Dim BB As BuildingBlock
        For Each BB In BuildingBlocks
            Dim NB As BuildingBlockBoundary
            For Each NB In BB.NeighbourBndys
                ' A boundary with a block of another region counts even when that block is in this
                ' tract. A boundary with a block of this tract counts only in that case.
                If opt.RespectRegions AndAlso Region <> NB.BuildingBlock.Region Then
                    ' A region boundary counts towards the perimeter
                ElseIf ID = NB.BuildingBlock.Tract.ID Then
                    Continue For
                End If
                TotalPerimeter += NB.BoundaryLength
            Next
            ' The external boundary of each block always counts towards the perimeter.
            TotalPerimeter += BB.ExternalBoundary.BoundaryLength
        Next BB
    End Function

    Public Function IsDonutHole() As Boolean
        Dim NeighbourCount As Integer
        NeighbourCount = TractNeighbours.Count
        ' One neighbouring tract, with no block on the external boundary or a region boundary,
        ' means this tract is enclosed by that neighbour. Having no neighbour at all gives False.
        Select Case NeighbourCount
            Case Is > 1
                Return False
            Case 1
                Dim BB As BuildingBlock
                For Each BB In BuildingBlocks
                    If BB.HasExternalBoundary OrElse BB.OnRegionBdy Then
                        Return False
                    End If
                Next BB
                Return True
            Case 0
                Return False
        End Select

    End Function
    ''' <summary>
    ''' Each block is removed before it is added, because RemoveBuildingBlock clears BB.Tract; in
    ''' the other order the block would end up belonging to no tract. OtherTract is left with no
    ''' blocks, so its Region becomes "".
    ''' </summary>
    Public Sub SubsumeTract(ByVal OtherTract As Tract)
        Dim BB As BuildingBlock
        For Each BB In OtherTract.BuildingBlocks.All()
            OtherTract.RemoveBuildingBlock(BB)
            AddBuildingBlock(BB)
        Next
    End Sub

    Public Function TractNeighbours() As Dictionary(Of Integer, TractBoundary)
        ' Return a dictionary of tract IDs with Boundary lengths. 
        ' Non-contiguous tracts will end up in the dictionary.
        Dim TractNeigbourDictionary As New Dictionary(Of Integer, TractBoundary)
        Dim BB, BBNeighbour As BuildingBlock
        Dim NewBoundaryLength As Double
        Dim NeighbourID As Integer
        Dim newBoundary As TractBoundary
        For Each BB In BuildingBlocks          ' Loop through all BBs in this tract
            For Each BBNeighbour In BB.FilteredNeighbours(True)
                ' Unassigned neighbouring blocks are skipped, so only allocated tracts appear in
                ' the result.
                If BBNeighbour.AssignedToTract Then
                    If BBNeighbour.Tract.ID <> ID Then
                        ' we have a neighbouring tract (rather than neighbouring BB in this tract)
                        ' can now go create a new entry in the dictionary:
                        NeighbourID = BBNeighbour.Tract.ID
                        ' Lengths are summed per neighbouring tract over all block pairs. If block
                        ' 1 touches tract 7 for 30 and block 2 touches it for 20, entry 7 holds
                        ' 50.
                        NewBoundaryLength = BB.GetNeighbour(BBNeighbour.ID).BoundaryLength
                        If TractNeigbourDictionary.ContainsKey(NeighbourID) Then
                            ' Add to existing entry.
                            TractNeigbourDictionary(NeighbourID).AddToBoundary(NewBoundaryLength)
                        Else
                            ' New Neighbour, make an entry:
                            newBoundary = New TractBoundary
                            newBoundary.BoundaryLength = NewBoundaryLength
                            newBoundary.Tract = BBNeighbour.Tract
                            TractNeigbourDictionary.Add(NeighbourID, newBoundary)
                        End If
                    End If
                End If
                newBoundary = Nothing
            Next BBNeighbour
        Next BB
        Return TractNeigbourDictionary
    End Function

    Public Function ListNeighbourIDs() As String
        Dim s As String = ""
        Dim id As Integer
        ' IDs come in the order the neighbours were first met. The result is "" when there are
        ' none.
        For Each id In TractNeighbours().Keys
            s = s & id & ","
        Next id
        s = s.TrimEnd(","c)
        Return s
    End Function


#End Region

    ' Given list of target variables, calculate the total of those with a lower threshold set.

    Public ReadOnly Property lowerThreshVarsTotal() As Double
        Get
            lowerThreshVarsTotal = 0

            ' This adds values of different variables together, counting only those with a lower
            ' threshold.
            For varNo As Integer = 0 To opt.TargVarCount - 1
                If opt.TargThreshVars(varNo).MinThreshSet Then
                    lowerThreshVarsTotal += TargV(varNo)
                End If
            Next varNo
        End Get
    End Property

    Public ReadOnly Property targVarsTotal() As Double
        Get
            targVarsTotal = 0

            For varNo As Integer = 0 To opt.TargVarCount - 1
                If opt.TargThreshVars(varNo).TargetSet Then
                    targVarsTotal += TargV(varNo)
                End If
            Next varNo
        End Get
    End Property

    Public ReadOnly Property neighbourWithMinThreshVars(ByVal CheckTarget As Boolean) As Tract
        Get
            neighbourWithMinThreshVars = Nothing
            For Each NeighbouringTract As TractBoundary In TractNeighbours.Values
                If IsTractSuitableToSubsume(NeighbouringTract.Tract, CheckTarget) Then
                    ' Picks the suitable neighbour with the smallest targVarsTotal. The strict <
                    ' keeps the first one found on a tie, and the result is Nothing when no
                    ' neighbour is suitable.
                    If neighbourWithMinThreshVars Is Nothing OrElse _
                    NeighbouringTract.Tract.targVarsTotal < neighbourWithMinThreshVars.targVarsTotal Then
                        neighbourWithMinThreshVars = NeighbouringTract.Tract
                    End If
                End If
            Next
        End Get
    End Property


    ' ****** Building block routines

#Region "BuildingBlocks"
    Public ReadOnly Property BuildingBlocks() As BuildingBlocks
        Get
            Return mBuildingBlocks
        End Get
    End Property
#End Region

#Region "Add & Remove"

    Public Sub AddBuildingBlock(ByVal BB As BuildingBlock)
        ' External blocks must never enter a tract, since IsInternallyContiguous and the totals
        ' assume they are absent. The check happens before any change.
        If BB.IsExternal Then Err.Raise(5555, , "Tract.AddBuildingBlock : Trying to add External Building Block." & _
            "For Tract ID : " & ID & " and BB ID " & BB.ID)
        BB.Tract = Me
        mBuildingBlocks.Add(BB)

        ' Update target variables :
        Dim _iIndex As Integer
        For _iIndex = 0 To opt.TargVarCount - 1
            TargV(_iIndex) = TargV(_iIndex) + BB(_iIndex)
        Next _iIndex

        ' Update IAC variables:
        For _iIndex = 0 To opt.NumberOfIACCategories - 1
            mIACComponentCounts(_iIndex) += BB.IACCategoryVal(_iIndex)
        Next _iIndex

        ' Group counts and proportions are rebuilt only after the category counts have been
        ' updated.
        RecalcCatProps()

    End Sub

    Public Sub DeAllocateBuildingBlock(ByVal BB As BuildingBlock)
        BB.Tract = Nothing
    End Sub

    Public Sub RemoveBuildingBlock(ByVal BB As BuildingBlock)
        Dim _iIndex As Integer
        ' The existence check comes before any change, so a failed removal leaves the cached
        ' totals untouched.
        If Not BuildingBlocks.Exists(BB.ID) Then
            Throw New Exception("Tract.RemoveBuildingBlocks : BB " & BB.ID & " Does not exist in Tract " & ID & _
            vbCrLf & "BB composition: " & ListBBIDs())
        End If
        DeAllocateBuildingBlock(BB)
        BuildingBlocks.Remove(BB.ID)

        ' Update target variables :
        For _iIndex = 0 To opt.TargVarCount - 1
            TargV(_iIndex) = TargV(_iIndex) - BB(_iIndex)
        Next _iIndex

        ' update category counts :
        For _iIndex = 0 To opt.NumberOfIACCategories - 1
            mIACComponentCounts(_iIndex) -= BB.IACCategoryVal(_iIndex)
        Next _iIndex

        RecalcCatProps()
    End Sub


#End Region

#Region "Compositing categories"

    ' ****** Composition of categories

    ' Description: Tract.RecalcCatProps() recalculates the category group counts and proportions
    ' from the category counts. It is run by Tract.AddBuildingBlock() and Tract.RemoveBuildingBlock(),
    ' so the cached values follow every change of the tract composition.

    Private Sub RecalcCatProps()
        Dim _iCurrentStartIndex As Integer
        Dim _ivargroup As Integer
        Dim _iCount As Integer
        _iCurrentStartIndex = 0
        ' Categories are laid out in consecutive index ranges, one range per group, in the order
        ' of opt.IACvarGroups. With groups of 2 and 3 categories, group 0 covers indexes 0-1 and
        ' group 1 covers 2-4. The CategoryCount values must add up to NumberOfIACCategories.
        For _ivargroup = 0 To opt.IACvarGroups.Count - 1
            ' Work out count first :
            _iCount = 0

            ' Reset count:
            mIACGroupCounts(_ivargroup) = 0

            ' Accumulate 
            For _iCount = _iCurrentStartIndex To _iCurrentStartIndex + opt.IACvarGroups(_ivargroup).CategoryCount - 1
                mIACGroupCounts(_ivargroup) += mIACComponentCounts(_iCount)
            Next _iCount

            ' Now, Calculate proportions for the category group: 
            For _iCount = _iCurrentStartIndex To _iCurrentStartIndex + opt.IACvarGroups(_ivargroup).CategoryCount - 1
                ' An empty group gives proportions of 0 rather than a division by zero. Counts 3
                ' and 1 give a group total of 4 and proportions 0.75 and 0.25.
                If mIACGroupCounts(_ivargroup) = 0 Then
                    mIACComponentProp(_iCount) = 0
                Else
                    mIACComponentProp(_iCount) = mIACComponentCounts(_iCount) _
                        / mIACGroupCounts(_ivargroup)
                End If
            Next _iCount

            _iCurrentStartIndex = _iCurrentStartIndex + opt.IACvarGroups(_ivargroup).CategoryCount
        Next _ivargroup
    End Sub

#End Region

#Region "BackupBits"
    Public Sub RemoveAllBuildingBlocks()
        Dim BB As BuildingBlock
        For Each BB In BuildingBlocks.All
            RemoveBuildingBlock(BB)
        Next
    End Sub

#End Region

#Region "Neighbour search"

    Public Function BoundaryBuildingBlocks() As BuildingBlocks
        Dim CheckBB As BuildingBlock
        BoundaryBuildingBlocks = New BuildingBlocks
        For Each BB As BuildingBlock In BuildingBlocks
            For Each CheckBB In BB.FilteredNeighbours(True)
                If ID = CheckBB.Tract.ID Then Continue For
                ' A block is listed once even when it touches several blocks outside this tract.
                If NOT BoundaryBuildingBlocks.Exists(BB.ID) Then BoundaryBuildingBlocks.Add(BB)
            Next CheckBB
        Next BB
    End Function

    ' GetSuitableBBNeighbour() scans through the Tract's BuildingBlocks in random order
    ' for an unallocated neighbouring BuildingBlock that is suitable to add to the tract

    Public Function GetSuitableBBNeighbour() As BuildingBlock
        GetSuitableBBNeighbour = Nothing
        ' This also reorders the tract's own block collection, so later loops over BuildingBlocks
        ' see the new order.
        BuildingBlocks.Randomize()

        For Each BB As BuildingBlock In BuildingBlocks()
            Dim BBUnallocNeigs As BuildingBlocks = BB.UnallocatedNeighbours()
            Dim CandidateBB As BuildingBlock

            If BBUnallocNeigs.Count > 0 Then
                BBUnallocNeigs.Randomize()
                For Each CandidateBB In BBUnallocNeigs
                    If IsBBSuitableToAddIRA(CandidateBB) Then
                        ' The first suitable candidate wins. Nothing is returned when no block has
                        ' a suitable unallocated neighbour.
                        Return CandidateBB ' Found suitable BB
                    End If
                Next CandidateBB
            End If
        Next BB
    End Function

    Public Function IsBBSuitableToAddIRA(ByRef candidateBB As BuildingBlock) As Boolean
        ' Checks that adding the candidate BB does not take any target variable
        ' over its targetUpper parameter, then checks the thresholds.
        Dim iIndex As Integer
        For iIndex = 0 To opt.TargVarCount - 1
            With opt.TargThreshVars(iIndex)
                If .TargetSet Then
                    ' The strict > lets a tract reach targetUpper exactly. With targetUpper 100,
                    ' TargV 90 and a block of 10, the block may be added. IsTractSuitableToSubsume
                    ' uses >= and would reject a merge that totals 100.
                    If TargV(iIndex) + candidateBB(iIndex) > opt.TargThreshVars(iIndex).targetUpper Then
                        Return False
                    End If
                End If
            End With
        Next iIndex
        ' All checks appear OK.
        Return ISBBSuitableToAdd(candidateBB)
    End Function

    Public Function ISBBSuitableToAdd(ByRef candidateBB As BuildingBlock) As Boolean
        ' Function to check :      
        '    the maximum threshold of every variable (unless .AllowUnderThresholdSwaps)
        ' Reaches this point only if
        '    BB is a neighbour : (enforced by upstream procedure)
        '    BB is in same Region  (enforced by upstream procedure)
        If NOT opt.AllowUnderThresholdSwaps then 
            For iIndex As Integer = 0 To opt.TargVarCount - 1
                With opt.TargThreshVars(iIndex)
                    If .MaxThreshSet Then
                        If TargV(iIndex) + candidateBB(iIndex) > opt.TargThreshVars(iIndex).MaxThresh Then
                            ' Candidate BB is unsuitable to add
                            Return False
                        End If
                    End If
                End With
            Next iIndex
        End If
        Return True
    End Function

    Public Function IsBBSuitableToRemove(ByRef candidateBB As BuildingBlock) As Boolean
        'Checks :
        '   A tract of a single BB may always give it up
        '   TargetThreshVar\MinThresh\ for every variable (unless .AllowUnderThresholdSwaps)
        '   that BB is not a @cutpoint@

        If BuildingBlocks.Count = 1 Then Return True
        If NOT opt.AllowUnderThresholdSwaps then 
            For iIndex As Integer = 0 To opt.TargVarCount - 1
                With opt.TargThreshVars(iIndex)
                    If .MinThreshSet Then
                        ' A strict < lets the remaining blocks sit exactly at MinThresh.
                        If TargV(iIndex) - candidateBB(iIndex) < opt.TargThreshVars(iIndex).MinThresh Then
                            ' Remaining BBs will be in breach: candidate BB not suitable to remove
                            Return False
                        End If
                    End If
                End With
            Next iIndex
        End if
        Return IsInternallyContiguous(candidateBB)
    End Function

    Public Function IsTractSuitableToSubsume(ByVal otherTract As Tract, _
            ByVal CheckTarget As Boolean) As Boolean
        ' The combined tract must stay below the upper target (if CheckTarget)
        ' and below the maximum threshold of every variable.
        For iIndex As Integer = 0 To opt.TargVarCount - 1
            With opt.TargThreshVars(iIndex)
                Dim VarTot As Double = TargV(iIndex) + otherTract.TargV(iIndex)
                If CheckTarget Then
                    If .TargetSet Then
                        ' Reaching targetUpper or MaxThresh exactly makes the merge unsuitable,
                        ' which is stricter than the add checks.
                        If VarTot >= opt.TargThreshVars(iIndex).targetUpper Then ' Tracts should not overshoot the target
                            Return False
                        End If
                    End If
                End If
                If .MaxThreshSet Then
                    If VarTot >= opt.TargThreshVars(iIndex).MaxThresh Then
                        Return False
                    End If
                End If
            End With
        Next iIndex
        Return True
    End Function


    ' True if any target variable is below its lower target,
    ' or the tract is below the minimum threshold of any variable.
    Public ReadOnly Property IsBelowMinReqs() As Boolean
        Get
            For iIndex As Integer = 0 To opt.TargVarCount - 1
                With opt.TargThreshVars(iIndex)
                    ' A lower target is checked before the minimum thresholds. Either one failing
                    ' makes the tract count as below requirements.
                    If .TargetSet Then
                        If TargV(iIndex) < opt.TargThreshVars(iIndex).targetLower Then
                            Return True
                        End If
                    End If
                End With
            Next iIndex
            Return IsSubThreshold
        End Get
    End Property

    Public ReadOnly Property IsSubThreshold() As Boolean
        Get
            For iIndex As Integer = 0 To opt.TargVarCount - 1
                With opt.TargThreshVars(iIndex)
                    If .MinThreshSet Then
                        If TargV(iIndex) < opt.TargThreshVars(iIndex).MinThresh Then
                            Return True
                        End If
                    End If
                End With
            Next iIndex
            Return False
        End Get
    End Property
    Public ReadOnly Property IsOverThreshold() As Boolean
        Get
            For iIndex As Integer = 0 To opt.TargVarCount - 1
                With opt.TargThreshVars(iIndex)
                    If .MaxThreshSet Then
                        If TargV(iIndex) > opt.TargThreshVars(iIndex).MaxThresh Then
                            Return True
                        End If
                    End If
                End With
            Next iIndex
            Return False
        End Get
    End Property


    ' ***** Contiguity enforcement routines
    Public Function UnallocatedBBNeighbours() As BuildingBlocks
        Dim BB, BBNeighbour As BuildingBlock
        UnallocatedBBNeighbours = New BuildingBlocks
        For Each BB In BuildingBlocks
            For Each BBNeighbour In BB.UnallocatedNeighbours()
                ' Two blocks of this tract can share an unallocated neighbour, so the neighbour is
                ' added only once.
                If Not UnallocatedBBNeighbours.Exists(BBNeighbour.ID) Then
                    UnallocatedBBNeighbours.Add(BBNeighbour)
                End If
            Next BBNeighbour
        Next BB
    End Function

    Public ReadOnly Property UnallocatedBBNeighboursPresent() As Boolean
        Get
            Dim BB As BuildingBlock
            For Each BB In BuildingBlocks
                If BB.UnallocatedNeighbours.Count > 0 Then Return True
            Next BB
            Return False
        End Get
    End Property

    ' Category counts and proportions (cached)
    Public ReadOnly Property CategoryValByIndex(ByVal Index As Integer) As Integer
        Get
            Return mIACComponentCounts(Index)
        End Get
    End Property

    Public ReadOnly Property CategoryGroupTotByIndex(ByVal Index As Integer) As Integer
        Get
            Return mIACGroupCounts(Index)
        End Get
    End Property

    Public ReadOnly Property CategoryProportion(ByVal Index As Integer) As Double
        Get
            Return mIACComponentProp(Index)
        End Get
    End Property

    ' Category counts and proportions are cached and updated internally
    ' whenever a building block is added or removed.
    ' When the opt.IACvarGroups changes - the tract should be recalculated.
    Public Sub RefreshCachedCategoryCounts()
        Dim _iIndex As Integer

        ' Update from BB.IACCategoryVal
        For _iIndex = 0 To opt.NumberOfIACCategories - 1
            ' Counts are rebuilt from the blocks rather than adjusted incrementally. Each array
            ' keeps the size it had when the tract was created.
            mIACComponentCounts(_iIndex) = BuildingBlocks.IACCategoryValTotal(_iIndex)
        Next _iIndex

        ' Refresh the cache 
        RecalcCatProps()
    End Sub

    Public Sub RefreshBuildingBlocks()
        Dim _iBBIDs() As Integer
        Dim BB As BuildingBlock
        Dim _iID As Integer
        _iBBIDs = BuildingBlocks.GetKeys
        For Each _iID In _iBBIDs
            BB = BuildingBlocks.GetBuildingBlockByID(_iID)
            ' Remove then add re-runs the cache updates and sets BB.Tract to this tract again. The
            ' keys are copied first because each pass changes the collection.
            RemoveBuildingBlock(BB)
            AddBuildingBlock(BB)
        Next _iID
    End Sub

    ' Returns false if more than 1 single unit group of contguous BB in the tract
    Public Function IsInternallyContiguous(Optional ByVal IgnoringBB As BuildingBlock = Nothing) As Boolean
        ' the BuildingBlocks collection should never have any elements marked as external. 

        If BuildingBlocks.Count <= 1 Then Return True
        Dim BBGroup As New BuildingBlocks
        Dim BB As BuildingBlock
        Dim SeedBB As BuildingBlock

        With BuildingBlocks
            If IgnoringBB Is Nothing Then
                ' Here we seed the BBgroup starting at one BB 
                SeedBB = .First
                BBGroup = SeedBB.FindAllNetworkedNeighbours(BBGroup)
            Else
                ' Here we seed the BBgroup starting at one BB that is not Ignore BB but make 
                ' sure we ignore IgnoringBB
                For Each BB In BuildingBlocks
                    If BB.ID <> IgnoringBB.ID Then
                        SeedBB = BB
                        Exit For
                    End If
                Next
                BBGroup = SeedBB.FindAllNetworkedNeighbours(BBGroup, IgnoringBB.ID)
                ' The ignored block was kept out of the search, so it is added back here. That way
                ' ContainsAll asks only whether all the other blocks are still connected without
                ' it.
                BBGroup.Add(IgnoringBB)
            End If

            If BBGroup.ContainsAll(BuildingBlocks) Then Return True

        End With

        Return False
    End Function

#End Region
End Class


''' <summary>
''' Holds the neighbouring tract and the total length of the boundary shared with it.
''' </summary>
Public Class TractBoundary
    Private mOtherTract As Tract
    Private mBoundaryLength As Double

    Public Property Tract() As Tract
        Get
            Return mOtherTract
        End Get
        Set(ByVal Value As Tract)
            mOtherTract = Value
        End Set
    End Property

    Public Property BoundaryLength() As Double
        Get
            Return mBoundaryLength
        End Get
        Set(ByVal Value As Double)
            mBoundaryLength = Value
        End Set
    End Property

    Public Sub AddToBoundary(ByVal value As Double)
        mBoundaryLength = mBoundaryLength + value

    End Sub

    Public Sub doDebug()
        clsOutput.PrintLine("Tract ID : " & mOtherTract.ID)
        clsOutput.PrintLine("Boundary length   : " & mBoundaryLength)
    End Sub

End Class


' ******************************************** TRACTS **************************************


Public Class Tracts
    Implements System.Collections.IEnumerable

    Private mColTracts As New Dictionary(Of Integer, Tract)

    Public Function GetEnumerator() As System.Collections.IEnumerator _
            Implements System.Collections.IEnumerable.GetEnumerator
        Return mColTracts.Values.GetEnumerator() ' Returns enumerator for the collection.
    End Function

    Public Sub New()
    End Sub

    Public Function All() As Tract()
        ReDim All(mColTracts.Count - 1)
        mColTracts.Values.CopyTo(All, 0)
    End Function

    Public Function RandomPick() As Tract
        ' Picks a random Tract from the Tracts collection
        Dim randomID As Integer = GetKeys()(rand.Next(mColTracts.Count))
        Return mColTracts(randomID)
    End Function

    Public Function BBListAsText() As String
        Dim BBIDListByTract(mColTracts.Count - 1) As String
        Dim _ITract As Integer = 0
        Dim Tract As AZM.Tract
        For Each Tract In mColTracts.Values
            BBIDListByTract(_ITract) = Tract.ListBBIDs
            _ITract += 1
        Next
        ' Sorting the per-tract strings makes the text independent of collection order. Empty
        ' tracts add empty entries between the colons.
        Array.Sort(BBIDListByTract) ' More robust for comparitive output
        Return String.Join(":", BBIDListByTract)
    End Function

    Public ReadOnly Property NonEmpty() As Tracts
        Get
            ' Returns a new tracts collection containing non empty tracts
            Dim CurrentTracts As New Tracts
            For Each T As Tract In Me
                If T.BuildingBlocks.Count > 0 Then
                    ' The new collection holds the same Tract objects, not copies.
                    CurrentTracts.Add(T)
                End If
            Next T
            Return CurrentTracts
        End Get
    End Property

    Public ReadOnly Property TotalArea() As Double
        Get
            Dim total As Double
            Dim T As Tract
            total = 0
            For Each T In Me
                total = total + T.area
            Next T
            Return total
        End Get
    End Property


    ' ************************************* Tracts Collection Class :
    Public Sub Add(ByVal value As Tract)
        ' add new Tract to the collection.
        If exists(value.ID) Then
            Throw New Exception("Error in Tract.add() Tract already exists of ID " & value.ID)
        End If
        ' Tracts are keyed by the ID they have when added. Changing a tract's ID afterwards leaves
        ' it under its old key.
        mColTracts.Add(value.ID, value)
    End Sub

    Public Sub Remove(ByVal value As Tract)
        ' Remove method for the collection.
        If Not exists(value.ID) Then
            Throw New Exception("Error in Tracts.Remove(). " & value.ID & " doesn't exist")
        End If
        mColTracts.Remove(value.ID)
    End Sub

    Public ReadOnly Property count() As Integer
        ' Count method for the collection.
        Get
            Return mColTracts.Count
        End Get
    End Property

    Public Function exists(ByVal ID As Integer) As Boolean
        Return mColTracts.ContainsKey(ID)
    End Function

    ' True if no tract is below a minimum threshold or over a maximum threshold.
    Public Function WithinThreshold() As Boolean
        ' An empty collection counts as within threshold.
        For Each T As Tract In Me
            If (T.IsSubThreshold OrElse T.IsOverThreshold) Then Return False
        Next
        Return True
    End Function

    ' #### Caculate total value of a category index for the tracts
    Default Public ReadOnly Property CategoryCountByIndex(ByVal Index As Integer) As Double
        Get
            CategoryCountByIndex = 0
            For Each t As Tract In Me
                CategoryCountByIndex += t.CategoryValByIndex(Index)
            Next
        End Get
    End Property

    ' ####  Refresh cache of Catagory counts for the tracts
    ' When the opt.IACvarGroups changes - the tracts should be recalculated. 
    Public Sub RefreshCachedCategoryCounts()
        For Each t As Tract In Me
            t.RefreshCachedCategoryCounts()
        Next
    End Sub

    ' ***** Random access bits
    ' #### Randomise the Tracts collection :
    Public Sub Randomize()
        Dim result As New Dictionary(Of Integer, Tract)
        Dim used As New SortedList(Of Integer, Integer)
        Dim newKey, oldKey As Integer

        'Capacity ensures arrays are at the correct size from the outset - avoiding performance problems.

        used.Capacity = mColTracts.Count
        ' Each tract gets a distinct random key, and the SortedList keeps them ordered by that
        ' key. The retry loop is needed because SortedList.Add throws on a duplicate key.
        For Each oldKey In mColTracts.Keys
            newKey = rand.Next()
            Do While used.ContainsKey(newKey)
                newKey = rand.Next()
            Loop
            used.Add(newKey, oldKey)
        Next oldKey

        ' The new dictionary is filled in random-key order, and later For Each loops over the
        ' collection rely on that order.
        For Each oldKey In used.Values
            result.Add(oldKey, mColTracts(oldKey))
        Next
        ' Replace the collection with one in random order.
        mColTracts = result
    End Sub

    ' ##### GetKeys : used by Randomise procedures 
    Private Function GetKeys() As Integer()
        ReDim GetKeys(mColTracts.Count - 1)
        mColTracts.Keys.CopyTo(GetKeys, 0)
    End Function

    ' ##### GetTractByID 
    Public ReadOnly Property GetTractByID(ByVal ID As Integer) As Tract
        Get
            ' An unknown ID makes the dictionary indexer throw a KeyNotFoundException.
            Return mColTracts(ID)
        End Get
    End Property

    Public Sub RefreshBuildingBlocks()
        ' Refresh building blocks
        For Each T As Tract In Me
            T.RefreshBuildingBlocks()
        Next
    End Sub

    Public ReadOnly Property TotalPerimeter() As Double
        Get
            Dim tot As Double
            Dim t As Tract
            tot = 0
            For Each t In Me
                tot += t.TotalPerimeter()
            Next t
            TotalPerimeter = tot
        End Get
    End Property

    Public Sub saveBBData(ByVal final As Boolean)
        clsOutput.Mode = Output.SingleFileModes.onlycomments
        Dim fName As String = outputFile
        ' The interim file sits next to the output file with "_Interim" added, so zones.csv
        ' becomes zones_Interim.csv.
        Dim altFname As String = Path.GetDirectoryName(outputFile) & "\" & _
            Path.GetFileNameWithoutExtension(outputFile) & "_Interim.csv"
        If final Then
            ' A final save deletes any interim file, so only the final allocation remains.
            If File.Exists(altFname) Then
                File.Delete(altFname)
            End If
        Else
            fName = altFname
        End If
        If clsOutput.CheckFileOKandOpen(fName, False) Then
            clsOutput.PrintLine("BldBlID,TractID")
            Dim T As Tract
            ' One row is written per block. Tracts with no blocks write nothing.
            For Each T In Me
                Dim BB As BuildingBlock
                For Each BB In T.BuildingBlocks
                    clsOutput.PrintLine(BB.ID & "," & T.ID)
                Next BB
            Next T
            clsOutput.closeFile()
            If final Then
                Trace.WriteLine("Tract composition saved to " & fName)
            End If
        End If
        ' The output mode is set back to tableOfData even when the file could not be opened.
        clsOutput.Mode = Output.SingleFileModes.tableOfData
    End Sub
End Class
