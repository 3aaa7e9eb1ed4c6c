Imports System.Diagnostics
Imports System.Xml

''' <summary>
''' One test a job of Work Object Cleanup, each through Form1 as the program starts it, then the
''' rules those jobs rest on. The tests share SWOCleanup.exe's folder, so they run one at a time.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder under the temp path, and Dispose deletes it
    ''' recursively, so the ECF folder, both GENSWO files and SERVER.LOG go with it.
    ''' </summary>
    Private ReadOnly m_strTemp As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly m_strECFFolder As String = Path.Combine(m_strTemp, "ECF")
    Private ReadOnly m_strGenSWOFile As String = Path.Combine(m_strTemp, "GENSWO.TXT")
    ''' <summary>
    ''' Every Program started through Start is kept here so that Dispose can unload its application
    ''' domain.
    ''' </summary>
    Private ReadOnly m_lstStarted As New List(Of Program)
    ''' <summary>
    ''' This is set only by CleanUpWithRemoteWare. Dispose kills the process because the polling
    ''' loop in RemoteWare.exe never ends by itself.
    ''' </summary>
    Private m_prcRemoteWare As Process

    ''' <summary>
    ''' The first ASSIGN_CLIENT_GROUPS line comes before any OBJECTS line, and "alpha" repeats Alpha
    ''' in another case. The tests expect only three items (Alpha, Beta, Gamma) and only "Stores,
    ''' Depots" for Alpha, so neither the Nobody line nor the Offices line reaches the list or the
    ''' ECF file.
    ''' </summary>
    Private Const GENSWO As String =
        "ASSIGN_CLIENT_GROUPS    = Nobody" & vbCrLf &
        "OBJECTS                 = Alpha" & vbCrLf &
        "ASSIGN_CLIENT_GROUPS    = Stores, Depots" & vbCrLf &
        "OBJECTS                 = Beta" & vbCrLf &
        "OBJECTS                 = Gamma" & vbCrLf &
        "OBJECTS                 = alpha" & vbCrLf &
        "ASSIGN_CLIENT_GROUPS    = Offices" & vbCrLf

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from default settings and no
    ''' saved choices in the shared folder.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(m_strECFFolder)
        File.WriteAllText(m_strGenSWOFile, GENSWO)
        ' Tests that never call WriteSaved therefore start with no workobjects.xml. File.Delete
        ' does nothing when the file is already absent.
        File.Delete(Path.Combine(Program.AppFolder, "workobjects.xml"))
        WriteSettings()
    End Sub

    ''' <summary>
    ''' The process is killed and the domains are unloaded before the folder is deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If m_prcRemoteWare IsNot Nothing Then m_prcRemoteWare.Kill()
        For Each prg As Program In m_lstStarted
            AppDomain.Unload(prg.Domain())
        Next
        Directory.Delete(m_strTemp, True)
    End Sub

    ''' <summary>Writes the seven settings into SWOCleanup.exe.config, defaults unless named.</summary>
    Private Sub WriteSettings(ParamArray astrKeyValues() As String)
        ' These defaults give the "10,20,330,260,150" that
        ' Start_PlacesAndSizesTheWindowFromTheSettings expects.
        Dim dicSettings As New Dictionary(Of String, String) From {
            {"FORM_X", "10"}, {"FORM_Y", "20"}, {"FORM_WIDTH", "330"}, {"FORM_HEIGHT", "260"},
            {"COL0_WIDTH", "150"}, {"GENSWO_FILE", m_strGenSWOFile}, {"ECF_FOLDER", m_strECFFolder}}
        For i As Integer = 0 To astrKeyValues.Length - 1 Step 2
            dicSettings(astrKeyValues(i)) = astrKeyValues(i + 1)
        Next
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(Path.Combine(Program.AppFolder, "SWOCleanup.exe.config"))
        ' Each add element's key must be one of the seven dictionary keys, or the lookup throws.
        For Each xmlNode As XmlElement In xmlDoc.SelectNodes("/configuration/appSettings/add")
            xmlNode.SetAttribute("value", dicSettings(xmlNode.GetAttribute("key")))
        Next
        xmlDoc.Save(Path.Combine(Program.AppFolder, "SWOCleanup.exe.config"))
    End Sub

    Private Sub WriteSaved(ByVal strSwoElements As String)
        File.WriteAllText(Path.Combine(Program.AppFolder, "workobjects.xml"), "<workObjects>" & strSwoElements & "</workObjects>")
    End Sub

    ''' <summary>
    ''' Returns the Program just added, which stays listed for Dispose.
    ''' </summary>
    Private Function Start() As Program
        m_lstStarted.Add(Program.Start())
        Return m_lstStarted(m_lstStarted.Count - 1)
    End Function

    <Fact>
    Public Sub Start_PlacesAndSizesTheWindowFromTheSettings()
        Assert.Equal("10,20,330,260,150", Start().Bounds())
    End Sub

    <Fact>
    Public Sub Start_KeepsTheWindowOnTheScreenAndTheColumnWithin100To1000()
        Dim rctArea As Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
        WriteSettings("FORM_X", "-5", "FORM_Y", "100000", "FORM_WIDTH", "100000", "FORM_HEIGHT", "100000", "COL0_WIDTH", "50")
        ' With X at -5, Y, width and height at 100000, and the column at 50, the expected bounds
        ' are 0,0 with the working area's width, its height less 16, and a column width of 100.
        Assert.Equal(String.Join(",", 0, 0, rctArea.Width, rctArea.Height - 16, 100), Start().Bounds())
        ' With the left edge 99 pixels from the right of the working area, the test expects x to
        ' move to 0. The column width of 5000 drops to 1000.
        WriteSettings("FORM_X", CStr(rctArea.Width - 99), "COL0_WIDTH", "5000")
        Assert.Equal("0,20,330,260,1000", Start().Bounds())
    End Sub

    <Fact>
    Public Sub Load_MergesTheGenSWOFileWithTheSavedChoices()
        ' Alpha has no saved entry, so it shows checked, red and set to unassign. Beta's locked
        ' choice gives it gray. "GAMMA" matches Gamma without regard to case. "Old" is absent from
        ' GENSWO and yields no item.
        WriteSaved("<swo name=""Beta"" unassign=""False"" locked=""True"" /><swo name=""GAMMA"" unassign=""False"" locked=""False"" />" &
                   "<swo name=""Old"" unassign=""True"" locked=""False"" />")
        Assert.Equal({"Alpha,True,Red,True", "Beta,False,Gray,False", "Gamma,False,WindowText,False"}, Start().Items())
    End Sub

    <Fact>
    Public Sub Choose_AClickSetsUnassignButALockedObjectKeepsItsStoredChoice()
        WriteSaved("<swo name=""Alpha"" unassign=""True"" locked=""True"" /><swo name=""Beta"" unassign=""False"" locked=""True"" />" &
                   "<swo name=""Gamma"" unassign=""True"" locked=""False"" />")
        Dim prg As Program = Start()
        ' For the two locked objects, a click is answered with their stored state. After all three
        ' clicks, only unlocked Gamma changes, from True to False.
        Assert.Equal({"Checked", "Unchecked"}, From strName In {"Alpha", "Beta"} Select prg.AnswerToClick(strName))
        For Each strName As String In {"Alpha", "Beta", "Gamma"}
            prg.ClickBox(strName)
        Next
        Assert.Equal({"Alpha,True,Gray,True", "Beta,False,Gray,False", "Gamma,False,WindowText,False"}, prg.Items())
    End Sub

    <Fact>
    Public Sub PerformCleanup_WritesTheECFFileIntoThePollFolder()
        ' Beta is saved as not to unassign, so it gets no stanza. The empty SWOCleanup.ece must be
        ' purged, leaving SWOCleanup.ecf alone in the folder.
        WriteSaved("<swo name=""Beta"" unassign=""False"" locked=""False"" />")
        File.WriteAllText(Path.Combine(m_strECFFolder, "SWOCleanup.ece"), "")
        Dim prg As Program = Start()
        prg.Click("btnPerformCleanup")
        Dim strECF As String = File.ReadAllText(Path.Combine(m_strECFFolder, "SWOCleanup.ecf"))
        Assert.Equal(String.Join(Environment.NewLine,
            "TYPE                    = WORK_OBJECT", "",
            "OBJECTS                 = Alpha", "ACTION                  = UPDATE", "UNASSIGN_CLIENTS        = ALL", "",
            "OBJECTS                 = Alpha", "ACTION                  = UPDATE", "UNASSIGN_CLIENT_GROUPS  = Stores, Depots", "",
            "OBJECTS                 = Gamma", "ACTION                  = UPDATE", "UNASSIGN_CLIENTS        = ALL", "", ""), strECF)
        ' The same text is also kept as SWOCleanup.ec_ beside SWOCleanup.exe.
        Assert.Equal(strECF, File.ReadAllText(Path.Combine(Program.AppFolder, "SWOCleanup.ec_")))
        Assert.Equal({"SWOCleanup.ecf"}, Directory.GetFiles(m_strECFFolder).Select(AddressOf Path.GetFileName))
        ' No server runs here, so the last step never gets "done". WaitForLog("") returns at once
        ' because every text contains "".
        Assert.Equal("Generating ECF file to unassign clients...done." & vbCrLf & "Purging old ECF files...done." & vbCrLf &
                     "Copying ECF file to " & m_strECFFolder & "\SWOCleanup.ecf...done." & vbCrLf &
                     "Waiting for RemoteWare to poll ECF folder...", prg.WaitForLog(""))
    End Sub

    <Fact>
    Public Sub PerformCleanup_StopsWhenThePollFolderIsGone()
        Dim prg As Program = Start()
        ' The folder is deleted after Start has already read its path from the settings.
        Directory.Delete(m_strECFFolder)
        prg.Click("btnPerformCleanup")
        Assert.Equal({"Could not purge old ECF files from ECF folder, operation cancelled."}, prg.WaitForMessage())
        Assert.Equal("Generating ECF file to unassign clients...done." & vbCrLf & "Purging old ECF files...done." & vbCrLf, prg.WaitForLog(""))
        ' Stopping must not recreate the poll folder.
        Assert.False(Directory.Exists(m_strECFFolder))
    End Sub

    <Fact>
    Public Sub Exit_SavesTheChoicesAndTheWindowThatTheNextStartReadsBack()
        ' Beta is saved as locked with unassign True, and clicking Gamma turns its unassign off.
        ' Exit must then write all three objects.
        WriteSaved("<swo name=""Beta"" unassign=""True"" locked=""True"" />")
        Dim prg As Program = Start()
        prg.ClickBox("Gamma")
        prg.Click("btnExit")
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(Path.Combine(Program.AppFolder, "workobjects.xml"))
        Assert.Equal({"Alpha,True,False", "Beta,True,True", "Gamma,False,False"},
                     From xmlNode As XmlElement In xmlDoc.SelectNodes("/workObjects/swo")
                     Select String.Join(",", xmlNode.GetAttribute("name"), xmlNode.GetAttribute("unassign"), xmlNode.GetAttribute("locked")))
        xmlDoc.Load(Path.Combine(Program.AppFolder, "SWOCleanup.exe.config"))
        Dim strSaved As String = String.Join(",", From strKey In {"FORM_X", "FORM_Y", "FORM_WIDTH", "FORM_HEIGHT", "COL0_WIDTH"}
                                                  Select xmlDoc.SelectSingleNode("//add[@key='" & strKey & "']/@value").Value)
        ' Only x and y are fixed, because the width, height and column width are read from the
        ' saved config. They are then compared with the next start's Bounds.
        Assert.StartsWith("10,20,", strSaved)
        prg = Start()
        Assert.Equal(strSaved, prg.Bounds())
        ' Alpha now has a saved entry, so after the restart it shows WindowText, not the red it
        ' had with none.
        Assert.Equal({"Alpha,True,WindowText,True", "Beta,True,Gray,True", "Gamma,False,WindowText,False"}, prg.Items())
    End Sub

    <Fact>
    Public Sub StatusReport_TellsThatRemoteWareCleanedTheWorkObjects()
        ' The server reads the same GENSWO, so every object and every group it is sent is known to
        ' it, and it answers with SWOCleanup.ecb.
        Dim prg As Program = CleanUpWithRemoteWare(GENSWO)
        Assert.EndsWith("Waiting for RemoteWare to poll ECF folder...done." & vbCrLf & "Waiting for RemoteWare to process ECF file...done." & vbCrLf &
                        "Work Objects were cleaned successfully!" & vbCrLf, prg.WaitForLog("successfully!"))
        Assert.Equal({"Work Objects were cleaned successfully!"}, prg.WaitForMessage())
    End Sub

    <Fact>
    Public Sub StatusReport_SendsToTheServerLogWhenRemoteWareMetErrors()
        ' Without Gamma in the server's file, RemoteWare.exe logs "Work object not found: Gamma"
        ' and answers with SWOCleanup.ece.
        Dim prg As Program = CleanUpWithRemoteWare(GENSWO.Replace("OBJECTS                 = Gamma", ""))
        Assert.EndsWith("Waiting for RemoteWare to process ECF file...ERROR" & vbCrLf & "See RemoteWare Server Log for error details." & vbCrLf,
                        prg.WaitForLog("Server Log"))
        Assert.Equal({"RemoteWare encountered an error cleaning one or more work objects, see the RemoteWare Server Log for details"}, prg.WaitForMessage())
    End Sub

    ''' <summary>Starts the RemoteWare stand-in on the poll folder with a GENSWO file of its own, then Perform Cleanup.</summary>
    Private Function CleanUpWithRemoteWare(ByVal strServerGenSWO As String) As Program
        ' A Server subfolder keeps the server's GENSWO and the SERVER.LOG written beside it apart
        ' from the program's own GENSWO file.
        Dim strServerGenSWOFile As String = Path.Combine(Directory.CreateDirectory(Path.Combine(m_strTemp, "Server")).FullName, "GENSWO.TXT")
        File.WriteAllText(strServerGenSWOFile, strServerGenSWO)
        m_prcRemoteWare = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" ""{2}""",
            Path.Combine(Program.AppFolder, "RemoteWare.exe"), m_strECFFolder, strServerGenSWOFile)) With {.UseShellExecute = False})
        Dim prg As Program = Start()
        prg.Click("btnPerformCleanup")
        Return prg
    End Function

    ''' <summary>
    ''' The program runs in a process of its own, since it ends by System.Environment.Exit; xdotool
    ''' answers each message box that it opens.
    ''' </summary>
    <Theory>
    <InlineData("GENSWO_FILE")>
    <InlineData("ECF_FOLDER")>
    Public Sub Start_EndsWithExitCode1AfterTwoMessagesOnAMissingPath(ByVal strKey As String)
        WriteSettings(strKey, Path.Combine(m_strTemp, "missing"))
        ' Windows titled "Work Object Cleanup" that were open before this start are left out, so
        ' only the new process's windows are counted.
        Dim astrOthers() As String = Windows()
        Dim hsMessages As New HashSet(Of String)
        Dim prc As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Program.AppFolder, "SWOCleanup.exe") & """") With {.UseShellExecute = False})
        Dim dtmEnd As Date = Date.Now.AddSeconds(30)
        ' The loop polls every 300 ms for up to 30 seconds and sends Return to each new window.
        ' The HashSet counts a window only once, even if it is seen again before it closes.
        While Not prc.WaitForExit(300) AndAlso Date.Now < dtmEnd
            For Each strWindow As String In Windows().Except(astrOthers)
                hsMessages.Add(strWindow)
                Process.Start(New ProcessStartInfo("xdotool", "key --window " & strWindow & " Return") With {.UseShellExecute = False}).WaitForExit()
            Next
        End While
        ' The process is killed only if it is still running after 30 seconds.
        If Not prc.HasExited Then prc.Kill()
        Assert.Equal(1, prc.ExitCode)
        Assert.Equal(2, hsMessages.Count)
    End Sub

    Private Shared Function Windows() As String()
        ' xdotool prints one window id per line. When nothing matches, RemoveEmptyEntries returns
        ' an empty array.
        Dim prc As Process = Process.Start(New ProcessStartInfo("xdotool", "search --name ""Work Object Cleanup""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim astrWindows() As String = prc.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' The output is read to the end before waiting, so a full output pipe cannot block the
        ' exit.
        prc.WaitForExit()
        Return astrWindows
    End Function
End Class
