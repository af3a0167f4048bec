Imports System.Xml.Serialization

' The program keeps its state in MainModule (opt, outputFile, rand), so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A grid of 100 by 100 blocks, numbered from 1 row by row, with the outside block 0 around it.
''' The left half of the columns is region W, the right half E. Tests may add lines of their own.
''' </summary>
Friend Class Grid
    Public Pat As New List(Of String) From {"ID,Region,Area,Pop,Own,Rent", "0,OUT,-1,0,0,0"}
    Public Aat As New List(Of String)

    Public Sub New(ByVal cols As Integer, ByVal rows As Integer, ByVal pop As Func(Of Integer, Integer))
        For y As Integer = 0 To rows - 1
            For x As Integer = 0 To cols - 1
                Dim id As Integer = y * cols + x + 1
                Dim west As Boolean = x < cols \ 2
                Pat.Add(String.Join(",", id, If(west, "W", "E"), 10000, pop(id), If(west, 4, 0), If(west, 0, 4)))
                If x + 1 < cols Then Aat.Add(id & "," & (id + 1) & ",100")
                If y + 1 < rows Then Aat.Add(id & "," & (id + cols) & ",100")
                If x = 0 Then Aat.Add(id & ",0,100")
                If x = cols - 1 Then Aat.Add(id & ",0,100")
                If y = 0 Then Aat.Add("0," & id & ",100")
                If y = rows - 1 Then Aat.Add("0," & id & ",100")
            Next
        Next
    End Sub
End Class

Friend Module Harness

    Public ReadOnly RepoDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))

    ''' <summary>
    ''' A population of 100 for every block.
    ''' </summary>
    Public Function Even(ByVal id As Integer) As Integer
        Return 100
    End Function

    Public Function NewDir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "azm-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Options for the grid's PAT: ID, region and area from its columns, a few short runs.
    ''' </summary>
    Public Function Options(ByVal ParamArray vars() As TargetThresholdVar) As ProgramOptions
        Dim o As New ProgramOptions With {.Header = True, .IDIndex = 1, .RegionIndex = 2, .AreaIndex = 3,
            .NumberRuns = 3, .NumberSwapIterations = 3, .RandomSeed = 7}
        o.TargThreshVars.AddRange(vars)
        Return o
    End Function

    Public Function PopVar(Optional ByVal target As Integer = 0, Optional ByVal tolerance As Integer = 0,
                           Optional ByVal minThresh As Integer = 0, Optional ByVal maxThresh As Integer = 0) As TargetThresholdVar
        Return New TargetThresholdVar With {.Name = "Pop", .FileIndex = 4, .Weight = 1,
            .Target = target, .TargetSet = target > 0, .Tolerance = tolerance,
            .MinThresh = minThresh, .MinThreshSet = minThresh > 0, .MaxThresh = maxThresh, .MaxThreshSet = maxThresh > 0}
    End Function

    ''' <summary>
    ''' Writes the options, PAT and AAT into a new folder and loads the options the way main()
    ''' does for "AZM.exe XML PAT OUT". Returns the XML file's path.
    ''' </summary>
    Public Function Prepare(ByVal o As ProgramOptions, ByVal g As Grid) As String
        Dim dir As String = NewDir()
        Dim xml As String = Path.Combine(dir, "config.xml")
        Using s As New FileStream(xml, FileMode.Create)
            Call New XmlSerializer(GetType(ProgramOptions)).Serialize(s, o)
        End Using
        File.WriteAllLines(Path.Combine(dir, "zones.pat"), g.Pat)
        File.WriteAllLines(Path.Combine(dir, "zones.aat"), g.Aat)
        opt = GetOptions(xml)
        opt.NoGUI = True
        opt.InputPATFile = Path.Combine(dir, "zones.pat")
        opt.InputAATFile = Path.Combine(dir, "zones.aat")
        outputFile = Path.Combine(dir, "out.csv")
        Return xml
    End Function

    ''' <summary>
    ''' Runs the grid as "AZM.exe XML PAT OUT [Region]" does. Returns the output path less its
    ''' extension.
    ''' </summary>
    Public Function Run(ByVal o As ProgramOptions, ByVal g As Grid, Optional ByVal region As String = Nothing) As String
        Dim xml As String = Prepare(o, g)
        If region IsNot Nothing AndAlso opt.RespectRegions Then opt.RegionToUse = region
        PrepForRun(xml)
        Return Path.ChangeExtension(outputFile, Nothing)
    End Function

    ''' <summary>
    ''' The grid's blocks with their contiguity, read as RunProcess reads them.
    ''' </summary>
    Public Function Load(ByVal o As ProgramOptions, ByVal g As Grid) As BuildingBlocks
        Prepare(o, g)
        Return GetConts(GetData(), 0)
    End Function

    ''' <summary>
    ''' The result file as block ID to tract ID, after checking its header.
    ''' </summary>
    Public Function ReadResult(ByVal csv As String) As Dictionary(Of Integer, Integer)
        Dim lines() As String = File.ReadAllLines(csv)
        Assert.Equal("BldBlID,TractID", lines(0))
        Dim result As New Dictionary(Of Integer, Integer)
        For Each l As String In lines.Skip(1)
            Dim f() As String = l.Split(","c)
            result.Add(CInt(f(0)), CInt(f(1)))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Runs AZM.exe from the build output with Mono and returns what it printed.
    ''' </summary>
    Public Function RunExe(ByVal args As String, Optional ByVal untilText As String = Nothing) As String
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory.Replace(Path.Combine("tests", "bin"), Path.Combine("src", "bin")), "AZM.exe")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = RepoDir}
        Dim output As New Text.StringBuilder
        Using p As Process = Process.Start(psi)
            Do
                Dim line As String = p.StandardOutput.ReadLine()
                If line Is Nothing Then Exit Do
                output.AppendLine(line)
                If untilText IsNot Nothing AndAlso line.Contains(untilText) Then p.Kill() : Exit Do
            Loop
            p.WaitForExit()
        End Using
        Return output.ToString()
    End Function

End Module
