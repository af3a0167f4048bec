' Holds the building blocks that are grouped into tracts. Each block keeps its target-variable
' values, area, region and tract, plus a map of neighbour boundaries keyed by neighbour ID and one
' external boundary. BuildingBlocks stores blocks keyed by ID and runs steps over the whole set.
' Setup order matters: neighbours and external lengths are added first, then CachePerimeters fixes
' each perimeter, then FlagInvalidBdys uses those perimeters to mark boundaries.
' FilteredNeighbours(True) follows only boundaries left valid, and it drives tract search,
' connectivity walks and NeighbourExists.
Option Explicit On
Option Infer Off
Option Compare Binary

Public Class BuildingBlock

#Region "Generic Properties"

#Region "Private vars"
    Private mID As Integer
    Private mIsExternal As Boolean
    ''' <summary>
    ''' Sized from opt.TargVarCount when the block is created, so valid indexes are 0 to
    ''' TargVarCount-1 and later option changes do not resize it.
    ''' </summary>
    Private mTargVars(MainModule.opt.TargVarCount - 1) As Double
    Private mRegion As String
    Private mArea As Double
    ''' <summary>
    ''' Keyed by the neighbouring block's ID, so a block can hold at most one boundary per
    ''' neighbour.
    ''' </summary>
    Private mNeighbours As New Dictionary(Of Integer, BuildingBlockBoundary)
    ''' <summary>
    ''' Starts at zero length, so a block has no external boundary until AddToExternalBoundary is
    ''' called.
    ''' </summary>
    Private mExternalBoundary As New BuildingBlockBoundary
    Private mTract As Tract
    Private mPerimeter As Double
#End Region

    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property
    Public Property IsExternal() As Boolean
        Get
            Return mIsExternal
        End Get
        Set(ByVal Value As Boolean)
            mIsExternal = Value
        End Set
    End Property
    Default Public Property TargV(ByVal index As Integer) As Double
        Get
            Return mTargVars(index)
        End Get
        Set(ByVal vInput As Double)
            mTargVars(index) = vInput
        End Set
    End Property
    Public Property Area() As Double
        Get
            Return mArea
        End Get
        Set(ByVal Value As Double)
            mArea = Value
        End Set
    End Property
    Public Property Region() As String
        Get
            Return mRegion
        End Get
        Set(ByVal Value As String)
            mRegion = Value
        End Set
    End Property
    Public Property Tract() As Tract
        Get
            Return mTract
        End Get
        Set(ByVal value As Tract)
            mTract = value
        End Set
    End Property
    Public ReadOnly Property AssignedToTract() As Boolean
        Get
            Return (Not (Me.Tract Is Nothing))
        End Get
    End Property

    Friend Function GetSuitableRecipientTract() As Tract
        'returns one suitable neighbouring tract, picked at random
        Dim bb As BuildingBlock
        ' A block with no tract has no tract of its own to exclude, so the search is refused.
        If Me.Tract Is Nothing Then Throw New Exception("Error in BuildingBlock.GetNeighbouringTracts, no tract in BB ID: " & ID)
        ' Collects each candidate tract at most once. For example, if valid neighbours sit in
        ' tracts 3, 3 and 5 and this block is in 5, only tract 3 is asked, and only once.
        Dim ts As New Tracts
        For Each bb In FilteredNeighbours(True)
            If Not bb.Tract Is Nothing Then
                If bb.Tract.ID <> Me.Tract.ID Then
                    If Not ts.exists(bb.Tract.ID) Then
                        If bb.Tract.ISBBSuitableToAdd(Me) Then
                            ts.Add(bb.Tract)
                        End If
                    End If
                End If
            End If
        Next
        ' Nothing tells the caller that no neighbouring tract will accept this block.
        If ts.count = 0 Then Return Nothing
        Return ts.RandomPick()
    End Function

    Public Function UnallocatedNeighbours() As BuildingBlocks
        Dim bb As BuildingBlock
        Dim bbs As New BuildingBlocks
        ' Only neighbours across valid boundaries count, and a neighbour counts when it has no
        ' tract yet.
        For Each bb In FilteredNeighbours(True)
            If bb.Tract Is Nothing Then
                bbs.Add(bb)
            End If
        Next
        Return bbs
    End Function
    Public Function CreateNewTract(ByVal NextTractID As Integer) As Tract
        Dim t As New Tract
        t.ID = NextTractID
        t.AddBuildingBlock(Me)
        Return t
    End Function

#End Region

#Region "Neighbourhood"
    Public ReadOnly Property NeighbourBndys() As Dictionary(Of Integer, BuildingBlockBoundary).ValueCollection
        Get
            Return mNeighbours.Values
        End Get
    End Property
    Public Function FilteredNeighbours(ByVal ValidBdy As Boolean) As BuildingBlocks
        Dim bbs As New BuildingBlocks
        For Each nb As BuildingBlockBoundary In NeighbourBndys
            ' With ValidBdy True this keeps neighbours whose boundary is not flagged invalid; with
            ' False it keeps only the flagged ones.
            If nb.InvalidBoundary = Not ValidBdy Then bbs.Add(nb.BuildingBlock)
        Next
        Return bbs
    End Function
    Public Function NeighbouringTracts(ByVal ExcludeInvalid As Boolean) As Tracts
        Dim t As New Tracts
        For Each nb As BuildingBlockBoundary In NeighbourBndys
            ' With ExcludeInvalid False every neighbour's tract is gathered, including across
            ' flagged boundaries; the exists check keeps each tract once.
            If ExcludeInvalid = False OrElse nb.InvalidBoundary = False Then
                Dim tr As Tract = nb.BuildingBlock.Tract
                If (Not tr Is Nothing) AndAlso Not t.exists(tr.ID) Then
                    t.Add(tr)
                End If
            End If
        Next
        Return t
    End Function
    Public Function OnRegionBdy() As Boolean
        'returns TRUE if buuilding block is on the region boundary
        If MainModule.opt.RespectRegions = False Then Return False
        For Each nb As BuildingBlockBoundary In NeighbourBndys
            If Me.Region <> nb.BuildingBlock.Region Then Return True
        Next
        Return False

    End Function


    Friend Property ExternalBoundary() As BuildingBlockBoundary
        Get
            Return mExternalBoundary
        End Get
        Set(ByVal value As BuildingBlockBoundary)
            mExternalBoundary = value
        End Set
    End Property
    Public Sub AddToExternalBoundary(ByVal value As Double)
        mExternalBoundary.AddToBoundary(value)
    End Sub
    Public ReadOnly Property HasExternalBoundary() As Boolean
        Get
            ' Only a positive accumulated length counts, so a zero-length external boundary reads
            ' as none.
            Return (Me.ExternalBoundary.BoundaryLength > 0)
        End Get
    End Property
    Public Sub CachePerimeter()
        'when structure is finished call this to set the perimeter. 
        Dim sum As Double
        For Each nb As BuildingBlockBoundary In NeighbourBndys
            sum += nb.BoundaryLength
        Next
        sum += Me.ExternalBoundary.BoundaryLength
        ' The sum is cached, so boundary lengths added afterwards do not show in Perimeter until
        ' this runs again.
        mPerimeter = sum
    End Sub
    Public ReadOnly Property Perimeter() As Double
        Get
            ' Returning 10^-7 instead of zero keeps the perimeter positive for a block with no
            ' boundary length. FlagInvalidBdys then gets a near-zero minimum-length threshold for
            ' its boundaries.
            If mPerimeter = 0.0# Then
                Return 10 ^ -7#
            Else
                Return mPerimeter
            End If
        End Get
    End Property
    ''' <summary>
    ''' Depth-first walk over valid boundaries that stays inside this block's tract. FoundList is
    ''' shared across the recursion, and each block is added before its own neighbours are visited,
    ''' so no block is entered twice. The starting block is only in the list if a neighbour leads
    ''' back to it.
    ''' </summary>
    Public Function FindAllNetworkedNeighbours(ByRef FoundList As BuildingBlocks) As BuildingBlocks
        For Each bb As BuildingBlock In FilteredNeighbours(True)
            If (Not FoundList.Exists(bb.ID)) AndAlso bb.Tract.ID = Me.Tract.ID Then
                FoundList.Add(bb)
                FoundList = bb.FindAllNetworkedNeighbours(FoundList)
            End If
        Next

        Return FoundList
    End Function
    Public Function FindAllNetworkedNeighbours(ByRef FoundList As BuildingBlocks, ByVal IgnoreBBID As Integer) As BuildingBlocks
        'overload version that ignores a BB
        For Each bb As BuildingBlock In FilteredNeighbours(True)
            ' The walk never enters the block with ID IgnoreBBID, so the result shows which
            ' same-tract blocks stay linked when that block is left out.
            If bb.ID <> IgnoreBBID AndAlso (Not FoundList.Exists(bb.ID)) AndAlso bb.Tract.ID = Me.Tract.ID Then
                FoundList.Add(bb)
                FoundList = bb.FindAllNetworkedNeighbours(FoundList, IgnoreBBID)
            End If
        Next
        Return FoundList
    End Function
    Public Function NeighbourExists(ByVal BuildingBlockID As Integer) As Boolean
        Return FilteredNeighbours(True).Exists(BuildingBlockID)
    End Function
    Friend Sub AddNeighbour(ByVal value As BuildingBlockBoundary)
        ' A block may not neighbour itself or an external block. A second boundary for the same
        ' neighbour ID makes Dictionary.Add throw. Only this block's side of the pair is stored
        ' here.
        If Me.ID = value.BuildingBlock.ID Then
            Throw New Exception("Building Block Error : Trying to add self as neighbour for : " & Me.ID)
        Else
            If value.BuildingBlock.IsExternal Then
                Throw New Exception("Building Block Error : Trying to add external BB as neighbour. BB id is " & Me.ID)
            End If
            mNeighbours.Add(value.BuildingBlock.ID, value)
        End If
    End Sub

    Public Sub RemoveContiguity(ByVal BuildingBlockID As Integer)
        ' Removing a neighbour that is not in the map is treated as an error rather than ignored.
        If Not mNeighbours.ContainsKey(BuildingBlockID) Then
            Throw New Exception("Building Block Error : Trying to remove neighbour that does not exist. BB id is " & Me.ID & ". Neighbour is " & BuildingBlockID)
        End If
        mNeighbours.Remove(BuildingBlockID)
    End Sub
    Friend Function GetNeighbour(ByVal BuildingBlockID As Integer) As BuildingBlockBoundary
        If mNeighbours.ContainsKey(BuildingBlockID) Then
            Return mNeighbours.Item(BuildingBlockID)
        Else
            ' A missing neighbour raises error number 5555 instead of returning Nothing.
            Err.Raise(5555, , "Neighbour does not exist " & BuildingBlockID)
        End If
    End Function
#End Region

#Region "Populated on demand"


    Public Property IACCategoryVal(ByVal index As Integer) As Integer
        Get
            Return mIACComponentCounts(index)
        End Get
        Set(ByVal Value As Integer)
            mIACComponentCounts(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Sized from opt.NumberOfIACCategories when the block is created, giving valid indexes 0 to
    ''' NumberOfIACCategories-1.
    ''' </summary>
    Private mIACComponentCounts(opt.NumberOfIACCategories - 1) As Integer

#End Region


End Class


' ******************************************** BUILDING BLOCKS **************************************


''' <summary>
''' The building blocks keyed by ID. For Each gives them in the order they were added, or in the
''' order of the last Randomize.
''' </summary>
Public Class BuildingBlocks
    Implements System.Collections.IEnumerable

    Private mColBBs As New Dictionary(Of Integer, BuildingBlock)

    Public Function GetEnumerator() As System.Collections.IEnumerator _
            Implements System.Collections.IEnumerable.GetEnumerator
        Return mColBBs.Values.GetEnumerator()
    End Function

    ''' <summary>
    ''' A new collection of the blocks whose Region is RegionName.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal RegionName As String) As BuildingBlocks
        Get
            Dim bbs As New BuildingBlocks
            For Each bb As BuildingBlock In Me
                ' The comparison is case-sensitive because of Option Compare Binary.
                If bb.Region = RegionName Then bbs.Add(bb)
            Next
            Return bbs
        End Get
    End Property

    Public Sub Add(ByVal value As BuildingBlock)
        ' A second block with the same ID makes Dictionary.Add throw.
        mColBBs.Add(value.ID, value)
    End Sub

    Public Sub Remove(ByVal ID As Integer)
        mColBBs.Remove(ID)
    End Sub

    Public Function Exists(ByVal ID As Integer) As Boolean
        Return mColBBs.ContainsKey(ID)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return mColBBs.Count
        End Get
    End Property

    Public Function GetBuildingBlockByID(ByVal ID As Integer) As BuildingBlock
        Return mColBBs(ID)
    End Function

    Public Function GetKeys() As Integer()
        ' An empty collection gives a zero-length array, because the upper bound is -1.
        ReDim GetKeys(mColBBs.Count - 1)
        mColBBs.Keys.CopyTo(GetKeys, 0)
    End Function

    ''' <summary>
    ''' A copy, for loops that change the collection.
    ''' </summary>
    Public Function All() As BuildingBlock()
        ReDim All(mColBBs.Count - 1)
        mColBBs.Values.CopyTo(All, 0)
    End Function

    Public ReadOnly Property First() As BuildingBlock
        Get
            ' Returns the first block in enumeration order, or Nothing when the collection is
            ' empty.
            For Each bb As BuildingBlock In Me
                Return bb
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' As Tracts.Randomize: each block gets a distinct key from rand and the collection is rebuilt
    ''' in key order, so one RandomSeed gives one order.
    ''' </summary>
    Public Sub Randomize()
        Dim used As New SortedList(Of Integer, BuildingBlock)
        Dim newKey As Integer
        For Each bb As BuildingBlock In Me
            ' Redraws until the key is unused, so two blocks never share a sort key.
            Do
                newKey = rand.Next()
            Loop While used.ContainsKey(newKey)
            used.Add(newKey, bb)
        Next
        ' A fresh dictionary filled in ascending key order sets the new For Each order. Block IDs
        ' stay the dictionary keys.
        mColBBs = New Dictionary(Of Integer, BuildingBlock)
        For Each bb As BuildingBlock In used.Values
            mColBBs.Add(bb.ID, bb)
        Next
    End Sub

    Public ReadOnly Property TotalArea() As Double
        Get
            Dim total As Double
            For Each bb As BuildingBlock In Me
                total += bb.Area
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property IACCategoryValTotal(ByVal index As Integer) As Integer
        Get
            Dim total As Integer
            For Each bb As BuildingBlock In Me
                total += bb.IACCategoryVal(index)
            Next
            Return total
        End Get
    End Property

    ''' <summary>
    ''' True when every block of other is in this collection, matched by ID.
    ''' </summary>
    Public Function ContainsAll(ByVal other As BuildingBlocks) As Boolean
        For Each bb As BuildingBlock In other
            ' An empty other collection gives True.
            If Not Exists(bb.ID) Then Return False
        Next
        Return True
    End Function

    Public Sub RemoveExternalBlocks()
        ' Iterates the copy from All, because removing from the dictionary while enumerating it
        ' directly would throw.
        For Each bb As BuildingBlock In All()
            If bb.IsExternal Then Remove(bb.ID)
        Next
    End Sub

    Public Sub DeAllocateAll()
        For Each bb As BuildingBlock In Me
            ' After this, AssignedToTract is False for every block in this collection.
            bb.Tract = Nothing
        Next
    End Sub

    ''' <summary>
    ''' True when a block on its own is over the maximum threshold of a variable.
    ''' </summary>
    Public ReadOnly Property UpperThresholdBreachesPresent() As Boolean
        Get
            For Each bb As BuildingBlock In Me
                For iIndex As Integer = 0 To opt.TargVarCount - 1
                    With opt.TargThreshVars(iIndex)
                        ' Stops at the first block and variable found over a set maximum.
                        If .MaxThreshSet AndAlso bb(iIndex) > .MaxThresh Then Return True
                    End With
                Next iIndex
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A new collection of the blocks that on their own are below the minimum threshold of a
    ''' variable.
    ''' </summary>
    Public ReadOnly Property BreachingBBs() As BuildingBlocks
        Get
            Dim bbs As New BuildingBlocks
            For Each bb As BuildingBlock In Me
                For iIndex As Integer = 0 To opt.TargVarCount - 1
                    With opt.TargThreshVars(iIndex)
                        If .MinThreshSet AndAlso bb(iIndex) < .MinThresh Then
                            bbs.Add(bb)
                            ' Leaving the variable loop after the first breach adds each block
                            ' once, so a block below several minimums does not make Add throw on a
                            ' duplicate ID.
                            Exit For
                        End If
                    End With
                Next iIndex
            Next
            Return bbs
        End Get
    End Property

    Public Sub CachePerimeters()
        For Each bb As BuildingBlock In Me
            bb.CachePerimeter()
        Next
    End Sub

    ''' <summary>
    ''' Marks the neighbour boundaries that do not count for contiguity: with RespectRegions one
    ''' between two regions; unless it is an island link, with IgnoreBishopsContig one of zero length
    ''' and with MinBdyLenSet one shorter than MinBdyLenPerc percent of the smaller perimeter of its
    ''' two blocks. Each rule gives both sides of a pair the same flag. Call after CachePerimeters.
    ''' </summary>
    Public Sub FlagInvalidBdys()
        For Each bb As BuildingBlock In Me
            For Each nb As BuildingBlockBoundary In bb.NeighbourBndys
                With nb
                    ' Each boundary is worked out from its own side and the flag is overwritten on
                    ' every call. Example: with MinBdyLenPerc 5 and perimeters 200 and 80, the
                    ' threshold is 5/100*80 = 4, so a length of 3 is flagged unless IslandOverride
                    ' is set.
                    .InvalidBoundary = (opt.RespectRegions AndAlso bb.Region <> .BuildingBlock.Region) _
                        OrElse (Not .IslandOverride AndAlso ((opt.IgnoreBishopsContig AndAlso .BoundaryLength = 0) _
                        OrElse (opt.MinBdyLenSet AndAlso .BoundaryLength < opt.MinBdyLenPerc / 100 * Math.Min(bb.Perimeter, .BuildingBlock.Perimeter))))
                End With
            Next
        Next
    End Sub

End Class
