Option Strict On
Imports System.Math


'Class calcs the score on the passed tract collection.
Friend Class Scorer
#Region "Variable Declarations"
    Public Enum CompareResult As Byte
        WORSE = 0
        BETTER = 1
        SAME = 2
    End Enum
    Public Enum Status As Byte
        ITERATION_STARTING = 0
        SWAP_IN_PROGRESS = 1
        ITERATION_COMPLETE = 2
    End Enum
    Private mNumberIACCalcs As Integer
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' When P2A or IAC is off, that score keeps its Reset value; CompareScores reads it only under
    ''' the same flag.
    ''' </summary>
    Public Function GetScores(ByVal tracts As Tracts) As Scores

        Dim CurrentScore As New Scores
        For tarindex As Integer = 0 To CurrentScore.TarScoreCount - 1
            CurrentScore.TarScore(tarindex) = getCstTP(tracts, CurrentScore.TarVarIndex(tarindex))
        Next tarindex
        If MainModule.opt.P2ASet Then CurrentScore.P2AScore = GetCstP2A(tracts)
        If MainModule.opt.IACSet Then CurrentScore.IACScore = GetIACScoreForAllGroups(tracts)

        Return CurrentScore
    End Function
    ''' <summary>
    ''' Scores is a class, so this changes and returns the same object the caller passed in. Each
    ''' term removed must equal the one added for the same tract values, or the total drifts from
    ''' what GetScores would give. For a target of 10 and a donor value of 13, 9 is removed.
    ''' </summary>
    Public Function RemoveFromScores(ByVal CurrentScore As Scores, ByVal DonorTract As Tract, ByVal RecipientTract As Tract) As Scores
        'This routine given the original Donor and Recipient Scores, removes the
        'Donor and Recipient Tract from the scores.
        'This can be accomplished quicker than a complete rescore.
        Dim VarIndex As Integer
        For tarindex As Integer = 0 To CurrentScore.TarScoreCount - 1
            VarIndex = CurrentScore.TarVarIndex(tarindex)
            CurrentScore.TarScore(tarindex) -= Pow(DonorTract.TargV(VarIndex) - MainModule.opt.TargThreshVars(VarIndex).Target, 2)
            CurrentScore.TarScore(tarindex) -= Pow(RecipientTract.TargV(VarIndex) - MainModule.opt.TargThreshVars(VarIndex).Target, 2)
        Next tarindex
        If MainModule.opt.P2ASet Then
            ' Same perimeter squared over area term that GetCstP2A sums; a zero area makes it
            ' infinite.
            CurrentScore.P2AScore -= (Pow(DonorTract.TotalPerimeter, 2) / DonorTract.area)
            CurrentScore.P2AScore -= (Pow(RecipientTract.TotalPerimeter, 2) / RecipientTract.area)
        End If

        Return CurrentScore

    End Function
    Public Function AddToScores(ByVal CurrentScore As Scores, ByVal DonorTract As Tract, ByVal RecipientTract As Tract) As Scores
        'This routine given the original Donor and Recipient Scores, adds the
        'Donor and Recipient Tract to the scores.
        'This can be accomplished quicker than a complete rescore.
        Dim VarIndex As Integer
        For tarindex As Integer = 0 To CurrentScore.TarScoreCount - 1
            VarIndex = CurrentScore.TarVarIndex(tarindex)
            CurrentScore.TarScore(tarindex) += Pow(DonorTract.TargV(VarIndex) - MainModule.opt.TargThreshVars(VarIndex).Target, 2)
            CurrentScore.TarScore(tarindex) += Pow(RecipientTract.TargV(VarIndex) - MainModule.opt.TargThreshVars(VarIndex).Target, 2)
        Next tarindex

        If MainModule.opt.P2ASet Then
            CurrentScore.P2AScore += (Pow(DonorTract.TotalPerimeter, 2) / DonorTract.area)
            CurrentScore.P2AScore += (Pow(RecipientTract.TotalPerimeter, 2) / RecipientTract.area)
        End If

        Return CurrentScore

    End Function
    ''' <summary>
    ''' Single-tract form, adding only the recipient's terms.
    ''' </summary>
    Public Function AddToScores(ByVal CurrentScore As Scores, ByVal RecipientTract As Tract) As Scores
        'This routine given the original Recipient Scores, adds the
        'Recipient Tract to the scores.
        'This can be accomplished quicker than a complete rescore.
        Dim VarIndex As Integer
        For tarindex As Integer = 0 To CurrentScore.TarScoreCount - 1
            VarIndex = CurrentScore.TarVarIndex(tarindex)
            CurrentScore.TarScore(tarindex) += Pow(RecipientTract.TargV(VarIndex) - MainModule.opt.TargThreshVars(VarIndex).Target, 2)
        Next tarindex

        If MainModule.opt.P2ASet Then
            CurrentScore.P2AScore += (Pow(RecipientTract.TotalPerimeter, 2) / RecipientTract.area)
        End If

        Return CurrentScore

    End Function
    ''' <summary>
    ''' Target and P2A ratios are old over new, so a drop in those totals gives a ratio above 1. For
    ''' an old target score of 200 and a new one of 100 the ratio is 2, or 0.301 in the log domain;
    ''' the ratios are then weighted and averaged.
    ''' </summary>
    Public Function CompareScores(ByVal OldScores As Scores, ByVal NewScores As Scores, ByVal IterNumber As Integer, ByVal LogScores As Boolean) As CompareResult
        'Returns the result of the compare 
        'This routine compares the new score to the old score and returns 
        '0 if the new score is worse than the old score
        '1 if the new score is better than the old score
        '2 if the new score is the same as the old score
        'Done by comparing the ratio of the new score to the old score with
        ' the ratio for the compared score

        Dim ChangeRatio As Double
        Dim TotChangeRatio As Double
        Dim TotRatioWeight As Double
        Dim VarIndex As Integer
        Dim ThisVarName As String
        For tarindex As Integer = 0 To NewScores.TarScoreCount - 1
            VarIndex = NewScores.TarVarIndex(tarindex)
            ChangeRatio = OldScores.TarScore(tarindex) / NewScores.TarScore(tarindex)
            If MainModule.opt.UseLogDomainScores Then ChangeRatio = Log10(ChangeRatio)
            TotChangeRatio += ChangeRatio * MainModule.opt.TargThreshVars(VarIndex).Weight
            TotRatioWeight += MainModule.opt.TargThreshVars(VarIndex).Weight
            If LogScores Then
                If MainModule.opt.TestSpreadsheetReqd Then
                    ThisVarName = MainModule.opt.TargThreshVars(VarIndex).Name
                    AddToCSVRowColl(ThisVarName & "ChangeRatio", CStr(ChangeRatio))
                    AddToCSVRowColl(ThisVarName & "NewScore", CStr(NewScores.TarScore(tarindex)))
                    AddToCSVRowColl(ThisVarName & "OldScore", CStr(OldScores.TarScore(tarindex)))
                    AddToCSVRowColl(ThisVarName & "Weight", CStr(MainModule.opt.TargThreshVars(VarIndex).Weight))
                End If
            End If
        Next tarindex

        If MainModule.opt.P2ASet Then  'This correctly catches the case of all vars locked
            ChangeRatio = OldScores.P2AScore / NewScores.P2AScore
            If MainModule.opt.UseLogDomainScores Then ChangeRatio = Log10(ChangeRatio)
            TotChangeRatio += ChangeRatio * MainModule.opt.P2AWeight
            TotRatioWeight += MainModule.opt.P2AWeight
            If LogScores Then
                If MainModule.opt.TestSpreadsheetReqd Then
                    AddToCSVRowColl("P2AChangeRatio", CStr(ChangeRatio))
                    AddToCSVRowColl("P2ANewScore", CStr(NewScores.P2AScore))
                    AddToCSVRowColl("P2AOldScore", CStr(OldScores.P2AScore))
                    AddToCSVRowColl("P2AWeight", CStr(MainModule.opt.P2AWeight))
                End If
            End If
        End If

        If MainModule.opt.IACSet Then  'This correctly catches the case of all vars locked
            'Note that for IAC, a higher value (more homogeneous tracts) is what we want
            'so the new score is on top
            ChangeRatio = NewScores.IACScore / OldScores.IACScore
            If MainModule.opt.UseLogDomainScores Then ChangeRatio = Log10(ChangeRatio)
            TotChangeRatio += ChangeRatio * MainModule.opt.IACWeight
            TotRatioWeight += MainModule.opt.IACWeight
            If LogScores Then
                If MainModule.opt.TestSpreadsheetReqd Then
                    AddToCSVRowColl("IACChangeRatio", CStr(ChangeRatio))
                    AddToCSVRowColl("IACNewScore", CStr(NewScores.IACScore))
                    AddToCSVRowColl("IACOldScore", CStr(OldScores.IACScore))
                    AddToCSVRowColl("IACWeight", CStr(MainModule.opt.IACWeight))
                End If
            End If
        End If

        ' If nothing is scored or every weight is zero this is 0/0, NaN, and every test below
        ' fails, giving WORSE.
        Dim OverallChangeRatio As Double = TotChangeRatio / TotRatioWeight
        If MainModule.opt.TestSpreadsheetReqd Then
            ' Logged before the annealing factor and the log offset are applied.
            AddToCSVRowColl("OverallChangeRatio", CStr(TotChangeRatio / TotRatioWeight))
        End If

        If MainModule.opt.UseSA Then
            If MainModule.opt.NumberSwapIterations > 1 Then
                Dim SAFactor As Double = Utils.GetSAFactor(IterNumber, MainModule.opt.NumberSwapIterations, MainModule.opt.SAErrorMargin)
                ' The annealing factor is added in linear terms, so in the log domain the average
                ' is turned back into a ratio first. A log ratio of 0 with a factor of 0.05
                ' becomes log10(1.05), about 0.021.
                If MainModule.opt.UseLogDomainScores Then
                    OverallChangeRatio = Log10(Pow(10, OverallChangeRatio) + SAFactor)
                Else
                    OverallChangeRatio += SAFactor
                End If
            End If
        End If

        'Add one to make the case of no change equivalent to 1, as with non-log ratios
        If MainModule.opt.UseLogDomainScores Then OverallChangeRatio += 1

        Dim Result As CompareResult
        ' Exact Double comparison: SAME needs a ratio of exactly 1, so any tiny difference counts
        ' as BETTER or WORSE.
        If OverallChangeRatio > 1 Then
            Result = CompareResult.BETTER
        ElseIf OverallChangeRatio = 1 Then 'No change in score, no point in swapping    
            Result = CompareResult.SAME
        Else
            Result = CompareResult.WORSE
        End If

        Return Result

    End Function
    ''' <summary>
    ''' Smallest for compact shapes (a circle gives 4π, a square 16), so a lower total means more
    ''' compact tracts.
    ''' </summary>
    Public Function GetCstP2A(ByVal alltracts As Tracts) As Double
        'This function returns the P2A ratio
        Dim TotP2A As Double = 0
        For Each t As Tract In alltracts
            TotP2A += (Pow(t.TotalPerimeter, 2) / t.area)
        Next
        Return TotP2A

    End Function
    Public Function getCstTP(ByVal alltracts As Tracts, ByVal VarIndex As Integer) As Double
        'This routine returns a number that identifies the dispersion of
        'a targeted variable.  

        Dim TotSqrDiff As Double = 0

        'Read through the targeted block list and total up the squared differences
        For Each t As Tract In alltracts
            ' Values of 12 and 8 with a target of 10 give 4 + 4 = 8.
            TotSqrDiff += Pow(t.TargV(VarIndex) - MainModule.opt.TargThreshVars(VarIndex).Target, 2)
        Next

        'This hack is to take care of the scenario when the entire zone is randomly assigned
        '   to a single recipient ( the case with cancel)
        '   and results in a zero score.  This causes a divide by zero
        'The result is that the score is assigned the lowest possible score
        If TotSqrDiff = 0 Then TotSqrDiff = 0.00001
        Return TotSqrDiff

    End Function
    Public Function GetIACScoreForAllGroups(ByVal alltracts As Tracts) As Double
        'Sets the normalize IAC totals to zero first.
        Dim CatIACSum As Double
        Dim CatWeightSum As Double
        Dim SumOfWeightedIAC As Double
        For VariableGroupIndex As Integer = 0 To MainModule.opt.IACvarGroups.Count - 1

            CatIACSum = GetIACScore(alltracts, VariableGroupIndex)

            SumOfWeightedIAC += CatIACSum * MainModule.opt.IACvarGroups(VariableGroupIndex).Weight
            CatWeightSum += MainModule.opt.IACvarGroups(VariableGroupIndex).Weight

        Next
        ' With no variable groups or a zero weight sum this is 0/0, NaN.
        Return SumOfWeightedIAC / CatWeightSum

    End Function
    Public Function GetIACScore(ByVal alltracts As Tracts, ByVal VarGroupIndex As Integer) As Double
        'This function calculates the IAC for the variable group

        'Variable Declarations
        'GrpBaseIndex is the index of the group's first category, as opt.IACBaseIndex gives it
        Dim GrpBaseIndex As Integer
        Dim vlen As Double
        Dim vvarn As Double
        Dim rCm, Pk, b2k, rSTCj, Pksum, TractSum, TractSumSqr, EXi, EXi2 As Double
        Dim TractCount As Integer
        Dim TractCumTot() As Integer
        Dim Pk2resid As Double

        'Arrays indexed by category index
        Dim RkValue() As Double
        Dim Sak2() As Double

        'Setup some objects & vars
        Dim CurrentVarGroup As IACvarGroup = MainModule.opt.IACvarGroups(VarGroupIndex)
        Dim CateoryCount As Integer = CurrentVarGroup.CategoryCount
        GrpBaseIndex = MainModule.opt(VarGroupIndex)

        'Create arrays to store all values
        ReDim TractCumTot(alltracts.count - 1)
        TractSum = 0
        TractSumSqr = 0

        'Read thru each variable in the group to get the total for each tract
        TractCount = 0
        For Each t As Tract In alltracts
            TractCumTot(TractCount) = t.CategoryGroupTotByIndex(VarGroupIndex)
            TractSum += TractCumTot(TractCount)
            TractSumSqr += Pow(TractCumTot(TractCount), 2)
            TractCount += 1
        Next
        'Now get the probabilty (rk) for each category
        EXi = TractSum / TractCount
        ' For tract totals 2, 4 and 6: TractSum 12, EXi 4, EXi2 56/12 ≈ 4.667, vvarn 4 + (4 -
        ' 4.667)/2 ≈ 3.667, vlen ≈ 2.667. A single tract gives 0/0 here, and a zero TractSum gives
        ' NaN.
        EXi2 = TractSumSqr / TractSum
        vvarn = EXi + (EXi - EXi2) / (TractCount - 1)
        vlen = vvarn - 1
        ReDim RkValue(CateoryCount - 1)
        Pksum = 0
        For i As Integer = 0 To CateoryCount - 1
            RkValue(i) = alltracts(i + GrpBaseIndex) / TractSum
            Pksum += RkValue(i)
        Next i
        ' CStr of a Double on .NET Framework keeps 15 significant digits, so a sum off from 1 only
        ' by rounding still prints as "1"; a larger gap throws.
        If CStr(Pksum) <> "1" Then
            Throw New Exception("Scorer.GetIAC Error : Sum (Pk) does not add up to 1  :")
        End If

        'Calculate variance given the IAC
        'Calculate the Sk2 for each category. 
        ReDim Sak2(CateoryCount - 1)
        ' Restarted so TractCumTot lines up with the tracts in the order of the first pass.
        TractCount = 0
        'After reading these values, total up each set to see if they sum up to the 
        'PkSum property
        'Note that since the PKsum translates to rk(1 - rj) and since rj was not defined
        'as the population average, this value will not total up to 1 
        '    again, that is why we assume that EMR <> 1 for all cases
        'Read thru each incidence case, put each one in a different category

        For Each t As Tract In alltracts
            Pk2resid = 0

            For i As Integer = 0 To CateoryCount - 1
                Pk = RkValue(i)
                rCm = 0   'Zero out intermediate values
                b2k = 0

                rCm = t.CategoryProportion(i + GrpBaseIndex)
                Pk2resid = Pk2resid + rCm
                b2k = (rCm - Pk) * (rCm - Pk)
                ' Each tract's squared gap from the overall proportion is weighted by that tract's
                ' total, so large tracts count more.
                Sak2(i) = Sak2(i) + (TractCumTot(TractCount) * b2k)
            Next i
            TractCount += 1
        Next t

        Dim Sbk2(CateoryCount - 1) As Double
        Dim Sek2(CateoryCount - 1) As Double
        Dim SEJ(CateoryCount - 1) As Double
        Dim EMR(CateoryCount - 1) As Double
        'Calc Sbk2 and Sek2 for
        For i As Integer = 0 To CateoryCount - 1
            ' Needs at least two tracts; one tract divides by zero.
            Sbk2(i) = (Sak2(i)) / (TractCount - 1)
            Sek2(i) = RkValue(i) * (1 - RkValue(i))
            ' A proportion of 0 or 1 makes r(1 - r) zero; the term is set to 0 instead of dividing
            ' by it.
            If Sek2(i) = 0 Then
                EMR(i) = 0 'Set as min score for IAC
            Else
                SEJ(i) = Sbk2(i) / Sek2(i)   'Mean Square for Error 
                ' Equals (SEJ - 1) / vlen; SEJ of 2 with vlen 2.667 gives 0.375.
                EMR(i) = SEJ(i) / vlen - 1 / vlen
            End If
            rSTCj = rSTCj + (EMR(i) * (1 - RkValue(i)))
        Next i
        ' Averages the (1 - r) weighted terms over CateoryCount - 1; a single category divides by
        ' zero, giving Infinity or NaN.
        rSTCj = rSTCj * (1 / (CateoryCount - 1))   ' Using Cprime
        Return rSTCj

    End Function
#End Region

End Class
