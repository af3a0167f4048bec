' Groups building blocks read from a delimited PAT file into tracts, using neighbour links read
' from an AAT file. main takes an XML config, a PAT path, an output path and an optional region
' from the command line and runs with no GUI, or it starts the form. Both routes reach PrepForRun,
' which sets output file names and trace listeners. It then calls RunProcess directly, or starts
' the form's BackgroundWorker. RunProcess seeds the shared generator, loads blocks with GetData
' and then GetConts, and passes them to doIteration. doIteration repeats doIRA's random
' aggregation and a swap phase, keeping the best result within threshold. The module fields (opt,
' rand, outputFile, the CSV collections) are shared state read by later steps, so opt must be
' loaded before any loader runs.
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Console
Imports System.Diagnostics
Imports System.IO
Imports System.Xml.Serialization.XmlSerializer


Module MainModule

#Region "Declarations"
    ''' <summary>
    ''' Passed to AttachConsole, -1 means the console of the parent process, so WriteLine output
    ''' appears in the shell that launched the program.
    ''' </summary>
    Friend Const ATTACH_PARENT_PROCESS As Int32 = -1
    Public clsScorer As Scorer = New Scorer
    Public clsOutput As Output = New Output
    ''' <summary>
    ''' Replaced with new empty collections before every block trial in doIteration's swap loop,
    ''' together with colCSVHeadings and colCSVValues.
    ''' </summary>
    Public colEls As New Collection
    Public csvRow, csvRand As String
    Public HeaderLine As String
    Public RegionColumn As Boolean
    Public colCSVHeadings As New Collection
    Public colCSVValues As New Collection
    ''' <summary>
    ''' Created once per RunProcess call from the seed chosen there and logged with it.
    ''' </summary>
    Public rand As Random
    ''' <summary>
    ''' Replaced as a whole each time GetOptions loads a config file; main creates a default
    ''' instance first so the GUI route has one before any file is chosen.
    ''' </summary>
    Public opt As ProgramOptions
    Private mainForm As frm_Main
    Public frmOut As frmOutput
    Public testSpreadsheetFile As String
    Public outputFile As String
    Public debugFlag As Boolean = False
    Public statsFile As String
    ''' <summary>
    ''' Polled with a zero timeout, only in GUI mode: once in RunProcess before the runs and at the
    ''' start of each run in doIteration. A signal cancels the work, and because it is an auto-reset
    ''' event a successful check also consumes the signal.
    ''' </summary>
    Public cancelCloseFlag As New Threading.AutoResetEvent(False)
#End Region

#Region "ProcedurePlumbing"
    ''' <summary>
    ''' Win32 call that returns False when there is no parent console to join.
    ''' </summary>
    <DllImport("kernel32.dll")> _
    Public Function AttachConsole(ByVal dwProcessId As Int32) As Boolean
    End Function

#End Region

#Region "Setup"

    Public Sub main()
        ' Called before any WriteLine so that the banner reaches the parent console; the result is
        ' ignored, so a start without a parent console still goes on.
        AttachConsole(ATTACH_PARENT_PROCESS)
        WriteLine("AZTool_M")
        WriteLine("Example Research Institute")
        WriteLine("Version: " & My.Application.Info.Version.ToString)

        opt = New ProgramOptions
        mainForm = New frm_Main
        Dim sIO() As String

        sIO = Environment.GetCommandLineArgs()

        ' GetCommandLineArgs puts the executable path at element 0, so lengths 4 and 5 mean three
        ' or four user arguments: config, PAT file, output file and optional region.
        If sIO.Length = 4 OrElse sIO.Length = 5 Then
            Dim strPAT As String
            Dim xmlconfig As String


            Try
                xmlconfig = sIO(1)
                strPAT = sIO(2)
                outputFile = sIO(3)
                If Not File.Exists(xmlconfig) Then
                    WriteLine("Can't find the XML Config file: " & xmlconfig)
                    Exit Sub
                End If

                'Get the options from the XML file
                opt = GetOptions(xmlconfig)

                ' Set after loading, so any NoGUI value in the XML is overridden; PrepForRun then
                ' keeps this opt instead of reading the file again.
                opt.NoGUI = True
                ' Both inputs come from the one PAT argument by swapping its extension, e.g.
                ' "data\zones.csv" gives "data\zones.aat" and "data\zones.pat", so the real files
                ' must carry those extensions.
                opt.InputAATFile = Path.ChangeExtension(strPAT, "aat")
                opt.InputPATFile = Path.ChangeExtension(strPAT, "pat")
                'Region is optional
                If sIO.Length = 5 Then
                    ' The region argument takes effect only when the config enables
                    ' RespectRegions; otherwise it is dropped without a message.
                    If opt.RespectRegions Then opt.RegionToUse = sIO(4)
                End If
            Catch ex As Exception
                WriteLine("Error handling the command line arguments: " & ex.Message)
                Exit Sub
            End Try
            ' Called outside the Try, so the handler above reports only argument and config
            ' errors; RunProcess has its own handler for failures during the run.
            PrepForRun(xmlconfig)


        Else
            ' A length of 1 means no arguments, which opens the GUI quietly; any other wrong count
            ' prints the usage text and then opens the GUI anyway.
            If sIO.Length > 1 Then
                WriteLine("Incorrect number of command line arguments - expecting 3 or 4" & vbCrLf _
                & "Expecting AZTool_M.exe XMLFile PATFile OutputFile [RegionToUse]")
                WriteLine("Starting GUI")
            End If
            opt.NoGUI = False
            ' Blocks until the main form closes.
            Application.Run(mainForm)
        End If
    End Sub

    ''' <summary>
    ''' Needs outputFile to be set before the call, because the report, stats and log paths are all
    ''' built from it.
    ''' </summary>
    Public Sub PrepForRun(ByVal XMLConfigFile As String)

        ' With no GUI, main has already loaded opt and set NoGUI and the input paths; reading the
        ' file again here would lose those values.
        If Not opt.NoGUI Then
            If Not File.Exists(XMLConfigFile) Then
                MsgBox("Can't find the XML Config file: " & XMLConfigFile, MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            Try
                opt = GetOptions(XMLConfigFile)
            Catch ex As Exception
                MsgBox("Error loading the options file: " & ex.Message, MsgBoxStyle.Exclamation)
                Exit Sub
            End Try
        End If

        'Now decide on some output file names
        Dim OutputDir As String = Path.GetDirectoryName(outputFile) & "\" & Path.GetFileNameWithoutExtension(outputFile)
        ' Example: outputFile "C:\runs\out.csv" gives OutputDir "C:\runs\out", so the files are
        ' "C:\runs\out_ItnRep.txt", "C:\runs\out_Stats.txt" and "C:\runs\out.log".
        If opt.TestSpreadsheetReqd Then testSpreadsheetFile = OutputDir & "_ItnRep.txt"
        If opt.ReportStatistics Then statsFile = OutputDir & "_Stats.txt"
        'Set up logging & error handling
        Dim txtWriter As StreamWriter = New StreamWriter(OutputDir & ".log", False, Text.Encoding.ASCII)
        ' The log is overwritten on every run (append is False) and written as ASCII; the writer
        ' is closed by Trace.Close in RunProcess's Finally block.
        Trace.Listeners.Add(New TextWriterTraceListener(txtWriter))
        ' The console listener is added only in headless mode; in GUI mode the output form's text
        ' box gets the trace instead.
        If opt.NoGUI Then
            Dim opTextBox As ConsoleTraceListener = New ConsoleTraceListener
            Trace.Listeners.Add(opTextBox)
        End If

        ' Flushes after each write, so the log and the console show progress line by line.
        Trace.AutoFlush = True

        Trace.WriteLine("AZTool version: " & My.Application.Info.Version.ToString)
        Trace.WriteLine("XML Config file: " & XMLConfigFile)
        Trace.WriteLine("PAT (AAT) file: " & opt.InputPATFile)

        ' Headless runs do the whole job on this thread and return when it ends.
        If opt.NoGUI Then
            RunProcess()
            Exit Sub
        Else
            frmOut = New frmOutput
            ' Sends every later trace message to the output form's text area.
            Dim textBoxListener As TextBoxTraceListener = New TextBoxTraceListener(frmOut.tbxOutputArea)

            Trace.Listeners.Add(textBoxListener)
        End If

        ' The form is marked busy and the Run button is disabled before the worker starts;
        ' RunWorkerAsync returns at once, so this method ends while the work goes on in the
        ' background.
        frmOut.FlagProcessing(True)
        frmOut.Show()
        mainForm.EnableRunButton(False)

        mainForm.BackgroundWorker1.RunWorkerAsync()

    End Sub
#End Region

    ''' <summary>
    ''' All exceptions are caught and written to the trace, not rethrown. The Finally block closes
    ''' and removes every trace listener, so PrepForRun must be called again before another run can
    ''' log.
    ''' </summary>
    Public Sub RunProcess()
        Dim dtStart As DateTime = DateTime.Now
        Try
            Trace.WriteLine("AZM run started " & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
            Trace.WriteLine("Output file: " & outputFile & vbCrLf)

            ' A missing file ends the run after logging, but the Finally block still writes the
            ' duration and closes the outputs.
            If Not File.Exists(opt.InputAATFile) OrElse Not File.Exists(opt.InputPATFile) Then
                Trace.WriteLine("Error. Cannot find the input PAT & AAT files")
                Exit Sub
            End If

            Dim seed As Integer
            ' A non-zero RandomSeed is used as given, and 0 picks a seed from the start time.
            ' Ticks Mod Integer.MaxValue keeps the value between 0 and Integer.MaxValue - 1, so
            ' CInt can't overflow. The seed is logged either way.
            If opt.RandomSeed <> 0 Then
                seed = opt.RandomSeed
            Else
                seed = CInt(dtStart.Ticks Mod Integer.MaxValue)
            End If

            rand = New Random(seed)
            Trace.WriteLine("Random seed used: " & seed)

            'If the Test spreadsheet is required then initialize a new row collection for the results
            If opt.TestSpreadsheetReqd Then initializeCSVRowColl()

            'Load all the input data
            Dim BBs As BuildingBlocks = GetData()
            ' GetData returns Nothing when it meets a second external block; reading Count then
            ' raises an exception, which the handler below reports.
            Trace.WriteLine(BBs.Count & " building blocks read")

            Dim intNconts As Integer
            ' Returns the same collection with the neighbour links attached; intNconts comes back
            ' as the number of AAT lines read.
            BBs = GetConts(BBs, intNconts)
            Trace.WriteLine(intNconts & " neighbour relations read")

            'OK, and finally run an iteration
            If Not opt.NoGUI AndAlso cancelCloseFlag.WaitOne(0, False) Then
                Trace.WriteLine("Cancelling AZM run")
                Exit Sub
            End If

            Dim tractColl As Tracts = doIteration(BBs)
            ' doIteration returns Nothing when no run produced a valid result, and then nothing is
            ' saved.
            If tractColl IsNot Nothing Then tractColl.saveBBData(True)

        Catch ex As Exception
            Trace.WriteLine("Error in AZM run: " & vbCrLf & ex.Message)
            Exit Sub
        Finally
            Trace.WriteLine("Duration: " & DateTime.Now.Subtract(dtStart).TotalSeconds.ToString("F2") & "s")
            ' Closes every listener, including the log file's StreamWriter; clearing the list
            ' stops a later PrepForRun from writing to closed writers.
            Trace.Close()
            Trace.Listeners.Clear()
            clsOutput.closeFile()
        End Try
    End Sub


#Region "Serialization"
    ''' <summary>
    ''' Failures from a missing file or from XML that doesn't match ProgramOptions go to the caller,
    ''' and both callers catch them; Using closes the stream in either case.
    ''' </summary>
    Public Function GetOptions(ByVal xmlfile As String) As ProgramOptions
        Using xmlS As FileStream = New FileStream(xmlfile, FileMode.Open, FileAccess.Read)
            Dim xmlSer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ProgramOptions))
            Return CType(xmlSer.Deserialize(xmlS), ProgramOptions)
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Column names in output order.
    ''' </summary>
    Private CSVRowNamesColl As New Collection
    ''' <summary>
    ''' Maps each column name to its 0-based position.
    ''' </summary>
    Private CSVRowNamesIndexColl As New Collection
    ''' <summary>
    ''' Holds each value keyed by column name, at the same position as its name.
    ''' </summary>
    Private CSVRowColl As New Collection

    ''' <summary>
    ''' Columns are "Iteration no", then four for each target variable with TargetSet, four for P2A
    ''' and four for IAC when those are set, then OverallChangeRatio and Optimisation. E.g. two
    ''' targets set plus IAC gives 1 + 8 + 4 + 2 = 15 columns.
    ''' </summary>
    Public Sub initializeCSVRowColl()
        CSVRowNamesColl.Clear()
        CSVRowColl.Clear()
        CSVRowNamesIndexColl.Clear()
        CSVRowNamesColl.Add("Iteration no")
        For Each tt As TargetThresholdVar In opt.TargThreshVars
            If tt.TargetSet Then
                CSVRowNamesColl.Add(tt.Name & "OldScore")
                CSVRowNamesColl.Add(tt.Name & "NewScore")
                CSVRowNamesColl.Add(tt.Name & "ChangeRatio")
                CSVRowNamesColl.Add(tt.Name & "Weight")
            End If
        Next
        If opt.P2ASet Then
            CSVRowNamesColl.Add("P2AOldScore")
            CSVRowNamesColl.Add("P2ANewScore")
            CSVRowNamesColl.Add("P2AChangeRatio")
            CSVRowNamesColl.Add("P2AWeight")
        End If
        If opt.IACSet Then
            CSVRowNamesColl.Add("IACOldScore")
            CSVRowNamesColl.Add("IACNewScore")
            CSVRowNamesColl.Add("IACChangeRatio")
            CSVRowNamesColl.Add("IACWeight")
        End If
        CSVRowNamesColl.Add("OverallChangeRatio")
        CSVRowNamesColl.Add("Optimisation")

        Dim i As Integer = 0
        For Each str As Object In CSVRowNamesColl
            ' Every value starts as an empty string, so a column never written prints as blank.
            ' Names are used as keys, so they must be unique: a repeated name makes Add raise an
            ' error.
            CSVRowColl.Add("", CStr(str))
            CSVRowNamesIndexColl.Add(i, CStr(str))
            i += 1
        Next

    End Sub


    ''' <summary>
    ''' Replaces a value without changing its column order. The old entry is removed, then the new
    ''' one goes before item 1 for index 0, or after the item at the stored 0-based index. Example:
    ''' Optimisation at index 14 of 15 leaves 14 items after removal and returns to position 15. An
    ''' unknown name makes Remove fail, and On Error jumps to the end, so the call does nothing.
    ''' </summary>
    Public Sub AddToCSVRowColl(ByVal ColName As String, ByVal value As String)
        On Error GoTo L0
        CSVRowColl.Remove(ColName)
        If CInt(CSVRowNamesIndexColl(ColName)) = 0 Then
            CSVRowColl.Add(value, ColName, 1)
        Else
            CSVRowColl.Add(value, ColName, , CSVRowNamesIndexColl(ColName))
        End If
L0:
    End Sub

    ''' <summary>
    ''' Builds the list with a leading comma before each name; Mid from position 2 drops the first
    ''' comma.
    ''' </summary>
    Public Function CSVRowCollNamesAsCSVString() As String
        Dim str, list As String
        For Each str In CSVRowNamesColl
            list &= "," & str
        Next
        list = Mid(list, 2)
        Return list
    End Function

    ''' <summary>
    ''' Reads the values in name order, so the values line up with the header line.
    ''' </summary>
    Public Function CSVRowCollValuesAsCSVString() As String
        Dim str, list As String
        For Each str In CSVRowNamesColl
            list &= "," & CStr(CSVRowColl(str))
        Next
        list = Mid(list, 2)
        Return list
    End Function


#Region "Data Load"
    Public Function GetData() As BuildingBlocks
        Dim b As BuildingBlock
        Dim bHeader As Boolean
        Dim colTemp As New Collection
        Dim filedelimiter As Char
        Dim numCols As Integer
        Dim strLine, strArr() As String
        Dim bReadExternal As Boolean
        Dim aryTargVarIndexes() As Integer
        Dim BBs As New BuildingBlocks

        ' Maps each target variable to its 1-based column in the file, read once before the loop.
        ReDim aryTargVarIndexes(opt.TargVarCount - 1)
        For n As Integer = 0 To opt.TargVarCount - 1
            aryTargVarIndexes(n) = opt.TargThreshVars.Item(n).FileIndex
        Next

        bReadExternal = False

        ' Cleared on each load and filled only when the options say the file has a header.
        HeaderLine = ""

        'get the input structure data first 
        'we don't put it in a class module so we can get 
        'scores back as we read things in and thus avoid 
        'another pass through the input data
        filedelimiter = GetFileDelimiter(opt.InputPATFile)
        Using PATFile As StreamReader = My.Computer.FileSystem.OpenTextFileReader(opt.InputPATFile)
            Dim RowCount As Integer = 0
            Trace.WriteLine("Reading PAT File")
            Trace.Indent()

            While Not PATFile.EndOfStream
                strLine = PATFile.ReadLine
                RowCount += 1
                ' The header is taken on the first pass only, and the next line is read at once so
                ' the header is never parsed as a block. RowCount counts every physical line, so
                ' warning line numbers match the file.
                If opt.Header And Not bHeader Then
                    HeaderLine = strLine
                    bHeader = True
                    strLine = PATFile.ReadLine
                    RowCount += 1
                End If

                b = New BuildingBlock
                StrSplit(strLine, strArr, filedelimiter)
                numCols = UBound(strArr) + 1

                ' All column indexes in opt are 1-based, hence the -1: e.g. an IDIndex of 1 reads
                ' strArr(0).
                b.ID = CInt(strArr(opt.IDIndex - 1))

                'this isn't compulsary
                If opt.RegionIndex > 0 Then b.Region = strArr(opt.RegionIndex - 1)

                'get the target variables - they are compulsary
                For n As Integer = 0 To opt.TargVarCount - 1
                    ' Negative values are only logged; the block is still loaded with them.
                    b(n) = CDbl(strArr(aryTargVarIndexes(n) - 1))
                    If b(n) < 0 Then Trace.WriteLine("Line " & RowCount & ": " & opt.TargThreshVars.Item(n).Name & " < 0 ")
                Next

                'get the area and external boundary - also compulsary
                b.Area = CDbl(strArr(opt.AreaIndex - 1))

                ' A negative area marks the one external block. A second negative area stops the
                ' load and returns Nothing, which the caller treats as an error.
                If b.Area < 0 Then
                    If bReadExternal Then
                        Trace.WriteLine("Line " & RowCount & ": area < 0 (second instance)")
                        Return Nothing
                    End If
                    b.IsExternal = True
                    bReadExternal = True
                End If

                'get the iac variables - they are optional
                'this is a cat variables, so keep them as a string & use the stringdictionary object 
                'to keep track of how many categories we have
                If Not b.IsExternal And opt.IACStartIndex > 0 Then
                    Dim i As Integer = 0
                    For n As Integer = opt.IACStartIndex To opt.IACStartIndex + opt.GetIACvarTotalCount - 1
                        b.IACCategoryVal(i) = CInt(strArr(n - 1))
                        i += 1
                    Next
                End If

                ' Every parsed line becomes a block, including the external one; later steps call
                ' RemoveExternalBlocks where it must be left out.
                BBs.Add(b)

            End While
        End Using
        Trace.Unindent()
        Return BBs


    End Function

    ''' <summary>
    ''' Each AAT line holds left ID, right ID and shared boundary length, and it is applied to both
    ''' blocks, once in each direction. An ID with no loaded block raises an exception that reaches
    ''' RunProcess's handler.
    ''' </summary>
    Public Function GetConts(ByVal BBs As BuildingBlocks, ByRef intNconts As Integer) As BuildingBlocks
        Dim intIDs(1) As Integer, totalSharedBdy As Double
        Dim filedelimiter As Char
        Dim strLine, strArr() As String
        intNconts = 0
        filedelimiter = GetFileDelimiter(opt.InputAATFile)
        Using AATfile As StreamReader = My.Computer.FileSystem.OpenTextFileReader(opt.InputAATFile)

            ' now read the aat file
            ' enter all the BBs one by one and cache all

            Trace.WriteLine("Reading AAT File")
            While Not AATfile.EndOfStream
                intNconts += 1
                strLine = AATfile.ReadLine
                StrSplit(strLine, strArr, filedelimiter)
                intIDs(0) = CInt(strArr(0))
                intIDs(1) = CInt(strArr(1))
                totalSharedBdy = CDbl(strArr(2))

                Dim bbs1(1) As BuildingBlock
                'get the 2 BBS whose IDS are in the intIDs array
                If Not BBs.Exists(intIDs(0)) Then Throw New Exception("No matching Building Block loaded for Contiguity Left ID : " & intIDs(0))
                bbs1(0) = BBs.GetBuildingBlockByID(intIDs(0))
                If Not BBs.Exists(intIDs(1)) Then Throw New Exception("No matching Building Block loaded for Contiguity Right ID : " & intIDs(1))
                bbs1(1) = BBs.GetBuildingBlockByID(intIDs(1))
                'enter each connection 
                For i As Integer = 0 To 1
                    ' i = 0 gives bb1 = 0 and bb2 = 1, and i = 1 swaps them, so each block of the
                    ' pair records the other.
                    Dim bb1, bb2 As Integer
                    bb1 = i
                    bb2 = Math.Abs(i - 1)
                    '0,1   1,0

                    If bbs1(bb2).IsExternal Then
                        ' When the other side is the external block, the length is added to this
                        ' block's external boundary instead of a neighbour link.
                        bbs1(bb1).AddToExternalBoundary(totalSharedBdy)
                    ElseIf bbs1(bb1).NeighbourExists(intIDs(bb2)) Then
                        ' A repeated line for a pair adds its length to the existing link; a pair
                        ' already marked as an island can't appear again.
                        If bbs1(bb1).GetNeighbour(intIDs(bb2)).IslandOverride Then Throw New Exception("Multiple contiguity lines read for an 'island' situation")
                        bbs1(bb1).GetNeighbour(intIDs(bb2)).AddToBoundary(totalSharedBdy)
                    Else
                        Dim BdyBB As New BuildingBlockBoundary
                        ' A negative length marks an island link, stored with length 0 and
                        ' IslandOverride set.
                        If totalSharedBdy < 0 Then
                            BdyBB.BoundaryLength = 0
                            BdyBB.IslandOverride = True
                        Else
                            BdyBB.BoundaryLength = totalSharedBdy
                        End If
                        BdyBB.BuildingBlock = BBs.GetBuildingBlockByID(intIDs(bb2))
                        bbs1(bb1).AddNeighbour(BdyBB)
                    End If
                Next
                ' Clears the pair's references before the next line.
                bbs1(0) = Nothing
                bbs1(1) = Nothing

            End While

        End Using
        ' cache all the building block neighbours
        BBs.CachePerimeters()
        ' cache and flag if there is more than 1 boundary from each BB to each direct neighbour
        BBs.FlagInvalidBdys()

        ' Blocks for which FilteredNeighbours(True) is empty are gathered into a temporary tract
        ' only to list their IDs, then DeAllocateAll is called on them before the runs. The
        ' external block has no neighbours but can't join a tract, so it is passed over.
        Dim bbTract As New Tract
        For Each bb As BuildingBlock In BBs
            If Not bb.IsExternal AndAlso bb.FilteredNeighbours(True).Count = 0 Then
                bbTract.AddBuildingBlock(bb)
            End If
        Next
        If bbTract.BuildingBlocks.Count > 0 Then
            Trace.WriteLine("Isolated BBs exist: " & bbTract.ListBBIDs)
            bbTract.BuildingBlocks.DeAllocateAll()
        End If

        Return BBs
    End Function

#End Region

#Region "Processing Loops"

    ''' <summary>
    ''' Builds one random set of tracts from the blocks, then corrects it in up to three steps:
    ''' merging tracts below threshold, merging donut holes, and, if set, reducing the tract count
    ''' towards the one the targets suggest. Returns Nothing when a below-threshold or donut tract
    ''' can't be resolved, and the caller then skips that run.
    ''' </summary>
    Public Function doIRA(ByVal BuildingBlocksList As BuildingBlocks) As Tracts
        'this procedure runs sub-steps of the algorithm for each of the starting BBs, 
        'until each tract has a valid solution

        'This procedure will run several times for the same starting data state...

        Dim TractNumber As Integer = 0
        Dim t As Tract
        Dim bb, bb2 As BuildingBlock
        Dim IRATracts As New Tracts

        'begin by clearing the external BBs flag field and other flags
        BuildingBlocksList.RemoveExternalBlocks()
        BuildingBlocksList.DeAllocateAll()


        'build all the initial tracts
        BuildingBlocksList.Randomize()
        For Each bb In BuildingBlocksList
            If Not bb.AssignedToTract Then
                TractNumber += 1
                ' Tract IDs restart at 1 on each call and go up with each new tract.
                t = bb.CreateNewTract(TractNumber)
                'loop through all the neighbour BBs until a suitable candidate is found
                bb2 = t.GetSuitableBBNeighbour
                ' The tract grows until it meets its minimum or has no suitable neighbour left; a
                ' tract can stay below the minimum, which the next step handles.
                Do While t.IsBelowMinReqs And Not bb2 Is Nothing
                    t.AddBuildingBlock(bb2)
                    bb2 = t.GetSuitableBBNeighbour
                Loop


                'add this 'completed' tract to the output set
                IRATracts.Add(t)
            End If
        Next


        ' 4/06/05 try combining with worst tract 
        If opt.MinThreshSet Then
            Dim foundSubThreshold As Boolean = False
            Dim tNeighbourWithMinThreshVar As Tract
            Dim NeighbourMergeCount, noNeighbourCount As Integer
            Do
                NeighbourMergeCount = 0
                noNeighbourCount = 0
                ' Loops over the array from All, so removing merged tracts from IRATracts doesn't
                ' break the enumeration.
                For Each t In IRATracts.All
                    ' What if no neighbouring tract can be found to merge with?
                    Do While t.IsSubThreshold
                        tNeighbourWithMinThreshVar = t.neighbourWithMinThreshVars(False)
                        If tNeighbourWithMinThreshVar Is Nothing Then
                            noNeighbourCount += 1
                            Exit Do
                        Else
                            NeighbourMergeCount += 1
                            t.SubsumeTract(tNeighbourWithMinThreshVar)
                            If IRATracts.exists(tNeighbourWithMinThreshVar.ID) Then
                                IRATracts.Remove(tNeighbourWithMinThreshVar)
                            End If
                        End If
                    Loop
                Next
                ' The message is written once per call, on the first pass that makes a merge.
                If Not foundSubThreshold AndAlso NeighbourMergeCount > 0 Then
                    foundSubThreshold = True
                    Trace.WriteLine("Resolving sub threshold tracts produced by IRA")
                End If
            Loop Until NeighbourMergeCount = 0
            ' One tract that can't be raised above threshold causes the whole run to be dropped.
            If noNeighbourCount > 0 Then
                Trace.WriteLine("Unresolveable Sub threshold tracts still exist in output following IRA")
                Dim t2s As New Tracts
                For Each ta As Tract In IRATracts
                    If ta.IsSubThreshold Then
                        t2s.Add(ta)
                    End If
                Next
                If opt.LogIntermediateTractComp Then
                    Trace.WriteLine("IRA Tract composition:")
                    Trace.WriteLine(IRATracts.BBListAsText)
                End If

                Trace.WriteLine("Sub threshold tract composition: " & t2s.BBListAsText)
                Return Nothing
            End If
        End If

        If Not opt.AllowDonuts Then
            Dim foundDonutTract As Boolean = False
            Dim tractCombineCount As Integer
            Dim donutCombineCount As Integer
            ' Same pass-until-stable pattern as above, here merging donut-hole tracts with a
            ' neighbour found by neighbourWithMinThreshVars(True).
            Do
                tractCombineCount = 0
                donutCombineCount = 0
                For Each tr As Tract In IRATracts.All
                    Do While tr.IsDonutHole
                        Dim t3 As Tract
                        t3 = tr.neighbourWithMinThreshVars(True)
                        If t3 Is Nothing Then
                            'donut hole visibility must take precedence...so ignore this fact
                            donutCombineCount += 1
                            Exit Do
                        Else
                            tractCombineCount += 1
                            tr.SubsumeTract(t3)
                            If IRATracts.exists(t3.ID) Then IRATracts.Remove(t3)
                        End If
                    Loop
                Next
                If Not foundDonutTract AndAlso tractCombineCount > 0 Then
                    foundDonutTract = True
                    Trace.WriteLine("Resolving donut tracts produced by IRA")
                End If

            Loop Until tractCombineCount = 0

            If donutCombineCount > 0 Then
                Trace.WriteLine("Unresolveable Donut tracts still exist in output following IRA")
                If opt.LogIntermediateTractComp Then
                    Trace.WriteLine("IRA Tract composition:")
                    Trace.WriteLine(IRATracts.BBListAsText)
                End If
                Dim t2s As New Tracts
                For Each ta As Tract In IRATracts
                    If ta.IsDonutHole() Then
                        t2s.Add(ta)
                    End If
                Next
                Trace.WriteLine("Donut tract composition: " & t2s.BBListAsText)

                Return Nothing
            End If
        End If

        ' For each target variable with a target set, the tract total is divided by the target and
        ' rounded half up, and the results are averaged. E.g. sums 1000 and 600 with targets 100
        ' and 50 give 10 and 12. With two variables the outer loop runs twice, so
        ' numStructIRATracts is 44 and indexList holds 4 entries: 44 / 4 = 11.
        If opt.IRATargetBasedTractCount Then
            Dim targStruct As Integer
            Dim numStructIRATracts As Integer = 0
            Dim indexList As New List(Of Integer)
            For Each tsv As TargetThresholdVar In opt.TargThreshVars
                For i As Integer = 0 To opt.TargVarCount - 1
                    If opt.TargThreshVars.Item(i).TargetSet Then
                        indexList.Add(i)
                        Dim sum As Double = 0
                        For Each t3 As Tract In IRATracts
                            sum += t3(i)
                        Next
                        numStructIRATracts += CInt(Int(sum / opt.TargThreshVars.Item(i).Target + 0.5))
                    End If
                Next
            Next
            targStruct = CInt(Int(numStructIRATracts / indexList.Count + 0.5))

            If IRATracts.count > targStruct Then
                Trace.WriteLine("Merging IRA tracts to reach the optimal count for target mean")

                Dim dict As Dictionary(Of Integer, Double) = New Dictionary(Of Integer, Double)
                For Each tr As Tract In IRATracts
                    dict.Add(tr.ID, tr.targVarsTotal)
                Next
                Dim orderedTractIDs(IRATracts.count - 1) As Integer

                ' Selection sort: each pass takes the remaining tract with the smallest
                ' targVarsTotal and removes it from dict, so orderedTractIDs runs from smallest to
                ' largest.
                For i As Integer = 0 To IRATracts.count - 1
                    Dim tractSum As Double = Double.MaxValue
                    Dim TractIndex As Integer
                    For Each keyOut As Integer In dict.Keys
                        If dict.Item(keyOut) < tractSum Then
                            TractIndex = keyOut
                            tractSum = dict.Item(keyOut)
                        End If
                    Next
                    orderedTractIDs(i) = TractIndex
                    dict.Remove(TractIndex)
                Next
                ' Tracts with the smallest totals absorb a neighbour first, and merging stops as
                ' soon as the count reaches targStruct. Absorbed tracts fail the exists check and
                ' are skipped, and each tract is tried once, so the count may stay above
                ' targStruct.
                For Each aa As Integer In orderedTractIDs
                    If IRATracts.exists(aa) Then
                        Dim t5 As Tract = IRATracts.GetTractByID(aa)
                        Dim t6 As Tract = t5.neighbourWithMinThreshVars(False)
                        If t6 IsNot Nothing Then
                            t5.SubsumeTract(t6)
                            IRATracts.Remove(t6)
                            If IRATracts.count = targStruct Then
                                Exit For
                            End If
                        End If
                    End If
                Next
                ' GetLength(0) is the tract count before merging.
                Trace.WriteLine("Reduced from " & orderedTractIDs.GetLength(0) & " to " & IRATracts.count & " tracts, ideal is " & targStruct)

            End If
        End If

        If opt.LogIntermediateTractComp Then
            Trace.WriteLine("IRA Tract composition:")
            Trace.WriteLine(IRATracts.BBListAsText)
        End If

        Return IRATracts
    End Function

    ''' <summary>
    ''' For each run: get a tract set from doIRA, score it, improve it by moving boundary blocks
    ''' between tracts, and keep it if it is within threshold and scores better than the best so
    ''' far. Returns Nothing on any failure or cancel.
    ''' </summary>
    Public Function doIteration(ByVal AllBBs As BuildingBlocks) As Tracts
        Dim Scorer As New Scorer
        Dim bestScore As Scores
        Dim RunBestTracts As Tracts = Nothing
        bestScore = Nothing

        Dim aScore As New Scores
        Dim ScoreOutput As New Output

        If opt.TestSpreadsheetReqd Then
            ' If the test report file can't be opened, nothing is run.
            If Not ScoreOutput.CheckFileOKandOpen(testSpreadsheetFile, False) Then Return Nothing
            ScoreOutput.Mode = Output.OutputMode.FILE
            ScoreOutput.PrintLine(CSVRowCollNamesAsCSVString)
        End If


        'If region is selected, run only that region
        If opt.RespectRegions AndAlso (Not opt.RegionToUse = "ALL" And Len(opt.RegionToUse) > 0) Then
            Trace.WriteLine("Only processing region: " & opt.RegionToUse)
            AllBBs = AllBBs(opt.RegionToUse)
        End If

        'Disregard external BBs
        AllBBs.RemoveExternalBlocks()

        'Can't run if it contains BBs that are already breaching the max
        If AllBBs.UpperThresholdBreachesPresent Then
            Trace.WriteLine("Over threshold building block(s) found - no solution possible")
            ScoreOutput.closeFile()
            Return Nothing
        End If

        'Arrange for the Stats to be written at the start of the run
        Dim BBWriter As StatsReporter
        ' Stats are first written for each block as its own one-block tract. DeAllocateAll then
        ' frees those blocks again, so doIRA starts with every block unassigned.
        If opt.ReportStatistics Then
            BBWriter = New StatsReporter(statsFile, ControlChars.Tab)
            BBWriter.WriteHeaders()
            Dim BBAsTractColl As New Tracts
            For Each bb As BuildingBlock In AllBBs
                Dim bbT As Tract = bb.CreateNewTract(bb.ID)
                BBAsTractColl.Add(bbT)
            Next
            BBWriter.CalcWriteStats(BBAsTractColl, "Building Blocks")
            AllBBs.DeAllocateAll()
        End If

        'build ultimate output tracts
        Trace.Indent()
        Trace.Flush()
        ' Every run starts from the same AllBBs; doIRA frees and reassigns the blocks each time.
        For I As Integer = 1 To opt.NumberRuns
            If Not opt.NoGUI AndAlso cancelCloseFlag.WaitOne(0, False) Then
                Trace.WriteLine("Cancelling AZM run")
                ScoreOutput.closeFile()
                Return Nothing
            End If
            Trace.WriteLine("")
            Trace.WriteLine("Run " & I)
            ' Nothing from doIRA means an unresolved tract: that run is skipped and writes no
            ' report row.
            Dim tempBestTracts As Tracts = doIRA(AllBBs)
            If tempBestTracts IsNot Nothing Then
                Trace.Indent()
                Trace.Flush()

                ' With no constraints set, the first successful aggregation is returned as it is,
                ' with no scoring or swapping.
                If opt.NoConstraintsSet Then
                    Trace.WriteLine("Just doing Initial Random Aggregation")
                    ScoreOutput.closeFile()
                    Return tempBestTracts
                End If

                ' Category counts are refreshed before the first full scoring, so the IAC score
                ' uses the current tracts.
                If opt.IACSet Then tempBestTracts.RefreshCachedCategoryCounts()

                Dim newScore As Scores = Scorer.GetScores(tempBestTracts)
                ' The first run that returns tracts seeds bestScore, so that the swap loop has a
                ' score to log against; RunBestTracts is only set by a run within threshold.
                If bestScore Is Nothing Then
                    bestScore = New Scores
                    bestScore.CopyFrom(newScore)
                    bestScore.BestIteration = I
                End If

                If opt.TestSpreadsheetReqd Then AddToCSVRowColl("Iteration no", CStr(I))

                For j As Integer = 1 To opt.NumberSwapIterations
                    Trace.WriteLine("Swap iteration " & j)
                    Trace.Indent()
                    Trace.Flush()
                    ' The tract order is shuffled on each swap pass and copied into an array,
                    ' because tracts can be removed during the pass.
                    tempBestTracts.Randomize()
                    Dim tractAry() As Tract = tempBestTracts.All
                    For Each ta As Tract In tractAry
                        If ta.BuildingBlocks.Count > 0 Then
                            ' Boundary blocks are taken once at the start of each tract's turn and
                            ' shuffled.
                            Dim BBtoRemoveColl As BuildingBlocks = ta.BoundaryBuildingBlocks
                            BBtoRemoveColl.Randomize()
                            For Each bb As BuildingBlock In BBtoRemoveColl
                                Dim CurrentCommandeeringTract As Tract
                                'this allows us to show the micro-thinking of the software
                                colEls = New Collection
                                colCSVHeadings = New Collection
                                colCSVValues = New Collection

                                If ta.IsBBSuitableToRemove(bb) Then
                                    CurrentCommandeeringTract = bb.GetSuitableRecipientTract()
                                    If CurrentCommandeeringTract IsNot Nothing Then
                                        'too late now - this BB has to go...
                                        aScore.Reset()
                                        aScore.CopyFrom(newScore)
                                        aScore = Scorer.RemoveFromScores(aScore, ta, CurrentCommandeeringTract)
                                        'now remove the BB from the the commandeering Tract
                                        'to see if the final tract violates thresholds
                                        ta.RemoveBuildingBlock(bb)
                                        CurrentCommandeeringTract.AddBuildingBlock(bb)

                                        Dim donutCreated As Boolean = False
                                        ' The move is rejected if the recipient becomes a donut
                                        ' hole, or if any tract next to the moved block does.
                                        If Not opt.AllowDonuts Then
                                            If CurrentCommandeeringTract.IsDonutHole Then
                                                donutCreated = True
                                            Else
                                                For Each tex As Tract In bb.NeighbouringTracts(True)
                                                    If tex.IsDonutHole() = True Then
                                                        donutCreated = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        End If


                                        If donutCreated Then
                                            CurrentCommandeeringTract.RemoveBuildingBlock(bb)
                                            ta.AddBuildingBlock(bb)
                                        Else
                                            If ta.BuildingBlocks.Count = 0 Then
                                                aScore = Scorer.AddToScores(aScore, CurrentCommandeeringTract)
                                            Else
                                                aScore = Scorer.AddToScores(aScore, ta, CurrentCommandeeringTract)
                                            End If
                                            ' The IAC score is rebuilt over all non-empty tracts
                                            ' instead of being updated step by step.
                                            If opt.IACSet Then aScore.IACScore = Scorer.GetIACScoreForAllGroups(tempBestTracts.NonEmpty)

                                            ' Only a BETTER result keeps the move; newScore then
                                            ' takes the trial values, and a tract left with no
                                            ' blocks is removed from the set.
                                            If Scorer.CompareScores(newScore, aScore, j, False) = Scorer.CompareResult.BETTER Then
                                                newScore.CopyFrom(aScore)
                                                If opt.LogIntermediateTractComp Then Trace.WriteLine("Swap BB " & bb.ID & " from Tract " & ta.ID & " to " & CurrentCommandeeringTract.ID)
                                                If ta.BuildingBlocks.Count = 0 Then
                                                    If opt.LogIntermediateTractComp Then Trace.WriteLine("Tract " & ta.ID & " subsumed into " & CurrentCommandeeringTract.ID)
                                                    tempBestTracts.Remove(ta)
                                                End If
                                            Else
                                                'n.b. Join of Currenttractwith no bbs should NOT reach this bit
                                                CurrentCommandeeringTract.RemoveBuildingBlock(bb)
                                                ta.AddBuildingBlock(bb)
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                    Trace.Unindent()
                    Trace.Flush()
                    If opt.LogIntermediateTractComp Then
                        Trace.WriteLine("Tract composition at end of swapping phase:")
                        Trace.WriteLine(tempBestTracts.BBListAsText)
                    End If
                    ' This comparison only writes a log line; it changes no state.
                    If Scorer.CompareScores(bestScore, newScore, opt.NumberSwapIterations, False) = Scorer.CompareResult.BETTER Then
                        Trace.WriteLine("Improvement")
                    End If
                Next
                Trace.Unindent()
                Trace.Flush()

                ' Only results with every tract within threshold can become the best.
                If tempBestTracts.WithinThreshold Then

                    ' The first run within threshold is kept whatever its score.
                    If Scorer.CompareScores(bestScore, newScore, opt.NumberSwapIterations, True) = Scorer.CompareResult.BETTER OrElse RunBestTracts Is Nothing Then
                        If opt.TestSpreadsheetReqd Then AddToCSVRowColl("Optimisation", "Yes")
                        Trace.WriteLine("Improvement")
                        ' Keeps a reference to this set. Later runs reassign the same block
                        ' objects in doIRA, so the allocation is saved here, and
                        ' RefreshBuildingBlocks is called after the loop before the checks.
                        RunBestTracts = tempBestTracts
                        bestScore.CopyFrom(newScore)

                        bestScore.BestIteration = I
                        RunBestTracts.saveBBData(False)
                    Else
                        If opt.TestSpreadsheetReqd Then AddToCSVRowColl("Optimisation", "No")
                    End If
                Else
                    Trace.WriteLine("One or more tracts still breach thresholds...")
                    If opt.TestSpreadsheetReqd Then AddToCSVRowColl("Optimisation", "No")
                End If
                tempBestTracts = Nothing
                ' One row per run that produced tracts. The row collection is set up once per
                ' process run, so a column not written in this run repeats its last value.
                If opt.TestSpreadsheetReqd Then ScoreOutput.PrintLine(CSVRowCollValuesAsCSVString)

            End If
        Next
        Trace.Unindent()
        Trace.Flush()
        If opt.TestSpreadsheetReqd Then ScoreOutput.closeFile()
        ' Happens when no run ended within threshold.
        If RunBestTracts Is Nothing Then
            Trace.WriteLine("WARNING: No tracts built on any run - no solution found")
            Return Nothing
        End If

        RunBestTracts.RefreshBuildingBlocks()

        ' BBWriter is created only under the same ReportStatistics condition, earlier in this
        ' method.
        If opt.ReportStatistics Then BBWriter.CalcWriteStats(RunBestTracts, "Best Solution")

        'check all tracts are contiguous
        For Each ta As Tract In RunBestTracts
            ' Final check on the kept solution: a tract that isn't internally contiguous, or a
            ' donut when donuts are disallowed, drops the whole result.
            If Not ta.IsInternallyContiguous(Nothing) Then
                Trace.WriteLine("Program Error: Created multipart Tract. Component BBs:")
                Trace.WriteLine(ta.ListBBIDs)
                Return Nothing
            End If
            If Not opt.AllowDonuts Then
                If ta.IsDonutHole Then
                    Trace.WriteLine("Program Error: Created donut tract. Component BBs:")
                    Trace.WriteLine(ta.ListBBIDs)
                    Return Nothing
                End If
            End If
        Next

        ' Keeps only the tracts that hold at least one block from BreachingBBs; the exists check
        ' adds each tract once.
        If opt.IgnoreTractsWithUnbreachedBB Then
            Dim bbsToTract As BuildingBlocks = AllBBs.BreachingBBs
            Dim newTractColl As New Tracts
            For Each bb As BuildingBlock In bbsToTract
                If Not newTractColl.exists(bb.Tract.ID) Then newTractColl.Add(bb.Tract)
            Next
            RunBestTracts = newTractColl
        End If

        ' BestIteration is the run number that set the best score, logged with the final tract
        ' count.
        Dim bestIteration As Integer = bestScore.BestIteration
        Trace.WriteLine(String.Format("Best iteration: {0} Tracts produced: {1}", bestIteration, RunBestTracts.count))
        Trace.WriteLine("")
        Return RunBestTracts
    End Function

#End Region
End Module
