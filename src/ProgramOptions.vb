''' <summary>
''' Holds the settings for a run in classes and structures marked Serializable. The exception is
''' NoGUI, which is marked NonSerialized and comes back as False after binary deserialization.
''' TargetThresholdVar describes one variable with a target, a tolerance in percent and optional
''' minimum and maximum thresholds. IACvarGroup names a group of categories with a weight and a
''' count. ProgramOptions keeps a list of each and recomputes its flags and totals from them on
''' every read. The order of the IAC group list defines one flat numbering of categories, in which
''' each group's categories follow those of the groups before it.
''' </summary>
<Serializable()> Public Structure TargetThresholdVar
    Public Name As String
    Public FileIndex As Integer
    Public Target As Integer
    Public TargetSet As Boolean
    ''' <summary>
    ''' Tolerance is a percentage of Target, so 10 widens the band by a tenth of Target on each
    ''' side.
    ''' </summary>
    Public Tolerance As Integer
    Public Weight As Integer
    Public MinThresh As Integer
    ''' <summary>
    ''' MinThreshSet gates MinThresh: while it is False, targetLower ignores MinThresh whatever
    ''' value it holds. MaxThreshSet, MaxThresh and targetUpper work the same way.
    ''' </summary>
    Public MinThreshSet As Boolean
    Public MaxThresh As Integer
    Public MaxThreshSet As Boolean
    Public ReadOnly Property targetLower() As Double
        Get
            ' The / operator yields a Double, so a Tolerance of 5 gives 0.05 rather than 0. For
            ' example, Target 200 with Tolerance 10 gives 200 - 20 = 180; with MinThreshSet True
            ' and MinThresh 190, the result is raised to 190.
            Dim newVal As Double = Target - (Target * (Tolerance / 100))
            If MinThreshSet AndAlso newVal < MinThresh Then
                Return MinThresh
            Else
                Return newVal
            End If
        End Get
    End Property
    Public ReadOnly Property targetUpper() As Double
        Get
            ' This mirrors targetLower: Target 200 with Tolerance 10 gives 220, which is lowered
            ' to 210 when MaxThreshSet is True and MaxThresh is 210.
            Dim newVal As Double = Target + (Target * (Tolerance / 100))
            If MaxThreshSet AndAlso newVal > MaxThresh Then
                Return MaxThresh
            Else
                Return newVal
            End If
        End Get
    End Property
End Structure
''' <summary>
''' Weight is summed by TotalIACCategoryWeight, and CategoryCount feeds the count and category-index
''' members of ProgramOptions.
''' </summary>
<Serializable()> Public Structure IACvarGroup
    Public Name As String
    Public Weight As Integer
    Public CategoryCount As Integer
    ''' <summary>
    ''' Sets all three fields in one call; the structure's parameterless default leaves Name as
    ''' Nothing and both numbers at 0.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Weight As Integer, ByVal CategoryCount As Integer)
        Me.Name = Name : Me.Weight = Weight : Me.CategoryCount = CategoryCount
    End Sub
End Structure

<Serializable()> Public Class ProgramOptions
    Private mSwapIterationCount As Integer
    Private mRunCount As Integer
    Private mRandomSeed As Integer = 0
    Private mIACSet As Boolean
    Private mP2ASet As Boolean
    Private mSAErrorMargin As Integer
    Private mUseSA As Boolean
    Private mIgnoreThresholdsInSwaps As Boolean = False
    Private mRespectRegions As Boolean
    Private mRegionToUse As String
    Private mMinBdyLenSet As Boolean
    Private mMinBdyLenPerc As Double
    Private mIgnoreBishopsContig As Boolean
    Private mAllowDonuts As Boolean
    Private mIACWeight As Double
    Private mP2AWeight As Double
    Private mLogDomainScores As Boolean
    Private mIRATargetBasedTractCount As Boolean
    Private mInputPATFile As String
    Private mInputAATFile As String
    <NonSerialized()> Private mNoGUI As Boolean
    Private mIDIndex As Integer
    Private mRegionIndex As Integer
    Private mPopIndex As Integer
    Private mAreaIndex As Integer
    Private mHomogStartIndex As Integer
    Private mHeader As Boolean
    ''' <summary>
    ''' The getter hands out this live list, so adding or removing items through TargThreshVars
    ''' changes the options directly. Its items are structures, so changing an item read by index
    ''' alters only a copy; the changed copy must be written back through the indexer.
    ''' </summary>
    Private mTargetVars As New List(Of TargetThresholdVar)
    Private mIACvarGroups As New List(Of IACvarGroup)
    Private mTestSpreadsheetReqd As Boolean
    Private mLogTracts As Boolean
    Private mReportStats As Boolean
    Private mIgnoreResultTractsWOBreachedBB As Boolean = False
    Public Sub New()
        mIgnoreThresholdsInSwaps = False
    End Sub
    Public Property LogIntermediateTractComp() As Boolean
        Get
            Return mLogTracts
        End Get
        Set(ByVal value As Boolean)
            mLogTracts = value
        End Set
    End Property
    Public Property ReportStatistics() As Boolean
        Get
            Return mReportStats
        End Get
        Set(ByVal value As Boolean)
            mReportStats = value
        End Set
    End Property
    ''' <summary>
    ''' Counts every variable in the list, including those whose TargetSet is False.
    ''' </summary>
    Public ReadOnly Property TargVarCount() As Integer
        Get
            Return mTargetVars.Count
        End Get
    End Property
    Public Property IRATargetBasedTractCount() As Boolean
        Get
            Return mIRATargetBasedTractCount
        End Get
        Set(ByVal Value As Boolean)
            mIRATargetBasedTractCount = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting replaces the list reference, so a list obtained earlier from the getter no longer
    ''' reflects the options.
    ''' </summary>
    Public Property TargThreshVars() As List(Of TargetThresholdVar)
        Get
            Return mTargetVars
        End Get
        Set(ByVal value As List(Of TargetThresholdVar))
            mTargetVars = value
        End Set
    End Property
    Public Property NoGUI() As Boolean
        Get
            Return mNoGUI
        End Get
        Set(ByVal value As Boolean)
            mNoGUI = value
        End Set
    End Property
    Public Property Header() As Boolean
        Get
            Return mHeader
        End Get
        Set(ByVal value As Boolean)
            mHeader = value
        End Set
    End Property
    ''' <summary>
    ''' This property is backed by mHomogStartIndex.
    ''' </summary>
    Public Property IACStartIndex() As Integer
        Get
            Return mHomogStartIndex
        End Get
        Set(ByVal value As Integer)
            mHomogStartIndex = value
        End Set
    End Property
    Public Property AreaIndex() As Integer
        Get
            Return mAreaIndex
        End Get
        Set(ByVal value As Integer)
            mAreaIndex = value
        End Set
    End Property
    Public Property RegionIndex() As Integer
        Get
            Return mRegionIndex
        End Get
        Set(ByVal value As Integer)
            mRegionIndex = value
        End Set
    End Property
    Public Property IDIndex() As Integer
        Get
            Return mIDIndex
        End Get
        Set(ByVal value As Integer)
            mIDIndex = value
        End Set
    End Property
    Public Property InputPATFile() As String
        Get
            Return mInputPATFile
        End Get
        Set(ByVal value As String)
            mInputPATFile = value
        End Set
    End Property
    Public Property InputAATFile() As String
        Get
            Return mInputAATFile
        End Get
        Set(ByVal value As String)
            mInputAATFile = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the CategoryCount of the first group whose Name matches. An unknown name returns 0,
    ''' the same result as a group with no categories.
    ''' </summary>
    Public Function GetIACvarGroupCategoryCount(ByVal CategoryName As String) As Integer
        For Each iac As IACvarGroup In mIACvarGroups
            If iac.Name = CategoryName Then Return iac.CategoryCount
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Gives the same total as NumberOfIACCategories: the sum of CategoryCount over all groups, or
    ''' 0 when there are none.
    ''' </summary>
    Public Function GetIACvarTotalCount() As Integer
        Dim Count As Integer
        For Each iac As IACvarGroup In mIACvarGroups
            Count += iac.CategoryCount
        Next
        Return Count
    End Function
    Public Sub AddIACvarGroup(ByVal value As IACvarGroup)
        mIACvarGroups.Add(value)
    End Sub
    Public Property IACvarGroups() As List(Of IACvarGroup)
        Get
            Return mIACvarGroups
        End Get
        Set(ByVal value As List(Of IACvarGroup))
            mIACvarGroups = value
        End Set
    End Property
    Public ReadOnly Property NumberOfIACCategories() As Integer
        Get
            Dim total As Integer
            For Each iac As IACvarGroup In mIACvarGroups
                total += iac.CategoryCount
            Next
            Return total
        End Get
    End Property
    ''' <summary>
    ''' Sums the groups' Weight fields rather than their category counts; an empty list gives 0.
    ''' </summary>
    Public ReadOnly Property TotalIACCategoryWeight() As Integer
        Get
            Dim total As Integer
            For Each iac As IACvarGroup In mIACvarGroups
                total += iac.Weight
            Next
            Return total
        End Get
    End Property
    ''' <summary>
    ''' Walks the groups, adding each CategoryCount to a running total, and returns the first group
    ''' whose total has reached Index. With group A of 3 and group B of 2, Index 0 to 3 gives A and
    ''' Index 4 or 5 gives B. An Index above 5, or any Index when there are no groups, gives the
    ''' empty string.
    ''' </summary>
    Public Function GetIACGroupNameByCatIndex(ByVal Index As Integer) As String
        Dim count As Integer = 0
        For Each iac As IACvarGroup In mIACvarGroups
            count += iac.CategoryCount
            If count >= Index Then
                Return iac.Name
            End If
        Next
        Return ""
    End Function
    Public Property RespectRegions() As Boolean
        Get
            Return mRespectRegions
        End Get
        Set(ByVal value As Boolean)
            mRespectRegions = value
        End Set
    End Property
    Public Property MinBdyLenSet() As Boolean
        Get
            Return mMinBdyLenSet
        End Get
        Set(ByVal value As Boolean)
            mMinBdyLenSet = value
        End Set
    End Property
    Public Property MinBdyLenPerc() As Double
        Get
            Return mMinBdyLenPerc
        End Get
        Set(ByVal value As Double)
            mMinBdyLenPerc = value
        End Set
    End Property
    Public Property IgnoreBishopsContig() As Boolean
        Get
            Return mIgnoreBishopsContig
        End Get
        Set(ByVal value As Boolean)
            mIgnoreBishopsContig = value
        End Set
    End Property
    Public Property RegionToUse() As String
        Get
            Return mRegionToUse
        End Get
        Set(ByVal value As String)
            mRegionToUse = value
        End Set
    End Property
    Public Property AllowDonuts() As Boolean
        Get
            Return mAllowDonuts
        End Get
        Set(ByVal value As Boolean)
            mAllowDonuts = value
        End Set
    End Property
    Public Property RandomSeed() As Integer
        Get
            Return mRandomSeed
        End Get
        Set(ByVal value As Integer)
            mRandomSeed = value
        End Set
    End Property
    Public Property SAErrorMargin() As Integer
        Get
            Return mSAErrorMargin
        End Get
        Set(ByVal Value As Integer)
            mSAErrorMargin = Value
        End Set
    End Property
    Public Property UseSA() As Boolean
        Get
            Return mUseSA
        End Get
        Set(ByVal Value As Boolean)
            mUseSA = Value
        End Set
    End Property
    ''' <summary>
    ''' Exposed as AllowUnderThresholdSwaps but stored in mIgnoreThresholdsInSwaps; it is False
    ''' unless set.
    ''' </summary>
    Public Property AllowUnderThresholdSwaps() As Boolean
        Get
            Return mIgnoreThresholdsInSwaps
        End Get
        Set(ByVal value As Boolean)
            mIgnoreThresholdsInSwaps = value
        End Set
    End Property
    Public Property NumberSwapIterations() As Integer
        Get
            Return mSwapIterationCount
        End Get
        Set(ByVal value As Integer)
            mSwapIterationCount = value
        End Set
    End Property
    Public Property NumberRuns() As Integer
        Get
            Return mRunCount
        End Get
        Set(ByVal value As Integer)
            mRunCount = value
        End Set
    End Property
    Public Property IACWeight() As Double
        Get
            Return mIACWeight
        End Get
        Set(ByVal value As Double)
            mIACWeight = value
        End Set
    End Property
    Public Property P2AWeight() As Double
        Get
            Return mP2AWeight
        End Get
        Set(ByVal value As Double)
            mP2AWeight = value
        End Set
    End Property
    Public Property IACSet() As Boolean
        Get
            Return mIACSet
        End Get
        Set(ByVal value As Boolean)
            mIACSet = value
        End Set
    End Property
    Public Property P2ASet() As Boolean
        Get
            Return mP2ASet
        End Get
        Set(ByVal value As Boolean)
            mP2ASet = value
        End Set
    End Property
    Public Property TestSpreadsheetReqd() As Boolean
        Get
            Return mTestSpreadsheetReqd
        End Get
        Set(ByVal value As Boolean)
            mTestSpreadsheetReqd = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by mIgnoreResultTractsWOBreachedBB, which starts as False.
    ''' </summary>
    Public Property IgnoreTractsWithUnbreachedBB() As Boolean
        Get
            Return mIgnoreResultTractsWOBreachedBB
        End Get
        Set(ByVal Value As Boolean)
            mIgnoreResultTractsWOBreachedBB = Value
        End Set
    End Property
    ''' <summary>
    ''' True when at least one variable has MinThreshSet; an empty list gives False. MaxThreshSet
    ''' and TargetSet below follow the same pattern for their own flags.
    ''' </summary>
    Public ReadOnly Property MinThreshSet() As Boolean
        Get
            For Each tv As TargetThresholdVar In TargThreshVars
                If tv.MinThreshSet Then Return True
            Next
            Return False
        End Get
    End Property
    Public ReadOnly Property MaxThreshSet() As Boolean
        Get
            For Each tv As TargetThresholdVar In TargThreshVars
                If tv.MaxThreshSet Then Return True
            Next
            Return False
        End Get
    End Property
    Public ReadOnly Property TargetSet() As Boolean
        Get
            For Each tv As TargetThresholdVar In TargThreshVars
                If tv.TargetSet Then Return True
            Next
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Or does not short-circuit, so TargetSet's loop runs even when IACSet is True. Thresholds do
    ''' not count as scoring: a run with only MinThresh set has NoScoringSet True but
    ''' NoConstraintsSet False.
    ''' </summary>
    Public ReadOnly Property NoScoringSet() As Boolean
        Get
            Return Not (IACSet Or P2ASet Or TargetSet)
        End Get
    End Property
    Public ReadOnly Property NoConstraintsSet() As Boolean
        Get
            Return Not (IACSet Or MinThreshSet Or MaxThreshSet Or P2ASet Or TargetSet)
        End Get
    End Property
    ''' <summary>
    ''' As the Default property, this is what indexing a ProgramOptions instance with one integer
    ''' reads. It returns where group k's categories begin in the flat numbering: groups of 3, 2 and
    ''' 4 categories give 0 for k = 0, 3 for k = 1 and 5 for k = 2. A k past the group count makes
    ''' the List indexer throw ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property IACBaseIndex(ByVal varGrpIndex As Integer) As Integer
        Get
            Dim returnVal As Integer = 0
            For i As Integer = 0 To varGrpIndex - 1
                returnVal += IACvarGroups(i).CategoryCount
            Next
            Return returnVal
        End Get
    End Property
    Public ReadOnly Property UseLogDomainScores() As Boolean
        Get
            Return mLogDomainScores
        End Get
    End Property

End Class
