Option Explicit On

Imports ADMfile.parse.Policy


Public Class ParseFile

#Region "Constants"
    Private Const EOF As Integer = -1
    Private Const NOTINSTRING As Integer = 0 ' not found in string
    ' key words in .adm file
    Private Const CLASSKEY As String = "CLASS"  ' comes after [strings]
    Private Const STRINGSECTION As String = "[strings]"  ' Following text up to end of file contains strings for translating symbolic names to full names
    Private Const STRINGSECTIONINI As String = "strings"  ' Following text up to end of file contains strings for translating symbolic names to full names
    Private Const POLICYKEY As String = "POLICY"  ' followed by symbolic policy name, 
    Private Const SYMBOLIC As String = "!!"  ' symbolic name delimiter for both POLICY and STRINGS
    ' Explicit bug fix 2, adding definitions for END key
    Private Const ENDKEY As String = "END"
    Private Const SUPPORTEDONKEY As String = "SUPPORTED"  ' followed by full name
    Private Const EXPLAINKEY As String = "EXPLAIN"  ' 'followed by full name
    ''' <summary>
    ''' Policies with this symbolic name are skipped in both the listing and the diff.
    ''' </summary>
    Private Const GPONLY As String = "GPOnlyPolicy"  ' policy name not to check for equal

    ''' <summary>
    ''' An output name equal to this sends all output to the console, and no output file is created.
    ''' </summary>
    Private Const WRITETOCONSOLE As String = "/console"
    ' key words in ADMX file for path
    Private Const CATEGORYKEY As String = "CATEGORY"
    ' Explicit bug fix 1b, adding definitions for comments
    Private Const COMMENTSTART As String = ";"
    ' key words in ADMX file for registry values
    Private Const cszREGKEY As String = "KEYNAME"
    Private Const cszVALPREKEY As String = "VALUEPREFIX"
    Private Const cszVALNAMEKEY As String = "VALUENAME"
    ''' <summary>
    ''' Appended to a VALUEPREFIX value to show that numbered values follow.
    ''' </summary>
    Private Const cszNUMNAME As String = "{1,2,3,...}"
    ''' <summary>
    ''' True makes String.Compare ignore case when comparing full names.
    ''' </summary>
    Private Const bCaseInsensitive As Boolean = True

    ''' <summary>
    ''' Root of every node path, set again on each CLASS line.
    ''' </summary>
    Private Const ADMTEMP As String = "Administrative Templates"

    ' for renaming section in console
    Private Const cszRenameHdr As String = "Renamed policies for Files "

#End Region

#Region "Types"
    '<summary>
    'Keywords found in ADM files
    '</summary>
    Public Enum KeyWordType
        ''' <summary>
        ''' ParseRow returns the last of these that it matched on a line.
        ''' </summary>
        STRINGS
        POLICYSTART
        POLICYEND
        SUPPORTED
        HELPTEXT
        CLASSNAME
        NODESTART
        NODEEND
        REGKEY
        REGVALUE
        OTHER

    End Enum
#End Region

#Region "Member Variables"
    Dim szAdmFileName As String
    Dim szOutputFileName As String
    Dim bDiffFlag As Boolean = False
    Dim bAllFlag As Boolean = False

    ' for main .adm file
    Dim pReadFile As System.IO.FileStream
    Dim pReader As System.IO.StreamReader
    Dim pWriteFile As System.IO.FileStream
    Dim pWriter As System.IO.StreamWriter

    ' for seraching strings section of .adm file
    Private m_pADM1StrSearchFile As System.IO.FileStream
    Private m_pADM1StrSearcher As System.IO.StreamReader

    ' for diffing files
    Private m_pADMDiffFile As System.IO.FileStream
    Private m_pADMDiffReader As System.IO.StreamReader

    ' Diff file string searcher
    Private m_pADMDiffStrSearchFile As System.IO.FileStream
    Private m_pADMDiffStrSearcher As System.IO.StreamReader

    ' log file
    Dim pLogFile As System.IO.FileStream
    Dim pLogWriter As System.IO.StreamWriter

#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' bDiffFlagIn selects diff mode in ProcessFiles, and bAllParamIn adds the help text column.
    ''' The default constructor leaves both False.
    ''' </summary>
    Public Sub New(ByVal bDiffFlagIn As Boolean, ByVal bAllParamIn As Boolean)

        bDiffFlag = bDiffFlagIn
        bAllFlag = bAllParamIn

    End Sub

#End Region

#Region "Input File Operations"

    Public Function BuildOutputData(ByVal szADMFile As String, ByVal pPolicyData As PolicyInfo) As String

        BuildOutputData = ""

        ' Column order must match GetHeaderInfo. Help text is the seventh column and appears only
        ' with bAllFlag.
        If bAllFlag = False Then

            BuildOutputData = pPolicyData.GetClassName _
                + vbTab + pPolicyData.GetNode _
                + vbTab + pPolicyData.GetPolicyName _
                + vbTab + pPolicyData.GetPolicyFullName _
                + vbTab + pPolicyData.GetRegSetting _
                + vbTab + pPolicyData.GetSupportedOnKey
        Else ' include help text

            BuildOutputData = pPolicyData.GetClassName _
                + vbTab + pPolicyData.GetNode _
                + vbTab + pPolicyData.GetPolicyName _
                + vbTab + pPolicyData.GetPolicyFullName _
                + vbTab + pPolicyData.GetRegSetting _
                + vbTab + pPolicyData.GetSupportedOnKey _
                + vbTab + pPolicyData.GetExplainText

        End If ' bAllFlag = false

    End Function ' BuildOutputData


    '  ========================================================================
    'Open the ADM file
    ' =======================================================================
    Public Function OpenADMFile(ByVal szADMFileName As String, ByRef pReadFile As System.IO.FileStream, ByRef pReader As System.IO.StreamReader) As Boolean


        ' The file is opened twice: once through the caller's references for the line-by-line
        ' parse, and once for string lookups, so lookups do not move the parse position. Both
        ' opens are read-only, and the default sharing lets the two readers coexist.
        Try
            pReadFile = New System.IO.FileStream(szADMFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            m_pADM1StrSearchFile = New System.IO.FileStream(szADMFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Catch
            Console.WriteLine("Can't find ADM file " + szADMFileName)
            Return False
        End Try

        ' open supporting file streams
        pReader = New System.IO.StreamReader(pReadFile)
        m_pADM1StrSearcher = New System.IO.StreamReader(m_pADM1StrSearchFile)


        Return True

    End Function ' OpenADMFile

    ' =======================================================================
    'Open the ADM diff file
    ' =======================================================================
    Public Function OpenADMDiffFile(ByVal szADMFileIn As String) As Boolean


        Try
            ' As with the main file, a second read-only stream keeps lookups separate from the
            ' sequential reader.
            m_pADMDiffFile = New System.IO.FileStream(szADMFileIn, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            m_pADMDiffStrSearchFile = New System.IO.FileStream(szADMFileIn, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Catch
            Console.WriteLine("Can't open the diff .adm file " + szADMFileIn)
            Return False
        End Try


        m_pADMDiffReader = New System.IO.StreamReader(m_pADMDiffFile)
        m_pADMDiffStrSearcher = New System.IO.StreamReader(m_pADMDiffStrSearchFile)

        Return True

    End Function ' OpenADMDiffFile


    ' =======================================================================
    'Open the output file
    ' =======================================================================
    Public Function CreateTextOutputFile(ByVal szOutputFileName As String) As Boolean

        Try
            ' FileMode.Create replaces any existing file of that name.
            pWriteFile = New System.IO.FileStream(szOutputFileName, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
        Catch
            Console.WriteLine("Can't open output file " + szOutputFileName)
            Return False
        End Try

        ' Output is written as UTF-16 through Encoding.Unicode.
        pWriter = New System.IO.StreamWriter(pWriteFile, System.Text.Encoding.Unicode)

        Return True

    End Function ' CreateOutputFile


    Public Function OpenLogFile() As Boolean

        Try
            ' The log always goes to admX.log in the current directory and is recreated on each
            ' run.
            pLogFile = New System.IO.FileStream("admX.log", System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
        Catch ex As System.IO.FileNotFoundException
            Console.WriteLine("Can't open log file admX.log")
            Return False
        End Try

        pLogWriter = New System.IO.StreamWriter(pLogFile, System.Text.Encoding.Unicode)
        pLogWriter.WriteLine("Started tool")
        Return True

    End Function

#End Region

#Region "Parse Methods"

    ' ========================================================================
    ' main process ADM file entry point.  Opens input file, create writer and log file.
    ' Reads the individual policies and writes to ASCII output file
    ' szADMTempIn - policies in usual order
    ' szOutputTempIn - output file name or /console
    ' szADMDiffIn - diff file name
    ' ' =======================================================================
    Public Sub ProcessFiles(ByVal szADMTempIn As String, ByVal szOutputTempIn As String, ByVal szADMDiffIn As String, ByVal szTitle As String)
        szOutputFileName = szOutputTempIn

        ' The log is opened first because the error paths below write to it.
        OpenLogFile()

        ' try making output file if not writing to console
        If szOutputTempIn <> WRITETOCONSOLE Then
            If Not CreateTextOutputFile(szOutputFileName) Then
                pLogWriter.WriteLine("error - cannot create output file")
                pLogWriter.Close()
                Return
            End If
        End If

        ' output a header
        If szOutputFileName = WRITETOCONSOLE Then
            Console.WriteLine(szTitle)
        Else
            pWriter.WriteLine(szTitle)
        End If

        'Now Read the .adm file(s)
        If (Not bDiffFlag) Then
            ParseADMFile(szADMTempIn, szOutputFileName)
        Else
            ' Diff mode runs both directions, then reports policies whose full names differ. The
            ' plain listing is not written in this mode.
            DiffADMFile(szADMTempIn, szADMDiffIn)
            DiffADMFile(szADMDiffIn, szADMTempIn)
            CheckPolRename(szADMTempIn, szADMDiffIn)
        End If

        ' Only a created output file is flushed and closed, since console output needs neither.
        If szOutputTempIn <> WRITETOCONSOLE Then
            pWriter.Flush()
            pWriter.Close()
            pWriteFile.Close()
        End If

        pLogWriter.Flush()
        pLogFile.Flush()
        pLogFile.Close()


    End Sub


    ' =======================================================================
    ' Gets one row of the .adm file, extracts and outputs data
    ' Moves on until end of file or start of strings section.
    ' =======================================================================
    Public Sub ParseADMFile(ByVal szADMTemp As String, ByVal szOutputTemp As String)
        Dim eGetData As KeyWordType
        Dim szText As String = ""
        Dim pPolicyData As New PolicyInfo

        szAdmFileName = szADMTemp

        If Not (OpenADMFile(szAdmFileName, pReadFile, pReader)) Then
            Return
        End If

        If szOutputFileName = WRITETOCONSOLE Then
            Console.WriteLine(GetHeaderInfo())
        Else
            pWriter.WriteLine(GetHeaderInfo())
        End If

        Do While pReader.Peek <> EOF ' not end of file

            ' read one row
            szText = pReader.ReadLine
            ParseRow(szText, pPolicyData, eGetData)
            ' The record is written and cleared only at END POLICY. One PolicyInfo is reused, so
            ' class and path carry into the next policy.
            If eGetData = KeyWordType.POLICYEND Then


                ' skip policy GPOnlyPolicy
                If pPolicyData.GetPolicyName <> GPONLY Then

                    ' write the result to file or console
                    If szOutputFileName = WRITETOCONSOLE Then
                        Console.WriteLine(BuildOutputData(szAdmFileName, pPolicyData))
                    Else
                        pWriter.WriteLine(BuildOutputData(szAdmFileName, pPolicyData))
                    End If
                End If ' skip GPOnly Policy
                pPolicyData.ClearPolicyInfo()

            End If ' policy end stuff

            ' on start of string section quit
            If eGetData = KeyWordType.STRINGS Then
                ' The strings section holds no policies, only the names that TranslateData looks
                ' up.
                Exit Do
            End If  ' STRINGS stop loop

        Loop
        pReadFile.Close()


    End Sub ' ParseADMFile

    ' ========================================================================
    ' outputs patterns in first .adm file and not in second
    ' parameters are file names
    ' ' =======================================================================
    Public Sub DiffADMFile(ByVal szADMTemp As String, ByVal szADMDiffTemp As String)
        Dim eGetData As KeyWordType
        Dim szText As String = ""
        Dim pPolicyData As New PolicyInfo

        szAdmFileName = szADMTemp


        ' open the .adm file
        If Not (OpenADMFile(szAdmFileName, pReadFile, pReader)) Then
            Return
        End If

        ' open searchable version of the diff .adm file
        If (Not OpenADMDiffFile(szADMDiffTemp)) Then
            pLogWriter.WriteLine("error - cannot find adm diff file")
            Return
        End If

        ' output a header
        If szOutputFileName = WRITETOCONSOLE Then

            Console.WriteLine("")
            Console.WriteLine("Policies in file " + szADMTemp + " not in file " + szADMDiffTemp)
            Console.WriteLine(GetHeaderInfo())
        Else
            pWriter.WriteLine("")
            pWriter.WriteLine("Policies in file " + szADMTemp + " not in file " + szADMDiffTemp)
            pWriter.WriteLine(GetHeaderInfo())
        End If

        Do While pReader.Peek <> EOF ' not end of file
            szText = pReader.ReadLine
            ParseRow(szText, pPolicyData, eGetData)
            ' on end of policy section analyze the data, quit if reach the string section
            If eGetData = KeyWordType.POLICYEND Then
                ' Each policy of the first file is searched by symbolic name in the second, and
                ' only those not found are written.
                If pPolicyData.GetPolicyName <> GPONLY Then
                    ' find patterns that are missing in the the other .adm file
                    ' and write the result to file or console
                    If (Not FindPolicyName(pPolicyData, szADMDiffTemp)) Then
                        If szOutputFileName = WRITETOCONSOLE Then
                            Console.WriteLine(BuildOutputData(szAdmFileName, pPolicyData))
                        Else
                            pWriter.WriteLine(BuildOutputData(szAdmFileName, pPolicyData))
                        End If

                    End If ' skip specified policy name
                End If ' skip GPOnly Policy
                pPolicyData.ClearPolicyInfo()
            Else

                If eGetData = KeyWordType.STRINGS Then ' on start of string section quit
                    Exit Do
                End If  ' string stuff

            End If  ' end of policy section stuff
        Loop
        pReadFile.Close()


    End Sub ' DiffADMFile

    ' ========================================================================
    ' flags any differences in symbolic names
    ' parameters are file names
    ' ' =======================================================================
    Public Sub CheckPolRename(ByVal szADMTemp As String, ByVal szADMDiffTemp As String)
        Dim iSymbolicStart As Integer
        Dim szText As String = ""
        Dim pPolicyData As New PolicyInfo

        szAdmFileName = szADMTemp


        ' open the .adm file
        If Not (OpenADMFile(szAdmFileName, pReadFile, pReader)) Then
            pLogWriter.WriteLine("error - cannot find adm file")
            Return
        End If

        ' open searchable version of the diff .adm file
        If (Not OpenADMDiffFile(szADMDiffTemp)) Then
            pLogWriter.WriteLine("error - cannot find adm diff file")
            Return
        End If

        ' output a header
        If szOutputFileName = WRITETOCONSOLE Then
            Console.WriteLine("")
            Console.WriteLine(cszRenameHdr + vbTab + szADMTemp + vbTab + szADMDiffTemp)
        Else
            pWriter.WriteLine("")
            pWriter.WriteLine(cszRenameHdr + vbTab + szADMTemp + vbTab + szADMDiffTemp)
        End If

        ' -------------------------------------------------------
        'Read from file until reach [strings] section
        ' -------------------------------------------------------
        Do While pReader.Peek <> EOF ' not end of file

            szText = pReader.ReadLine

            ' get the symbolic name and check if it has a different symbolic name
            If InStr(1, szText, STRINGSECTION) Then
                ' reached [strings] exit loop
                Exit Do
            Else
                ' advance to policy symbolic name
                iSymbolicStart = InStr(1, szText, POLICYKEY)

                ' Only POLICY lines without END are checked, so END POLICY lines are skipped.
                If (iSymbolicStart <> NOTINSTRING And InStr(1, szText, ENDKEY) = NOTINSTRING) Then
                    ' have policy key and not end key
                    ' !! Fixed bug # 3.  Remove POLICY key before trimming string.
                    szText = szText.Remove(iSymbolicStart - 1, POLICYKEY.Length)
                    szText = szText.Trim()

                    If (InStr(1, szText, SYMBOLIC)) Then
                        ' Only the first "!!" is removed, and the remainder is the symbolic name
                        ' looked up in both files.
                        iSymbolicStart = InStr(1, szText, SYMBOLIC)
                        ' get to symbolic-name start
                        szText = szText.Remove(iSymbolicStart - 1, SYMBOLIC.Length)
                        ' remove delimeter

                        ' get the different symbolic names
                        If (String.Compare(StrFromADM(szAdmFileName, szText), StrFromDiff(szADMDiffTemp, szText), bCaseInsensitive) <> 0) Then
                            ' write out pattern names that are before and after
                            If szOutputFileName = WRITETOCONSOLE Then
                                ' Full names are compared ignoring case. Only differing pairs are
                                ' written, as tab, the first file's name, tab, the second file's
                                ' name.
                                Console.WriteLine(vbTab + StrFromADM(szAdmFileName, szText) + vbTab + StrFromDiff(szADMDiffTemp, szText))
                            Else
                                pWriter.WriteLine(vbTab + StrFromADM(szAdmFileName, szText) + vbTab + StrFromDiff(szADMDiffTemp, szText))
                            End If

                        End If ' different symbolic names
                    End If 'policy symbolic name found
                End If 'end of policy
            End If 'string start


        Loop ' line by line
        pReadFile.Close()


    End Sub ' CheckPolRename


    '  ========================================================================
    'For the given pattern name, see if it is in the other .adm file
    ' =======================================================================
    Private Function FindPolicyName(ByVal pPolicyData As PolicyInfo, ByVal szFileName As String) As Boolean
        Dim szText As String
        Dim szPolicyString As String
        Dim iStringsStart As Integer

        FindPolicyName = False ' fail

        ' An empty name counts as not found, without opening the file.
        If (pPolicyData.GetPolicyName = "" Or pPolicyData.GetPolicyName = Nothing) Then
            Exit Function
        End If

        ' Reopening puts the search stream at the top, so each policy is searched against the
        ' whole policy part of the diff file.
        OpenADMDiffFile(szFileName)


        Do While m_pADMDiffStrSearcher.Peek <> EOF ' not end of file

            szText = m_pADMDiffStrSearcher.ReadLine
            iStringsStart = InStr(1, szText, STRINGSECTION)
            ' See if got to strings section, then give up if yes
            If iStringsStart Then ' reached [strings] section, so give up
                Exit Do
            End If

            ' The test ignores case: a POLICY line matches when the name after the keyword,
            ' without its "!!", equals the name.
            szPolicyString = UCase(szText)
            ' see if matching pattern name
            If (InStr(1, szPolicyString, POLICYKEY) <> NOTINSTRING And String.Compare(ExtractData(szPolicyString, POLICYKEY).Replace(SYMBOLIC, ""), pPolicyData.GetPolicyName, bCaseInsensitive) = 0) Then
                ' found matching policy, stop searching
                FindPolicyName = True
                Exit Do
            End If

        Loop

        m_pADMDiffStrSearchFile.Flush()
        m_pADMDiffStrSearchFile.Close()
        m_pADMDiffFile.Close()

    End Function ' FindPolicyName

    ' =======================================================================
    'Given the main .adm file, extract data from one row
    ' =======================================================================
    Public Sub ParseRow(ByVal szText As String, ByVal pPolicyData As PolicyInfo, ByRef eReturnValue As KeyWordType)

        Dim szTemp As String
        Dim iStart As Integer
        Dim iCmtStart As Integer


        ' Each keyword test below runs on its own and overwrites this result. When a line holds
        ' several keywords, the last matching test decides the type, so SUPPORTED wins over all
        ' others. Callers act only on POLICYEND and STRINGS.
        eReturnValue = KeyWordType.OTHER

        ' get Class name
        iStart = InStr(1, szText, CLASSKEY)
        If (iStart <> NOTINSTRING) Then
            szTemp = ExtractData(szText, CLASSKEY)
            szTemp = TranslateData(szTemp)
            pPolicyData.SetClassName(szTemp)
            eReturnValue = KeyWordType.CLASSNAME

            ' now that have the class name, add the default node
            pPolicyData.SetNode(ADMTEMP)

        End If

        ' Get the category name, but not if END CATEGORY
        iStart = InStr(1, szText, CATEGORYKEY)
        ' A line holding both CATEGORY and END closes a category instead, so the END test keeps
        ' END CATEGORY from adding a node.
        If (iStart <> NOTINSTRING And InStr(1, szText, ENDKEY) = NOTINSTRING) Then

            szTemp = ExtractData(szText, CATEGORYKEY)
            szTemp = TranslateData(szTemp)
            pPolicyData.AddNode(szTemp)
            eReturnValue = KeyWordType.NODESTART
        End If

        ' Get closing of category name
        If (InStr(1, szText, CATEGORYKEY) <> NOTINSTRING And InStr(1, szText, ENDKEY) <> NOTINSTRING) Then

            ' False means no category was open. The path is left as it is and only a log line is
            ' written.
            If (pPolicyData.DeleteNode() = False) Then
                pLogWriter.WriteLine("have unbalanced node " + pPolicyData.GetNode())
            End If
            eReturnValue = KeyWordType.NODEEND
        End If

        ' Get the policy Explain text name
        iStart = InStr(1, szText, EXPLAINKEY)
        If (iStart <> NOTINSTRING) Then
            szTemp = ExtractData(szText, EXPLAINKEY)
            szTemp = TranslateData(szTemp)
            pPolicyData.SetExplainText(szTemp)
            eReturnValue = KeyWordType.HELPTEXT
        End If

        ' Get the policy name, but not if END POLICY
        iStart = InStr(1, szText, POLICYKEY)
        If (iStart <> NOTINSTRING And InStr(1, szText, ENDKEY) = NOTINSTRING) Then

            ' look for any text before Policy key, if before a comment, report could be confused
            iCmtStart = InStr(1, szText, COMMENTSTART)
            If (iCmtStart <> NOTINSTRING) Then
                ' A policy behind a ";" is only logged, and it is still recorded below like any
                ' other.
                If iCmtStart < iStart Then
                    pLogWriter.WriteLine(szText + " policy is commented out")
                End If
            End If

            szTemp = ExtractData(szText, POLICYKEY)

            ' need to get the symbolic names for second file reads
            iStart = InStr(1, szTemp, SYMBOLIC)
            If (iStart) Then
                pPolicyData.SetPolicyName(szTemp.Remove(iStart - 1, SYMBOLIC.Length))
            Else
                pPolicyData.SetPolicyName(szTemp)
            End If

            szTemp = TranslateData(szTemp)
            pPolicyData.SetPolicyFullName(szTemp)

            eReturnValue = KeyWordType.POLICYSTART

        End If ' end of policy name

        ' Get the end of the policy name, but not if start of policy
        If (InStr(1, szText, POLICYKEY) <> NOTINSTRING And InStr(1, szText, ENDKEY) <> NOTINSTRING) Then

            ' prefix, suffix and textbox parts could have no values
            ' if so, need to add name for that part before the system will add it on
            ' human readable files, if that part is blank, leaves it blank
            If ((pPolicyData.GetRegSetting() = "" Or pPolicyData.GetRegSetting() = Nothing)) Then
                pPolicyData.AddRegSetting("")
            End If

            eReturnValue = KeyWordType.POLICYEND
        End If


        ' Get the registry key
        iStart = InStr(1, szText, cszREGKEY)
        If (iStart <> NOTINSTRING) Then
            szTemp = ExtractData(szText, cszREGKEY)
            szTemp = TranslateData(szTemp)
            pPolicyData.SetRegKey(szTemp)
            eReturnValue = KeyWordType.REGKEY
        End If

        ' Get the registry value, for checkboxes
        iStart = InStr(1, szText, cszVALNAMEKEY)
        If (iStart <> NOTINSTRING) Then
            szTemp = ExtractData(szText, cszVALNAMEKEY)
            szTemp = TranslateData(szTemp)
            pPolicyData.AddRegSetting(szTemp)
            eReturnValue = KeyWordType.REGVALUE
        End If
        ' Get the registry key value prefix for dropdowns
        iStart = InStr(1, szText, cszVALPREKEY)
        If (iStart <> NOTINSTRING) Then
            szTemp = ExtractData(szText, cszVALPREKEY)
            szTemp = TranslateData(szTemp)
            ' Numbered values are shown as the prefix followed by "{1,2,3,...}", so prefix "Item"
            ' gives key, "!" and "Item{1,2,3,...}".
            pPolicyData.AddRegSetting(szTemp + cszNUMNAME)
            eReturnValue = KeyWordType.REGVALUE
        End If


        ' On reaching STRINGS section, just exit
        iStart = InStr(1, szText, STRINGSECTION)
        If (iStart) Then
            eReturnValue = KeyWordType.STRINGS
        End If


        'On reaching, Supported On Key, extract data and translate
        iStart = InStr(1, szText, SUPPORTEDONKEY)
        If (iStart) Then
            szTemp = ExtractData(szText, SUPPORTEDONKEY)
            szTemp = TranslateData(szTemp)
            pPolicyData.SetSupportedOnKey(szTemp)
            eReturnValue = KeyWordType.SUPPORTED
        End If


    End Sub ' ParseRow

    ' =======================================================================
    ' Given the current row of the .adm, extract delimited data after the keyword symbol
    ' =======================================================================
    Public Function ExtractData(ByVal szText As String, ByVal szKeyword As String) As String

        Dim iLoc As Integer
        Dim iCmtStart As Integer
        Dim iQuote As Integer

        ' Removes the first occurrence of the keyword, cuts everything from the first ";", cuts at
        ' the last quote, then drops all quotes and trims. For example, CATEGORY "Card Reader" ; x
        ' gives "Card Reader". Returns "" when the keyword is absent.
        iLoc = InStr(1, szText, szKeyword)
        If (iLoc) Then
            szText = szText.Remove(iLoc - 1, szKeyword.Length)


            '  Added code to take out commented portion - Bug fix 1
            iCmtStart = InStr(1, szText, COMMENTSTART)
            If (iCmtStart) Then
                szText = szText.Substring(0, iCmtStart - 1)
            End If

            ' to take care of Fortezza useradd.adm file example
            'CATEGORY "Card Reader"; notice comment between quotes.  
            ' Only occurs with adm files before the ADMX files 
            ' This code is included to allow matching with older adm files
            ' Use the last quote as the end of the quoted string

            iQuote = szText.LastIndexOf(Chr(34))
            ' A last quote at index 0 has nothing before it to keep, so the text is left for the
            ' quote removal below.
            If (iQuote > 0) Then
                szText = szText.Substring(0, iQuote)
            End If

            ' eliminate quote marks
            szText = szText.Replace(Chr(34), "")
            szText = szText.Trim()

            ExtractData = szText
            Exit Function

        End If


        ExtractData = ""

    End Function ' ExtractData

    ' =======================================================================
    ' Given the current row of the .adm, convert symbolic names to full names
    ' =======================================================================
    Public Function TranslateData(ByVal szTextIn As String) As String


        Dim iLoc As Integer

        ' trim the leading blanks
        szTextIn = szTextIn.Trim()

        ' Text without "!!" comes back trimmed but untranslated. With "!!", the first one is
        ' removed and the rest is looked up, so "!!PolName" is searched as "PolName".
        iLoc = InStr(1, szTextIn, SYMBOLIC)
        If (iLoc) Then
            ' get to symbolic-name start
            szTextIn = szTextIn.Remove(iLoc - 1, SYMBOLIC.Length)

            ' got symbolic name, so translate it
            szTextIn = StrFromADM(szAdmFileName, szTextIn)

        End If

        TranslateData = szTextIn

    End Function ' TranslateData

#End Region

#Region "String Operations"

    ' =======================================================================
    ' Given the .adm file name and the symbolic name, return the string
    ' =======================================================================
    Private Function StrFromADM(ByVal szADMFileName As String, ByVal SymbolicString As String) As String


        Dim bFound As Boolean = False
        Dim szTemp As String
        Dim pLookupFile As System.IO.FileStream = Nothing
        Dim pLookupReader As System.IO.StreamReader = Nothing

        If (SymbolicString = "" Or SymbolicString = Nothing) Then
            StrFromADM = ""
            Exit Function
        End If

        ' Explicit bug fix 5, 
        ' Need to start at beginning of file to search for strings
        ' moved Open statements from main loop for each policy end
        OpenADMFile(szADMFileName, pLookupFile, pLookupReader)

        ' Every lookup scans a freshly opened file from the top, and the whole file is searched,
        ' not just the strings section. Both streams are closed again at the end of the call.
        Do While m_pADM1StrSearcher.Peek <> EOF ' not end of file

            szTemp = m_pADM1StrSearcher.ReadLine
            ' string operations have to be done
            ' strings cannot be modified
            Dim szLowerTemp As String
            Dim iEqualLoc As Integer
            szLowerTemp = LCase(szTemp)
            iEqualLoc = InStr(1, szTemp, "=")

            ' look for the policy string.  
            ' requires start of string to match with a space or = after it 
            ' to avoid problems with symbolic names that differ after name
            If (szLowerTemp.StartsWith(LCase(SymbolicString) + " ") And (iEqualLoc <> NOTINSTRING)) _
                   Or (szLowerTemp.StartsWith(LCase(SymbolicString) + "=")) _
               Then
                ' InStr gives a 1-based position, so removing that many characters drops
                ' everything through the "=". For example, PolName = "Turn off X" leaves " "Turn
                ' off X"", and quote removal then gives " Turn off X" with its leading space.
                szTemp = szTemp.Remove(0, iEqualLoc)
                ' In Visual Basic "\n" is the two-character text backslash n, not a line break,
                ' and each such pair becomes a space.
                szTemp = szTemp.Replace("\n", " ")
                ' take out remaining quote characters
                szTemp = szTemp.Replace(Chr(34), "")
                bFound = True
                Exit Do

            End If

        Loop

        If Not bFound Then
            Console.WriteLine("didn't find string  " + SymbolicString)
            pLogWriter.WriteLine("didn't find string  " + SymbolicString)
            szTemp = ""
        End If

        m_pADM1StrSearchFile.Flush()
        m_pADM1StrSearchFile.Close()
        pLookupFile.Close()

        StrFromADM = szTemp

    End Function ' StrFromADM

    '  ========================================================================
    ' ' get string from Diff file name
    ' =======================================================================
    Private Function StrFromDiff(ByVal szDiffName As String, ByVal SymbolicString As String) As String


        Dim bFound As Boolean = False
        Dim szTemp As String

        If (SymbolicString = "" Or SymbolicString = Nothing) Then
            StrFromDiff = ""
            Exit Function
        End If

        ' Uses the same matching rules as StrFromADM, but against the second file's streams, which
        ' this reopens from the start on every call.
        OpenADMDiffFile(szDiffName)

        Do While m_pADMDiffStrSearcher.Peek <> EOF ' not end of file

            szTemp = m_pADMDiffStrSearcher.ReadLine
            ' string operations have to be done
            ' strings cannot be modified
            Dim szLowerTemp As String
            Dim iEqualLoc As Integer
            szLowerTemp = LCase(szTemp)
            iEqualLoc = InStr(1, szTemp, "=")

            ' look for the policy string.  
            ' requires start of string to match with a space or = after it 
            ' to avoid problems with symbolic names that differ after name
            If (szLowerTemp.StartsWith(LCase(SymbolicString) + " ") And (iEqualLoc <> NOTINSTRING)) _
                    Or (szLowerTemp.StartsWith(LCase(SymbolicString) + "=")) _
                Then

                szTemp = szTemp.Remove(0, iEqualLoc)
                szTemp = szTemp.Replace("\n", " ")
                ' take out remaining quote characters
                szTemp = szTemp.Replace(Chr(34), "")
                bFound = True
                Exit Do


            End If

        Loop

        If Not bFound Then
            Console.WriteLine("didn't find string  " + SymbolicString)
            pLogWriter.WriteLine("didn't find string  " + SymbolicString)
            szTemp = ""
        End If

        m_pADMDiffStrSearchFile.Flush()
        m_pADMDiffStrSearchFile.Close()
        m_pADMDiffFile.Close()

        StrFromDiff = szTemp

    End Function ' StrFromDiff

#End Region

#Region "Access Methods"

    Public Function GetHeaderInfo() As String

        Dim szClass As String = "Computer/User Node"
        Dim szHelpTxt As String
        Dim szPath As String
        Dim szPolName As String = "Symbolic Policy Name"
        Dim szPolFullName As String
        Dim szSupported As String

        szPolFullName = "Full Policy Name"
        szSupported = "Supported on"
        szHelpTxt = "Help/Explain Text"
        szPath = "Policy Path"

        ' construct the header for the policy technology
        If bAllFlag = False Then
            GetHeaderInfo = szClass _
                + vbTab + szPath _
                + vbTab + szPolName _
                + vbTab + szPolFullName _
                + vbTab + "Registry Settings" _
                + vbTab + szSupported
        Else
            GetHeaderInfo = szClass _
            + vbTab + szPath _
            + vbTab + szPolName _
            + vbTab + szPolFullName _
            + vbTab + "Registry Settings" _
            + vbTab + szSupported _
            + vbTab + szHelpTxt
        End If
    End Function ' GetHeaderInfo


#End Region

End Class
