Option Strict On
Imports System.Math


Public Class Scores
#Region "Variable Declarations"
    Private mTarScore() As Double
    ''' <summary>
    ''' Sized from the option count when the object is built, so the options must be loaded first;
    ''' the constructor later trims it to the targeted variables only.
    ''' </summary>
    Private mTargVarIndex(MainModule.opt.TargVarCount - 1) As Integer
    Private mP2AScore As Double
    Private mIACScore As Double
    Private mBestIteration As Integer
#End Region

#Region "Public Methods"
    Public Sub New()
        'Determine which variables have targets
        Dim TarScoreCount As Integer = 0
        ' Position tarindex in the score arrays maps to variable index mTargVarIndex(tarindex),
        ' packed in option order.
        For i As Integer = 0 To MainModule.opt.TargVarCount - 1
            If MainModule.opt.TargThreshVars(i).TargetSet Then
                mTargVarIndex(TarScoreCount) = i
                TarScoreCount += 1
            End If
        Next

        'Dim the Target score array
        ReDim mTarScore(TarScoreCount - 1)
        ' With no targeted variables both arrays become empty and every score loop runs zero
        ' times.
        ReDim Preserve mTargVarIndex(TarScoreCount - 1)
        Reset()
    End Sub
    Public Sub Reset()
        'Resets all scores to their maximum values.

        IACScore = -1.7E+308
        P2AScore = 0.00000001
        For i As Integer = 0 To mTarScore.GetUpperBound(0)
            Me.TarScore(i) = 1.7E+308
        Next i
    End Sub
    ''' <summary>
    ''' Assumes OtherScore has at least as many target scores as this one; BestIteration is not
    ''' copied.
    ''' </summary>
    Public Sub CopyFrom(ByVal OtherScore As Scores)
        '  Copies scores from another structure
        Me.IACScore = OtherScore.IACScore
        Me.P2AScore = OtherScore.P2AScore
        For i As Integer = 0 To mTarScore.GetUpperBound(0)
            Me.TarScore(i) = OtherScore.TarScore(i)
        Next i
    End Sub
#End Region

#Region "Public Properites"
    Default Public Property TarScore(ByVal index As Integer) As Double
        Get
            Return mTarScore(index)
        End Get
        Set(ByVal Value As Double)
            'Don't set a target score to 0
            'Because a tract may not have pixels in the targeting variable
            'and then if the score was not changed, then the block would be stuck there
            mTarScore(index) = Value
            ' CompareScores divides by these scores, so an exact zero would give an infinite or
            ' NaN ratio; negative values are stored unchanged.
            If Value = 0 Then mTarScore(index) = 0.00000001
        End Set
    End Property
    Public ReadOnly Property TarScoreCount() As Integer
        Get
            Return mTarScore.GetLength(0)
        End Get
    End Property
    Public ReadOnly Property TarVarIndex(ByVal index As Integer) As Integer
        Get
            Return mTargVarIndex(index)
        End Get
    End Property
    Public Property P2AScore() As Double
        Get
            Return mP2AScore
        End Get
        Set(ByVal Value As Double)
            'Use the same logic as for the TarScore
            mP2AScore = Value
            If Value = 0 Then mP2AScore = 0.00000001
        End Set
    End Property
    Public Property IACScore() As Double
        Get
            Return mIACScore
        End Get
        Set(ByVal Value As Double)
            'Use the same logic as for the TarScore
            mIACScore = Value
            If Value = 0 Then mIACScore = 0.00000001
        End Set
    End Property
    Public Property BestIteration() As Integer
        Get
            Return mBestIteration
        End Get
        Set(ByVal Value As Integer)
            mBestIteration = Value
        End Set
    End Property
#End Region

End Class
