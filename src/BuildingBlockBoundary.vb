''' <summary>
''' Describes one side of an edge between two building blocks. The owning block stores it keyed by
''' the other block's ID, with that block, the accumulated shared length, an island flag and the
''' invalid flag. It also serves as a block's external boundary. AddToBoundary grows the length,
''' BuildingBlocks.FlagInvalidBdys sets InvalidBoundary from the length and IslandOverride, and
''' FilteredNeighbours reads that flag.
''' </summary>
Public Class BuildingBlockBoundary
    Private mOtherBuildingBlock As BuildingBlock
    Private mBoundaryLength As Double = 0.0#
    Private mIslandOverride As Boolean = False
    Private mInvalidBoundary As Boolean = False 'used to indicate that a tract boundary is invalid for analysis purposes (used in QC)
    Public Property BuildingBlock() As BuildingBlock
        Get
            BuildingBlock = mOtherBuildingBlock
        End Get
        Set(ByVal vInput As BuildingBlock)
            mOtherBuildingBlock = vInput
        End Set
    End Property
    Public Property BoundaryLength() As Double
        Get
            BoundaryLength = mBoundaryLength
        End Get
        Set(ByVal vInput As Double)
            mBoundaryLength = vInput
        End Set
    End Property
    Public Property IslandOverride() As Boolean
        Get
            Return mIslandOverride
        End Get
        Set(ByVal value As Boolean)
            mIslandOverride = value
        End Set
    End Property

    Public Property InvalidBoundary() As Boolean
        Get
            Return mInvalidBoundary
        End Get
        Set(ByVal value As Boolean)
            mInvalidBoundary = value
        End Set
    End Property
    Public Sub AddToBoundary(ByVal value As Double)
        mBoundaryLength += value
    End Sub

End Class
