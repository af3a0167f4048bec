''' <summary>
''' Small shared helpers: GetFileDelimiter reads a file's first line and has GetStringDelimiter pick
''' its separator for StrSplit, while the rest test tract membership, scale a factor by iteration,
''' and pick the first or largest value.
''' </summary>
Module Utils

    Public Function GetFileDelimiter(ByVal strFileName As String) As Char
        Dim theDelimChar As Char
        Dim sr As IO.StreamReader
        Dim theString As String

        sr = My.Computer.FileSystem.OpenTextFileReader(strFileName)
        Try
            theString = sr.ReadLine
            ' An empty file has no first line, and so no delimiter.
            If theString IsNot Nothing Then theDelimChar = GetStringDelimiter(theString)
        Finally
            sr.Close()
        End Try
        Return theDelimChar
    End Function

    Public Function GetStringDelimiter(ByVal str As String) As Char
        ' Comma is checked first, then tab, then space, so "a,b c" yields a comma.
        If System.Text.RegularExpressions.Regex.IsMatch(str, ",") Then
            Return ","c
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(str, "\t") Then
            Return ControlChars.Tab
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(str, " ") Then
            Return " "c
        Else
            Return Nothing
        End If
    End Function

    Public Sub StrSplit(ByVal strIn As String, ByRef strOut() As String, ByVal delimChar As Char)
        ' Dropping empty entries makes runs of the delimiter, such as two spaces, count as one.
        strOut = strIn.Split(New Char() {delimChar}, StringSplitOptions.RemoveEmptyEntries)
    End Sub

    Public Function TractExistsInCollection(ByVal inCol As Collection, ByVal inTract As Tract) As Boolean
        Dim TestBound As TractBoundary
        For Each TestBound In inCol
            ' A different Tract object with the same ID still counts as present.
            If TestBound.Tract.ID = inTract.ID Then
                Return True
            End If
        Next
        Return False

    End Function

    Public Function GetSAFactor(ByVal ThisIteration As Integer, ByVal NumIterations As Integer, ByVal SAMax As Double) As Double
        ' The factor falls linearly to zero at the halfway iteration and is then divided by 100,
        ' e.g. SAMax 10, 10 iterations, iteration 3: 10 - 10*(2/5) = 6, returned as 0.06.
        GetSAFactor = SAMax - (SAMax * ((ThisIteration - 1) / (NumIterations / 2)))
        If GetSAFactor < 0 Then
            GetSAFactor = 0
        End If
        GetSAFactor = GetSAFactor / 100
    End Function

    Public Function HasElements(ByVal anArray() As Double) As Boolean
        Try
            ' UBound throws on an unassigned array, which gives False, and returns -1 for an empty
            ' one.
            Return UBound(anArray) >= 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetFirstTractBoundary(ByVal col As Collection) As TractBoundary
        Return CType(col.Item(1), TractBoundary)
    End Function

    Public Function Max(ByVal ParamArray values() As Object) As Object
        Dim theList As New ArrayList
        theList.AddRange(values)
        theList.Sort()
        ' After the ascending sort, the last item is the largest.
        Return theList(theList.Count - 1)
    End Function

End Module
