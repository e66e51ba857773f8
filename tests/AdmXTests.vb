' Each job is run as a user runs it: the built admX.dll started with dotnet, in a temp folder
' holding the .adm files that the test writes.
Public Class AdmXTests
    Implements IDisposable

    ''' <summary>
    ''' Tab-separated column titles printed above the rows; the row constants and the /all and /diff
    ''' expectations below all extend this shape.
    ''' </summary>
    Private Const cszHeader As String = "Computer/User Node" + vbTab + "Policy Path" + vbTab + "Symbolic Policy Name" + vbTab + "Full Policy Name" + vbTab + "Registry Settings" + vbTab + "Supported on"

    ''' <summary>
    ''' Machine and user policies under nested categories, with !! names resolved through the
    ''' [strings] section; GPOnlyPolicy has no [strings] entry and no SUPPORTED or EXPLAIN line.
    ''' </summary>
    Private Const cszFileA As String =
        "CLASS MACHINE" + vbLf +
        "CATEGORY !!Sys" + vbLf +
        " CATEGORY ""Logon""" + vbLf +
        "  KEYNAME ""Software\Policies\A""" + vbLf +
        "  POLICY !!PolOne" + vbLf +
        "   SUPPORTED !!SUP" + vbLf +
        "   EXPLAIN !!PolOne_Help" + vbLf +
        "   VALUENAME ""One""" + vbLf +
        "  END POLICY" + vbLf +
        "  POLICY !!GPOnlyPolicy" + vbLf +
        "   VALUENAME ""X""" + vbLf +
        "  END POLICY" + vbLf +
        " END CATEGORY" + vbLf +
        "END CATEGORY" + vbLf +
        "CLASS USER" + vbLf +
        "CATEGORY !!Sys" + vbLf +
        " KEYNAME ""Software\B""" + vbLf +
        " POLICY !!PolTwo" + vbLf +
        "  VALUEPREFIX ""Item""" + vbLf +
        " END POLICY" + vbLf +
        "END CATEGORY" + vbLf +
        "[strings]" + vbLf +
        "Sys=""System""" + vbLf +
        "PolOne=""Turn off one""" + vbLf +
        "PolOne_Help=""Help for one""" + vbLf +
        "SUP=""At least XP""" + vbLf +
        "PolTwo=""Two thing""" + vbLf

    ''' <summary>
    ''' Shares PolOne with cszFileA under new display text, lacks PolTwo and adds PolThree, so a
    ''' diff between the two has missing policies on both sides and a rename.
    ''' </summary>
    Private Const cszFileB As String =
        "CLASS MACHINE" + vbLf +
        "CATEGORY !!Sys" + vbLf +
        " KEYNAME ""Software\Policies\A""" + vbLf +
        " POLICY !!PolOne" + vbLf +
        "  VALUENAME ""One""" + vbLf +
        " END POLICY" + vbLf +
        " POLICY !!PolThree" + vbLf +
        "  VALUENAME ""Three""" + vbLf +
        " END POLICY" + vbLf +
        "END CATEGORY" + vbLf +
        "[strings]" + vbLf +
        "Sys=""System""" + vbLf +
        "PolOne=""Turn off one renamed""" + vbLf +
        "PolThree=""Three thing""" + vbLf

    ''' <summary>
    ''' The policy path joins "Administrative Templates" with the display names of both enclosing
    ''' categories, MACHINE maps the key to HKLM, and the value name follows "!".
    ''' </summary>
    Private Const cszRowOne As String = "MACHINE" + vbTab + "Administrative Templates\System\Logon" + vbTab + "PolOne" + vbTab + "Turn off one" + vbTab + "HKLM\Software\Policies\A!One" + vbTab + "At least XP"
    ''' <summary>
    ''' USER maps to HKCU, the VALUEPREFIX becomes "Item{1,2,3,...}", and with no SUPPORTED line the
    ''' last column is empty, leaving a trailing tab.
    ''' </summary>
    Private Const cszRowTwo As String = "USER" + vbTab + "Administrative Templates\System" + vbTab + "PolTwo" + vbTab + "Two thing" + vbTab + "HKCU\Software\B!Item{1,2,3,...}" + vbTab

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder, its own .adm
    ''' files and its own admX.log.
    ''' </summary>
    Private ReadOnly m_szDir As String = Directory.CreateTempSubdirectory("admX").FullName

    Public Sub New()
        File.WriteAllText(Path.Combine(m_szDir, "a.adm"), cszFileA)
        File.WriteAllText(Path.Combine(m_szDir, "b.adm"), cszFileB)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the output and log files the runs created.
        Directory.Delete(m_szDir, True)
    End Sub

    ' ========================================================================
    ' Runs admX with the raw command line text and returns the console lines, without the
    ' "didn't find string" messages.
    ' =======================================================================
    Private Function RunAdmX(ByVal szArgs As String) As String()
        ' The dll path is quoted so a base directory with spaces stays one argument, while szArgs
        ' is passed as is and splits on its own spaces.
        Dim pInfo As New ProcessStartInfo("dotnet", """" + Path.Combine(AppContext.BaseDirectory, "admX.dll") + """ " + szArgs)
        ' Relative names such as a.adm and o.txt, and the log file, resolve inside the temp
        ' folder.
        pInfo.WorkingDirectory = m_szDir
        pInfo.RedirectStandardOutput = True
        Using pProcess As Process = Process.Start(pInfo)
            ' Reading to the end before waiting keeps a child that fills the pipe buffer from
            ' blocking while the test waits for it to exit.
            Dim szOut As String = pProcess.StandardOutput.ReadToEnd()
            pProcess.WaitForExit()
            ' Splitting on NewLine leaves a final "" after the last line break, which is why
            ' console expectations end with "".
            Return szOut.Split(Environment.NewLine).Where(Function(s) Not s.StartsWith("didn't find string")).ToArray()
        End Using
    End Function

    Private Function ReadUnicode(ByVal szName As String) As String()
        ' The tool's output and log files are read as UTF-16; ReadAllLines drops the final empty
        ' line, so these arrays have no trailing "".
        Return File.ReadAllLines(Path.Combine(m_szDir, szName), Encoding.Unicode)
    End Function

#Region "Jobs"

    <Fact>
    Public Sub NoArgumentOrQuestionMarkPrintsUsage()
        ' Contains is used because other lines surround the syntax line.
        Assert.Contains("Syntax:  admX <admfilename> [/Output:<filename>] [/DIFF:<filename>] [/All] [/TITLE:<title text>]", RunAdmX(""))
        Assert.Contains("Syntax:  admX <admfilename> [/Output:<filename>] [/DIFF:<filename>] [/All] [/TITLE:<title text>]", RunAdmX("?"))
    End Sub

    <Fact>
    Public Sub ListsEachPolicyOnTheConsole()
        ' GPOnlyPolicy is left out; nested categories, USER and VALUEPREFIX shape the rows.
        Assert.Equal({"", cszHeader, cszRowOne, cszRowTwo, ""}, RunAdmX("a.adm"))
    End Sub

    <Fact>
    Public Sub AllAddsTheHelpText()
        ' A policy with no EXPLAIN still gets the extra column, empty, so the second row ends in
        ' two tabs.
        Assert.Equal({"", cszHeader + vbTab + "Help/Explain Text", cszRowOne + vbTab + "Help for one", cszRowTwo + vbTab, ""}, RunAdmX("a.adm /all"))
    End Sub

    <Fact>
    Public Sub OutputWritesTheTitleAndRowsToAUnicodeFile()
        ' Unquoted, the title arrives as two arguments, "/title:My" and "title"; the expected
        ' first line shows they are joined back with a space.
        RunAdmX("a.adm /output:o.txt /title:My title")
        ' Unlike the console listing, the file starts with the title rather than a blank line.
        Assert.Equal({"My title", cszHeader, cszRowOne, cszRowTwo}, ReadUnicode("o.txt"))
    End Sub

    <Fact>
    Public Sub DiffListsMissingAndRenamedPolicies()
        ' Renames are paired by symbolic name: PolOne shows its old and new display text, and
        ' PolTwo, absent from b.adm, appears with an empty second name.
        Assert.Equal({"", "",
                      "Policies in file a.adm not in file b.adm", cszHeader, cszRowTwo, "",
                      "Policies in file b.adm not in file a.adm", cszHeader,
                      "MACHINE" + vbTab + "Administrative Templates\System" + vbTab + "PolThree" + vbTab + "Three thing" + vbTab + "HKLM\Software\Policies\A!Three" + vbTab, "",
                      "Renamed policies for Files " + vbTab + "a.adm" + vbTab + "b.adm",
                      vbTab + "Turn off one" + vbTab + "Turn off one renamed",
                      vbTab + "Two thing" + vbTab, ""}, RunAdmX("a.adm /diff:b.adm"))
        ' A name that is only part of a policy name in the other file is still missing.
        File.WriteAllText(Path.Combine(m_szDir, "c.adm"), "CLASS MACHINE" + vbLf + "KEYNAME ""K""" + vbLf + "POLICY !!PolOn" + vbLf + "END POLICY" + vbLf)
        ' PolOn has no category and no [strings] entry, so the path is just the root and the full
        ' name is empty; a KEYNAME with no value name gives the key without "!".
        Assert.Contains("MACHINE" + vbTab + "Administrative Templates" + vbTab + "PolOn" + vbTab + vbTab + "HKLM\K" + vbTab, RunAdmX("c.adm /diff:a.adm"))
    End Sub

    <Fact>
    Public Sub ArgumentErrorsAreReportedInOrder()
        ' Each command line also holds later faults, so each check shows which error is reported
        ' first: input extension, then diff extension, then unknown switch.
        Assert.Equal("invalid input file name - must have .adm ext", RunAdmX("a.txt /diff:b.txt /bogus")(0))
        Assert.Equal("invalid diff file name - must have .adm ext", RunAdmX("a.adm /diff:b.txt /bogus")(0))
        Assert.Equal("invalid parameter entered.", RunAdmX("a.adm /bogus")(0))
        ' The missing-file message is the second line, after one line printed before it.
        Assert.Equal("Can't find ADM file missing.adm", RunAdmX("missing.adm /all")(1))
    End Sub

#End Region

#Region "Rules"

    <Fact>
    Public Sub MissingStringsAndUnbalancedCategoriesAreOnlyLogged()
        ' A name missing from [strings] translates to "", not to the file's last line.
        File.WriteAllText(Path.Combine(m_szDir, "d.adm"), "CLASS MACHINE" + vbLf + "CATEGORY !!Nope" + vbLf + " KEYNAME ""Software\K""" + vbLf + " POLICY !!Gone" + vbLf + "  VALUENAME ""G""" + vbLf + " END POLICY" + vbLf + "END CATEGORY" + vbLf + "END CATEGORY" + vbLf + "[strings]" + vbLf + "Other=""x""" + vbLf + "Last=""last line""" + vbLf)
        ' Index 2 skips the leading blank line and the header; the unresolved category name leaves
        ' the path ending in a bare backslash.
        Assert.Equal("MACHINE" + vbTab + "Administrative Templates\" + vbTab + "Gone" + vbTab + vbTab + "HKLM\Software\K!G" + vbTab, RunAdmX("d.adm")(2))
        ' The extra END CATEGORY is only logged, after the unresolved names in the order they were
        ' met, and the listing still completes.
        Assert.Equal({"Started tool", "didn't find string  Nope", "didn't find string  Gone", "have unbalanced node Administrative Templates"}, ReadUnicode("admX.log"))
    End Sub

    <Fact>
    Public Sub ExtractDataCutsTheCommentThenAtTheLastQuote()
        Dim oParse As New ParseFile()
        ' Text after the keyword up to the ";" is kept, trimmed.
        Assert.Equal("Logon", oParse.ExtractData("CATEGORY Logon ; a comment", "CATEGORY"))
        ' A semicolon outside the quotes starts the comment, so the quoted "x" after it is
        ' ignored.
        Assert.Equal("Card Reader", oParse.ExtractData("CATEGORY ""Card Reader""; notice ""x""", "CATEGORY"))
        ' Words after the closing quote are dropped along with the quotes.
        Assert.Equal("Software\A", oParse.ExtractData("KEYNAME ""Software\A"" trailing", "KEYNAME"))
        ' A line without the keyword yields "".
        Assert.Equal("", oParse.ExtractData("POLICY !!P", "KEYNAME"))
    End Sub

    <Fact>
    Public Sub RegistrySettingsAreJoinedWithCommaAndClearedPerPolicy()
        Dim pPolicyData As New Policy.PolicyInfo()
        pPolicyData.SetClassName("user")
        pPolicyData.SetRegKey("Software\X")
        pPolicyData.AddRegSetting("A")
        pPolicyData.AddRegSetting("")
        pPolicyData.AddRegType("REG_SZ")
        ' An empty value name gives the key alone with no "!", entries are joined with ", ", and
        ' adding a type leaves this string unchanged.
        Assert.Equal("HKCU\Software\X!A, HKCU\Software\X", pPolicyData.GetRegSetting())
        ' The next policy starts with no settings and no type of its own.
        pPolicyData.ClearPolicyInfo()
        pPolicyData.AddRegType("REG_DWORD")
        Assert.Equal("", pPolicyData.GetRegSetting())
        ' A type added after the clear is the one returned.
        Assert.Equal("REG_DWORD", pPolicyData.GetRegType())
    End Sub

#End Region

End Class
