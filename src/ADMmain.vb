' Parses the command line for a tool that reads an .adm template and hands the work to a ParseFile
' object. GetCommandLineArgs splits the raw command text on "/" into pieces. Piece 0 must be the
' .adm file and later pieces are options. Main strips quotes, then runs CheckForArg in a fixed
' order: help request, input extension, diff extension, unknown options. Only when every check
' passes do the Get functions pull the output, diff and title values out of the pieces by keyword.
' A failed check prints a message followed by the usage text from PrintInstructions.
Imports System.IO

Module ADMmain
    'usage:  admX <args>

    Sub Main()
        ' parse arguments, for more info, look at the helper procedures

        Dim strDefaultOutFile As String 'output filename - default is Console
        Dim strDefaultDiffFile As String 'filename to diff with

        ' bLocal is only compared against CheckForArg results, so the two extension checks pass
        ' when they return True.
        Dim bLocal As Boolean = True
        Dim oParse As ParseFile
        Dim bDiff As Boolean
        Dim i As Integer

        Dim arszArguments As String() = GetCommandLineArgs()

        ' Double quotes are removed from every piece before any check, so a quoted path or title
        ' is checked and passed on without them.
        For i = 0 To arszArguments.GetUpperBound(0)
            arszArguments(i) = arszArguments(i).Replace("""", "")
        Next

        ' The checks run in this order and the first failing one decides the message; a help
        ' request wins over every other fault, including a bad input file name.
        If Not CheckForArg(arszArguments, eArgs.QUESTIONMARK) Then
            If CheckForArg(arszArguments, eArgs.ADMFILE) = bLocal Then
                If CheckForArg(arszArguments, eArgs.DIFFEXT) = bLocal Then
                    If Not CheckForArg(arszArguments, eArgs.OTHER) Then
                        bDiff = CheckForArg(arszArguments, eArgs.DIFF)
                        oParse = New ParseFile(bDiff, CheckForArg(arszArguments, eArgs.ALL))
                        ' Piece 0 still carries the space that stood before the first "/", which
                        ' Trim removes; for "a.adm /all" it is "a.adm ".
                        oParse.ProcessFiles(arszArguments(0).Trim, GetOutFile(arszArguments), GetDiffFile(arszArguments), GetTitle(arszArguments))
                    Else
                        Console.WriteLine("invalid parameter entered.")
                        Console.WriteLine(" ")
                        PrintInstructions()
                    End If
                Else
                    Console.WriteLine("invalid diff file name - must have .adm ext")
                    Console.WriteLine(" ")
                    PrintInstructions()
                End If
            Else
                Console.WriteLine("invalid input file name - must have .adm ext")
                Console.WriteLine(" ")
                PrintInstructions()
            End If
        Else
            Console.WriteLine(" ")
            PrintInstructions()
        End If


    End Sub 'Main

    ''' <summary>
    ''' Options are scanned from index 1 because piece 0 is the input file. Matching ignores case.
    ''' Keywords found with InStr may appear anywhere in a piece, while "all" and "?" must be the
    ''' whole trimmed piece.
    ''' </summary>
    Public Function CheckForArg(ByVal arszArgumentList() As String, ByRef eFlag As eArgs) As Boolean
        ' determines if each arg meets its requirements
        '   if admfile required, checks for a valid admfile filename
        '   checks if a diff file was required and supplied
        '   checks if if an admfile was supplied

        Dim bResult As Boolean
        Dim i As Integer
        Dim intIndex As Integer = 0

        bResult = False

        Select Case eFlag
            Case eArgs.ADMFILE
                ' Any occurrence of ".adm" counts, not only a trailing extension, so "x.adm.txt"
                ' also passes.
                intIndex = InStr(1, LCase(arszArgumentList(0)), ".adm")
                If intIndex <> 0 Then
                    bResult = True
                Else : bResult = False
                End If
            Case eArgs.ALL
                bResult = False
                For i = 1 To arszArgumentList.GetUpperBound(0)
                    If String.Compare(arszArgumentList(i).Trim, "all", True) = 0 Then
                        bResult = True
                        Exit For
                    End If
                Next
            Case eArgs.DIFF
                bResult = False
                For i = 1 To arszArgumentList.GetUpperBound(0)

                    intIndex = InStr(1, LCase(arszArgumentList(i)), "diff:")
                    If intIndex <> 0 Then
                        bResult = True
                        Exit For
                    End If
                Next
            Case eArgs.DIFFEXT
                ' Starts True so a command line with no diff option passes; only the first piece
                ' containing "diff:" is judged, e.g. "diff:b.txt" gives False and "diff:b.adm"
                ' gives True.
                bResult = True
                For i = 1 To arszArgumentList.GetUpperBound(0)
                    intIndex = InStr(1, LCase(arszArgumentList(i)), "diff:")
                    If intIndex <> 0 Then
                        intIndex = InStr(1, LCase(arszArgumentList(i)), ".adm")
                        If intIndex <> 0 Then
                            bResult = True
                            Exit For
                        Else : bResult = False
                            Exit For
                        End If
                    End If
                Next
            Case eArgs.QUESTIONMARK
                ' With no arguments Command() returns an empty string, which Split turns into a
                ' single empty piece, so that case is treated as a help request.
                If (arszArgumentList.GetUpperBound(0) = 0) And (arszArgumentList(0) = "") Then
                    bResult = True
                Else
                    For i = 0 To arszArgumentList.GetUpperBound(0)
                        If String.Compare(arszArgumentList(i).Trim, "?", True) = 0 Then
                            bResult = True
                        End If
                    Next
                End If
            Case eArgs.OTHER
                ' A lone input file has no options to reject.
                If arszArgumentList.GetUpperBound(0) < 1 Then
                    bResult = False
                Else
                    For i = 1 To arszArgumentList.GetUpperBound(0)

                        ' An argument is unknown only if it is not "all", contains none of the other
                        ' option keywords and is not blank, ">" or "|". Blank pieces come from text
                        ' such as "a.adm /all".
                        If InStr(1, LCase(arszArgumentList(i)), "output:") = 0 And String.Compare(arszArgumentList(i).Trim, "all", True) <> 0 And InStr(1, LCase(arszArgumentList(i)), "title:") = 0 And InStr(1, LCase(arszArgumentList(i)), "diff:") = 0 And arszArgumentList(i).Trim <> "" And arszArgumentList(i).Trim <> ">" And arszArgumentList(i).Trim <> "|" Then
                            bResult = True
                            Exit For
                        End If

                    Next
                End If
            ' OUTFILE and TITLE reach this branch and are always accepted.
            Case Else
                bResult = True
        End Select

        Return bResult
    End Function 'CheckForArg

    Public Function GetDiffFile(ByVal arszArgumentList() As String) As String
        'returns filename with diff file
        Dim i As Integer
        Dim intIndex As Integer
        Dim strReturnDiffFile As String = ""

        For i = 1 To arszArgumentList.GetUpperBound(0)
            intIndex = InStr(1, LCase(arszArgumentList(i)), "diff:")
            If intIndex <> 0 Then
                ' InStr is 1-based and Remove is 0-based, hence the minus one; for "DIFF:b.adm "
                ' InStr gives 1, Remove(0, 5) leaves "b.adm " and Trim gives "b.adm". An empty
                ' string is returned when no diff option is present.
                strReturnDiffFile = arszArgumentList(i).Remove(intIndex - 1, "diff:".Length)
                strReturnDiffFile = strReturnDiffFile.Trim
                Exit For
            End If
        Next

        Return strReturnDiffFile

    End Function 'GetDiffFile

    Public Function GetTitle(ByVal arszArgumentList() As String) As String
        'returns text of title parameter

        Dim i As Integer
        Dim intIndex As Integer
        ' Unlike the other Get functions this has no initial value, so the result is Nothing when
        ' no piece contains "title:".
        Dim strReturnTitle As String

        For i = 1 To arszArgumentList.GetUpperBound(0)
            intIndex = InStr(1, LCase(arszArgumentList(i)), "title:")
            If intIndex <> 0 Then

                strReturnTitle = arszArgumentList(i).Remove(intIndex - 1, "title:".Length)
                strReturnTitle = strReturnTitle.Trim
                Exit For
            End If
        Next

        Return strReturnTitle

    End Function 'GetTitle

    Public Function GetOutFile(ByVal arszArgumentList() As String) As String
        'returns output filename
        Dim i As Integer
        Dim intIndex As Integer
        ' "/console" is returned when no output option is given; Main's comment and the usage text
        ' say output then goes to the console. No real piece can equal it, since the split removes
        ' every "/".
        Dim strReturnOutFile As String = "/console"


        For i = 1 To arszArgumentList.GetUpperBound(0)
            intIndex = InStr(1, LCase(arszArgumentList(i)), "output:")
            If intIndex <> 0 Then
                ' Only the keyword itself is removed, so a drive letter survives:
                ' "Output:c:\out.txt " becomes "c:\out.txt" after Trim.
                strReturnOutFile = arszArgumentList(i).Remove(intIndex - 1, "output:".Length)
                strReturnOutFile = strReturnOutFile.Trim
                Exit For
            End If
        Next

        Return strReturnOutFile
    End Function 'GetOutFile

    Public Function GetCommandLineArgs() As String()
        Dim strSeparator As String = "/"
        Dim strCommandLine As String
        Dim arszArguments As String()

        strCommandLine = Command()

        ' Command() gives the arguments without the program name; splitting on "/" makes each
        ' option its own piece, e.g. "a.adm /output:o.txt /all" becomes "a.adm ", "output:o.txt ",
        ' "all". A "/" inside a path or title also splits it.
        arszArguments = strCommandLine.Split(strSeparator.ToCharArray())
        Return arszArguments

    End Function 'GetCommandLineArgs

    ''' <summary>
    ''' Prints the usage text that every rejected command line ends with.
    ''' </summary>
    Public Sub PrintInstructions()

        Console.WriteLine("Description:  Prints out all policy settings in the specified adm file.")
        Console.WriteLine(" ")
        Console.WriteLine("Syntax:  admX <admfilename> [/Output:<filename>] [/DIFF:<filename>] [/All] [/TITLE:<title text>]")
        Console.WriteLine(" ")
        Console.WriteLine("Value                      Description")
        Console.WriteLine(" ")
        Console.WriteLine("<admfilename>              Specifies path to .adm tempate file to be parsed.")
        Console.WriteLine("                           '.adm' extension must be included.")
        Console.WriteLine("                           This is a required parameter.")
        Console.WriteLine(" ")
        Console.WriteLine("/Output:<filename>         Specifies path to text file to write output info")
        Console.WriteLine("                           If no output parameter, ")
        Console.WriteLine("                           text is written to the console.")
        Console.WriteLine(" ")
        Console.WriteLine("/DIFF:<filename>           Performs a diff between the admfile and the")
        Console.WriteLine("                           specified diff .adm filename filename.")
        Console.WriteLine("                           '.adm' extension must be included.")
        Console.WriteLine(" ")
        Console.WriteLine("/ALL                       Prints all parsed information for the policy to ")
        Console.WriteLine("                           the console or the output file")
        Console.WriteLine(" ")
        Console.WriteLine("/TITLE:<title text>         Adds the title text to output file.")
        Console.WriteLine("                           Title text must be inside double quotes.")

    End Sub 'PrintInstructions

End Module 'admmain

''' <summary>
''' Selects which test CheckForArg performs; OUTFILE and TITLE have no test of their own and count
''' as met.
''' </summary>
Friend Enum eArgs
    QUESTIONMARK = 0
    ADMFILE = 1
    OUTFILE = 2
    DIFF = 3
    DIFFEXT = 4
    ALL = 5
    TITLE = 6
    OTHER = 7
End Enum
