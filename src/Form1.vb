''' <summary>
''' Adds or removes two named scenery area sections in a flight simulator's scenery.cfg, using a
''' path, a mode letter and an install folder passed on the command line. Loading the form runs the
''' button handler at once, and the handler ends the program when it finishes. The handler parses
''' the argument, and ReadINIfile first re-encodes the file through ConvertINIfile and then loads
''' every section and key into the shared arrays. UninstallArea and InstallArea change only those
''' arrays. WriteINIfile then writes them to a temporary file, which replaces the original.
''' </summary>
Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' File numbers come from FreeFile. They are kept as fields because ReadLine tests end of file
    ''' on FileIn, whatever handle it is given.
    ''' </summary>
    Private FileIn, FileOut As Integer
    Dim InputParamString, PathToFile, InstallPath, SceneryPathName, SceneryBackupPathName, SceneryTempPathName As String
    Dim Abort As Boolean
    Dim Testing As Boolean
    ''' <summary>
    ''' Sections are numbered from 1 to CFGfileSectionCount, with index 0 unused. Up to 1500
    ''' sections are allowed, each with at most 50 entries.
    ''' </summary>
    Private CFGfileSectionName(1500) As String
    Private CFGfileSectionLength(1500) As Integer
    ''' <summary>
    ''' CFGfilePointer(s, k) holds the pool index of the k-th entry of section s. Sections can
    ''' therefore be removed or reordered without moving the key/value pairs themselves.
    ''' </summary>
    Private CFGfilePointer(5000, 50) As Integer
    ''' <summary>
    ''' The pool of key/value pairs: column 0 is the key and column 1 the value. It is filled from
    ''' index 1 upward through CFGfileContentPointer, and entries are only ever appended.
    ''' </summary>
    Private CFGfileContent(5000, 1) As String
    Private CFGfileSectionCount, CFGfileContentPointer As Integer


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Installing As Boolean
        Dim CommandChar As String
        Dim HashPos As Integer

        Abort = False
        Testing = False

        ' The argument must be wrapped in one outer character on each side, which is stripped
        ' below. With no argument, the parsing is skipped and nothing is written.
        If Command() = "" Then
            MessageBox.Show("Path to the SCENERY.CFG file was not specified, so the Scenery Library could not be updated. Please enable this scenery area manually in the flight simulator's Scenery Library. See the licence file for details of the scenery areas required.", "Pridavia Config Tool - Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Abort = True
            GoTo NoPath
        End If
        InputParamString = Command()
        InputParamString = Mid(InputParamString, 2, Len(InputParamString) - 2)
        If Testing = True Then MessageBox.Show(InputParamString)

        ' HashPos ends at the last '#', since later matches overwrite earlier ones. The text
        ' before it is the path, then one separator character, then the mode letter. For example,
        ' C:\Sim I#D:\Add gives HashPos 9, the path "C:\Sim", the letter "I" and the install path
        ' "D:\Add".
        For I = 1 To Len(InputParamString)
            If Mid(InputParamString, I, 1) = "#" Then HashPos = I
        Next
        PathToFile = Strings.Left(InputParamString, HashPos - 3)

        CommandChar = Mid(InputParamString, HashPos - 1, 1)

        InstallPath = Strings.Right(InputParamString, Len(InputParamString) - HashPos)

        If Testing = True Then MessageBox.Show("==" & PathToFile & "==", "Pridavia Config Tool", MessageBoxButtons.OK, MessageBoxIcon.Information)
        If Testing = True Then MessageBox.Show("==" & InstallPath & "==", "Pridavia Config Tool", MessageBoxButtons.OK, MessageBoxIcon.Information)

        SceneryPathName = PathToFile & "\scenery.cfg"
        SceneryBackupPathName = PathToFile & "\PridaviaInstallBackup.cfg"
        SceneryTempPathName = PathToFile & "\tempscenery.cfg"

        ' Only an upper-case "I" selects install; any other letter uninstalls.
        If CommandChar = "I" Then
            Installing = True
            If Testing = True Then MessageBox.Show("TESTER INFO - Installed Config Tool EXE is running, will attempt to INSTALL to " & SceneryPathName, "Pridavia Config Tool", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            Installing = False
            If Testing = True Then MessageBox.Show("TESTER INFO - Installed Config Tool EXE is running, will attempt to uninstall from " & SceneryPathName, "Pridavia Config Tool", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        If Not System.IO.File.Exists(SceneryPathName) Then
            Abort = True
            MessageBox.Show(SceneryPathName & " was not found, so the Scenery Library could not be updated. Please enable this scenery area manually in the flight simulator's Scenery Library. See the licence file for details of the scenery areas required.", "Pridavia Config Tool - Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            ReadINIfile(SceneryPathName)
            If Testing = True Then MsgBox("TESTER INFO - read " & SceneryPathName)
        End If

NoPath:

        If Abort = False Then

            If Testing = True Then MsgBox("CFG updater testing mode is ON")
            If Testing = True Then MsgBox(CFGfileSectionCount)

            ' The existing section is removed before a new one is added, so running install again
            ' replaces the section instead of adding a duplicate. Only one matching section is
            ' removed per call.
            UninstallArea("Pridavia for Orbx Masts", sender, e)

            If Installing = True Then
                InstallArea("Pridavia for Orbx Masts", InstallPath & "\Pridavia-Orbx\Masts", sender, e)
                UninstallArea("Pridavia Libraries", sender, e)
                InstallArea("Pridavia Libraries", InstallPath & "\PridaviaLibraries", sender, e)
            Else
                If MessageBox.Show("Do you wish to remove the PridaviaLibraries entry from the flight simulator's Scenery Library (DO NOT remove this if you have any other Pridavia scenery products installed)? Note that the PridaviaLibraries folder itself will NOT be removed in either case.", "Pridavia Config Tool", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then UninstallArea("Pridavia Libraries", sender, e)
            End If

            ' The new content goes to "scenery.cfgtmp" next to the original. The original is
            ' deleted and replaced only after that file is complete.
            WriteINIfile(SceneryPathName & "tmp")
            System.IO.File.Delete(SceneryPathName)
            Rename(SceneryPathName & "tmp", SceneryPathName)

        End If

        End

    End Sub

    ''' <summary>
    ''' Returns the name of the last section with any value equal to AreaName (case-sensitive, any
    ''' key), or "" when none matches.
    ''' </summary>
    Function AreaExists(ByVal AreaName As String, ByVal sender As System.Object, ByVal e As System.EventArgs) As String
        AreaExists = ""
        For SectionPoint = 1 To CFGfileSectionCount
            For ContentPoint = 1 To CFGfileSectionLength(SectionPoint)
                If CFGfileContent(CFGfilePointer(SectionPoint, ContentPoint), 1) = AreaName Then AreaExists = CFGfileSectionName(SectionPoint)
            Next
        Next
    End Function


    ''' <summary>
    ''' Appends a new section at the end with five entries: Title, Layer, Local, Active and
    ''' Required. Its area number and layer are one above the highest found in the file.
    ''' </summary>
    Private Sub InstallArea(ByVal AreaName As String, ByVal InstallHere As String, ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim AreaIDstring, LayerIDstring As String
        Dim MaxAreaID, MaxLayerID, AreaIDNum, LayerIDNum As Integer
        MaxAreaID = 0
        MaxLayerID = 0

        For SectionPoint = 1 To CFGfileSectionCount
            ' Only names longer than 7 characters that start with "Area." (any case) count. Val
            ' reads characters 6 to 8, so "Area.123" gives 123.
            If Len(CFGfileSectionName(SectionPoint)) > 7 Then
                If UCase(Strings.Left(CFGfileSectionName(SectionPoint), 5)) = "AREA." Then
                    AreaIDNum = Val(Mid(CFGfileSectionName(SectionPoint), 6, 3))
                    If AreaIDNum > MaxAreaID Then MaxAreaID = AreaIDNum
                End If
            End If
            For ContentPoint = 1 To CFGfileSectionLength(SectionPoint)
                ' Layer values are collected from every section, not only area sections.
                If UCase(CFGfileContent(CFGfilePointer(SectionPoint, ContentPoint), 0)) = "LAYER" Then
                    LayerIDNum = Val(CFGfileContent(CFGfilePointer(SectionPoint, ContentPoint), 1))
                    If LayerIDNum > MaxLayerID Then MaxLayerID = LayerIDNum
                End If
            Next
        Next
        MaxAreaID = MaxAreaID + 1
        ' Str puts a leading space before positive numbers, which is removed here. The number is
        ' then padded to three digits: a maximum of 7 gives 8, then "08", then "008"; a maximum of
        ' 123 gives "124".
        AreaIDstring = Strings.Right(Str(MaxAreaID), Len(Str(MaxAreaID)) - 1)
        If MaxAreaID < 10 Then AreaIDstring = "0" & AreaIDstring
        If MaxAreaID < 100 Then AreaIDstring = "0" & AreaIDstring

        MaxLayerID = MaxLayerID + 1
        LayerIDstring = Strings.Right(Str(MaxLayerID), Len(Str(MaxLayerID)) - 1)

        CFGfileSectionCount = CFGfileSectionCount + 1
        CFGfileSectionName(CFGfileSectionCount) = "Area." & AreaIDstring
        ' The length must match the five pointers set below, because WriteINIfile and the search
        ' loops read exactly this many entries.
        CFGfileSectionLength(CFGfileSectionCount) = 5
        CFGfileContentPointer = CFGfileContentPointer + 1
        CFGfileContent(CFGfileContentPointer, 0) = "Title"
        CFGfileContent(CFGfileContentPointer, 1) = AreaName
        CFGfilePointer(CFGfileSectionCount, 1) = CFGfileContentPointer
        CFGfileContentPointer = CFGfileContentPointer + 1
        CFGfileContent(CFGfileContentPointer, 0) = "Layer"
        CFGfileContent(CFGfileContentPointer, 1) = LayerIDstring
        CFGfilePointer(CFGfileSectionCount, 2) = CFGfileContentPointer
        CFGfileContentPointer = CFGfileContentPointer + 1
        CFGfileContent(CFGfileContentPointer, 0) = "Local"
        CFGfileContent(CFGfileContentPointer, 1) = InstallHere
        CFGfilePointer(CFGfileSectionCount, 3) = CFGfileContentPointer
        CFGfileContentPointer = CFGfileContentPointer + 1
        CFGfileContent(CFGfileContentPointer, 0) = "Active"
        CFGfileContent(CFGfileContentPointer, 1) = "TRUE"
        CFGfilePointer(CFGfileSectionCount, 4) = CFGfileContentPointer
        CFGfileContentPointer = CFGfileContentPointer + 1
        CFGfileContent(CFGfileContentPointer, 0) = "Required"
        CFGfileContent(CFGfileContentPointer, 1) = "FALSE"
        CFGfilePointer(CFGfileSectionCount, 5) = CFGfileContentPointer


    End Sub

    ''' <summary>
    ''' Finds the last section whose Title value equals AreaName exactly; the key is compared
    ''' ignoring case. It removes that section only from the section arrays. Its pool entries remain
    ''' but are no longer reachable, so they are not written back.
    ''' </summary>
    Private Sub UninstallArea(ByVal AreaName As String, ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim TargetSection As Integer
        TargetSection = 0
        For SectionPoint = 1 To CFGfileSectionCount
            For ContentPoint = 1 To CFGfileSectionLength(SectionPoint)
                If UCase(CFGfileContent(CFGfilePointer(SectionPoint, ContentPoint), 0)) = "TITLE" And CFGfileContent(CFGfilePointer(SectionPoint, ContentPoint), 1) = AreaName Then TargetSection = SectionPoint
            Next
        Next
        If TargetSection > 0 Then
            'We need to remove the section TargetSection from the data structure, but leave the order of the others alone
            'Essentially all sections after TargetSection (if there are any) need to be copied over one level
            If TargetSection < CFGfileSectionCount Then 'whether or not there are sections after TargetSection
                ' Each later section moves down one place. Only as many pointers are copied as the
                ' moved section's own length, so stale pointers beyond that are never read.
                For SectionPoint = TargetSection To CFGfileSectionCount - 1
                    CFGfileSectionName(SectionPoint) = CFGfileSectionName(SectionPoint + 1)
                    CFGfileSectionLength(SectionPoint) = CFGfileSectionLength(SectionPoint + 1)
                    For ContentPoint = 1 To CFGfileSectionLength(SectionPoint)
                        CFGfilePointer(SectionPoint, ContentPoint) = CFGfilePointer(SectionPoint + 1, ContentPoint)
                    Next
                Next
            End If
            CFGfileSectionCount = CFGfileSectionCount - 1
        End If
    End Sub

    ''' <summary>
    ''' Reads one byte at a time. A CR ends the line, LF bytes are dropped, and each other byte
    ''' becomes a character through Chr in the ANSI code page. At end of file it returns what was
    ''' collected, possibly "".
    ''' </summary>
    Function ReadLine(ByVal FileHandle As Integer) As String
        Dim outstring As String = ""
        Dim value As Byte
        Dim FoundReturn As Boolean
        FoundReturn = False
        Do Until EOF(FileIn) = True Or FoundReturn = True
            FileGet(FileHandle, value)
            If value = 13 Then
                FoundReturn = True
            ElseIf value <> 10 Then
                outstring = outstring & Chr(value)
            End If
        Loop
        ReadLine = outstring
    End Function

    ''' <summary>
    ''' Writes the text followed by CR and LF to a file opened in Binary mode.
    ''' </summary>
    Sub WriteLine(ByVal FileHandle As Integer, ByVal outstring As String)
        FilePut(FileHandle, outstring)
        FilePut(FileHandle, ControlChars.Cr)
        FilePut(FileHandle, ControlChars.Lf)
    End Sub

    ''' <summary>
    ''' True for an empty string or one made only of spaces; tabs count as non-blank.
    ''' </summary>
    Function BlankLine(ByVal TestLine As String) As Boolean
        Dim NonSpaces As Integer
        NonSpaces = 0
        If Len(TestLine) > 0 Then
            For BlankPoint = 1 To Len(TestLine)
                If Mid(TestLine, BlankPoint, 1) <> " " Then
                    NonSpaces = NonSpaces + 1
                End If
            Next
        End If
        If NonSpaces = 0 Then
            BlankLine = True
        Else
            BlankLine = False
        End If
    End Function

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The work runs as soon as the form loads, so no click is needed.
        Button1_Click(sender, e)
    End Sub


    Private Sub ReadINIfile(ByVal INIfilename As String)

        Dim inputline, fieldstring As String
        Dim LineLength As Integer
        Dim KeyPointer As Integer
        Dim EqFound As Boolean

        If Testing = True Then MessageBox.Show("Entering Install sub", "Pridavia Config Tool", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Both counters are reset, so the arrays are rebuilt from scratch on each read.
        CFGfileSectionCount = 0
        CFGfileContentPointer = 0

        ' The file is first copied through a StreamReader and StreamWriter into a file with "2"
        ' appended. This re-encodes it in the ANSI code page that Chr in ReadLine uses, with CRLF
        ' line endings, before the byte-wise reader parses it.
        ConvertINIfile(INIfilename)
        FileIn = FreeFile()
        FileOpen(FileIn, INIfilename & "2", OpenMode.Binary)
        Do Until EOF(FileIn)
            inputline = ReadLine(FileIn)
            LineLength = Len(inputline)

            ' A line that is neither a section header nor holds '=' is skipped, so it is not written back.
            If LineIsWhitespace(inputline) = False Then

                ' The header name drops the first and last characters of the left-trimmed line,
                ' which assumes the closing ']' is last. A line holding '[' that neither starts
                ' with '[' nor holds '=' is dropped.
                If Strings.Left(LTrim(inputline), 1) = "[" Then
                    'A new section has been declared

                    CFGfileSectionCount = CFGfileSectionCount + 1
                    CFGfileSectionName(CFGfileSectionCount) = Mid(LTrim(inputline), 2, Len(LTrim(inputline)) - 2)
                    CFGfileSectionLength(CFGfileSectionCount) = 0

                ElseIf InStr(inputline, "=") > 0 Then

                    ' The loop stops at the first '='. For "Layer=12", KeyPointer is 6, the key is
                    ' "Layer" and the value is "12". The key keeps any surrounding spaces.
                    KeyPointer = 0
                    EqFound = False
                    Do While KeyPointer <= LineLength And EqFound = False
                        KeyPointer = KeyPointer + 1
                        If Mid(inputline, KeyPointer, 1) = "=" Then EqFound = True
                    Loop

                    ' Entries before the first header are counted under section 0, which
                    ' WriteINIfile never writes.
                    CFGfileSectionLength(CFGfileSectionCount) = CFGfileSectionLength(CFGfileSectionCount) + 1
                    CFGfileContentPointer = CFGfileContentPointer + 1
                    CFGfileContent(CFGfileContentPointer, 0) = Strings.Left(inputline, KeyPointer - 1)

                    'Now strip off any trailing spaces from the value
                    fieldstring = Strings.Right(inputline, LineLength - KeyPointer)
                    Do While Strings.Right(fieldstring, 1) = " "
                        fieldstring = Strings.Left(fieldstring, Len(fieldstring) - 1)
                    Loop
                    CFGfileContent(CFGfileContentPointer, 1) = fieldstring
                    CFGfilePointer(CFGfileSectionCount, CFGfileSectionLength(CFGfileSectionCount)) = CFGfileContentPointer
                End If
            End If
        Loop
        FileClose(FileIn)

    End Sub


    ''' <summary>
    ''' True when the line has neither '[' nor '=', whatever other characters it holds. ReadINIfile
    ''' uses it to skip lines that are neither headers nor key/value pairs.
    ''' </summary>
    Function LineIsWhitespace(ByVal inputline As String) As Boolean
        Dim ThisPoint As Integer
        Dim LineLength As Integer
        LineIsWhitespace = True
        LineLength = Len(inputline)
        If LineLength > 0 Then
            For ThisPoint = 1 To LineLength
                If Mid(inputline, ThisPoint, 1) = "[" Or Mid(inputline, ThisPoint, 1) = "=" Then LineIsWhitespace = False
            Next
        End If
    End Function


    ''' <summary>
    ''' Writes every remaining section in array order as a header followed by key=value lines. A
    ''' blank line follows each section that has entries. Comment lines and skipped lines from the
    ''' input do not appear.
    ''' </summary>
    Private Sub WriteINIfile(ByVal INIfilename As String)

        FileOut = FreeFile()
        FileOpen(FileOut, INIfilename, OpenMode.Binary)
        For SectionPoint = 1 To CFGfileSectionCount
            WriteLine(FileOut, "[" & CFGfileSectionName(SectionPoint) & "]")
            If CFGfileSectionLength(SectionPoint) > 0 Then
                For ContentPoint = 1 To CFGfileSectionLength(SectionPoint)
                    WriteLine(FileOut, CFGfileContent(CFGfilePointer(SectionPoint, ContentPoint), 0) & "=" & CFGfileContent(CFGfilePointer(SectionPoint, ContentPoint), 1))
                Next
                WriteLine(FileOut, "")
            End If
        Next
        FileClose(FileOut)


    End Sub


    ''' <summary>
    ''' StreamReader looks for byte order marks by default, so a UTF-8 or UTF-16 file with a mark is
    ''' decoded by it and still written out in the ANSI code page. An existing "2" file is
    ''' overwritten.
    ''' </summary>
    Private Sub ConvertINIfile(ByVal INIfilename As String)

        Dim InLine As String
        Dim AnsiCodePage As System.Text.Encoding = System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage)
        Dim infile As New System.IO.StreamReader(INIfilename, AnsiCodePage)
        Dim outfile As New System.IO.StreamWriter(INIfilename & "2", False, AnsiCodePage)
        outfile.NewLine = ControlChars.CrLf

        While (Not (infile.EndOfStream))
            InLine = infile.ReadLine
            outfile.WriteLine(InLine)
        End While

        infile.Close()
        outfile.Close()

    End Sub

End Class
