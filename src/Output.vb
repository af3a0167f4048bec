' Writes text lines and CSV rows to a single file that stays open between calls.
' CheckFileOKandOpen must run first: it closes any writer already open, opens the named file and
' records the name in FileName. PrintLine writes only while Mode equals FILE, but PrintCSV writes
' in any mode. closeFile releases the writer once output is done.
Imports System.IO
Public Class Output
    Public Enum OutputMode As Byte
        DEBUG = 0
        FILE = 1
    End Enum
    ''' <summary>
    ''' The modes that Tracts.saveBBData sets: onlycomments writes as FILE does, and tableOfData,
    ''' the starting mode, writes nothing, as DEBUG.
    ''' </summary>
    Public Enum SingleFileModes As Byte
        tableOfData = OutputMode.DEBUG
        onlycomments = OutputMode.FILE
    End Enum
    Private mFileName As String
    Private mfileWriter As StreamWriter
    ''' <summary>
    ''' Because the mode starts at DEBUG, PrintLine discards every line until Mode is set to FILE.
    ''' </summary>
    Private mMode As Byte = OutputMode.DEBUG
    Private mFileOpen As Boolean
    Public ReadOnly Property FileName() As String
        Get
            Return mFileName
        End Get
    End Property
    ''' <summary>
    ''' Attempts to open a file and returns the result
    ''' </summary>
    ''' <returns>True if open was success, otherwise false.</returns>
    Function CheckFileOKandOpen(ByVal value As String, ByVal AppendNotOverwrite As Boolean) As Boolean
        ' The result stays True unless an IOException is caught; other exception types propagate
        ' to the caller.
        CheckFileOKandOpen = True
        Try
            ' Closing first lets the same instance switch to another file without leaving the
            ' previous writer open.
            If mFileOpen Then mfileWriter.Close() : mFileOpen = False
            mFileName = value
            ' With AppendNotOverwrite True the existing content is kept and new text goes after
            ' it; with False the file is truncated. Text is written as ASCII.
            mfileWriter = My.Computer.FileSystem.OpenTextFileWriter(mFileName, AppendNotOverwrite, System.Text.Encoding.ASCII)
            mFileOpen = True
        Catch e As IOException
            Trace.WriteLine("Error in Output.FileName : " & Err.Description & Err.Number)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Any Byte is accepted; a value other than 0 or 1 makes PrintLine write nothing.
    ''' </summary>
    Property Mode() As Byte
        Get
            Return mMode
        End Get
        Set(ByVal value As Byte)
            mMode = value
        End Set
    End Property
    Public Sub PrintCSV()
        Dim s As String = ""
        For Each heading In colCSVHeadings
            s &= "," & heading
        Next
        Dim s2 As String = ""
        For Each val As Object In colCSVValues
            s2 &= "," & val
        Next
        ' Each of the four lines starts with a comma, so headings A and B are written as ,A,B.
        mfileWriter.WriteLine(s)
        mfileWriter.WriteLine(s2)
        s = ""
        s2 = ""
        For Each el As OutputEl In colEls
            s &= "," & el.Heading
            s2 &= "," & el.value
        Next
        mfileWriter.WriteLine(s)
        mfileWriter.WriteLine(s2)
    End Sub
    Public Sub PrintLine(ByVal value As String)
        If Mode = OutputMode.FILE Then
            mfileWriter.WriteLine(value)
        ElseIf Mode = OutputMode.DEBUG Then
        End If
    End Sub
    Public Sub closeFile()
        If mFileOpen Then mfileWriter.Close() : mFileOpen = False
    End Sub
End Class
''' <summary>
''' Holds one heading and its value; SetEl replaces both at once.
''' </summary>
Class OutputEl
    Private mHeading As String
    Private mValue As Object
    Public Sub SetEl(ByVal Heading As String, ByVal value As Object)
        mHeading = Heading : mValue = value
    End Sub
    Public ReadOnly Property Heading() As String
        Get
            Return mHeading
        End Get
    End Property
    Public ReadOnly Property value() As Object
        Get
            Return mValue
        End Get
    End Property
End Class
