Imports System.Diagnostics
Imports System.Xml

''' <summary>
''' One test a job of Work Object Cleanup, each through Form1 as the program starts it, then the
''' rules those jobs rest on. The tests share SWOCleanup.exe's folder, so they run one at a time.
''' </summary>
Public Class JobTests
    Implements IDisposable

    Private ReadOnly m_strTemp As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly m_strECFFolder As String = Path.Combine(m_strTemp, "ECF")
    Private ReadOnly m_strGenSWOFile As String = Path.Combine(m_strTemp, "GENSWO.TXT")
    Private ReadOnly m_lstStarted As New List(Of Program)
    Private m_prcRemoteWare As Process

    Private Const GENSWO As String =
        "ASSIGN_CLIENT_GROUPS    = Nobody" & vbCrLf &
        "OBJECTS                 = Alpha" & vbCrLf &
        "ASSIGN_CLIENT_GROUPS    = Stores, Depots" & vbCrLf &
        "OBJECTS                 = Beta" & vbCrLf &
        "OBJECTS                 = Gamma" & vbCrLf &
        "OBJECTS                 = alpha" & vbCrLf &
        "ASSIGN_CLIENT_GROUPS    = Offices" & vbCrLf

    Public Sub New()
        Directory.CreateDirectory(m_strECFFolder)
        File.WriteAllText(m_strGenSWOFile, GENSWO)
        File.Delete(Path.Combine(Program.AppFolder, "workobjects.xml"))
        WriteSettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_prcRemoteWare IsNot Nothing Then m_prcRemoteWare.Kill()
        For Each prg As Program In m_lstStarted
            AppDomain.Unload(prg.Domain())
        Next
        Directory.Delete(m_strTemp, True)
    End Sub

    ''' <summary>Writes the seven settings into SWOCleanup.exe.config, defaults unless named.</summary>
    Private Sub WriteSettings(ParamArray astrKeyValues() As String)
        Dim dicSettings As New Dictionary(Of String, String) From {
            {"FORM_X", "10"}, {"FORM_Y", "20"}, {"FORM_WIDTH", "330"}, {"FORM_HEIGHT", "260"},
            {"COL0_WIDTH", "150"}, {"GENSWO_FILE", m_strGenSWOFile}, {"ECF_FOLDER", m_strECFFolder}}
        For i As Integer = 0 To astrKeyValues.Length - 1 Step 2
            dicSettings(astrKeyValues(i)) = astrKeyValues(i + 1)
        Next
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(Path.Combine(Program.AppFolder, "SWOCleanup.exe.config"))
        For Each xmlNode As XmlElement In xmlDoc.SelectNodes("/configuration/appSettings/add")
            xmlNode.SetAttribute("value", dicSettings(xmlNode.GetAttribute("key")))
        Next
        xmlDoc.Save(Path.Combine(Program.AppFolder, "SWOCleanup.exe.config"))
    End Sub

    Private Sub WriteSaved(ByVal strSwoElements As String)
        File.WriteAllText(Path.Combine(Program.AppFolder, "workobjects.xml"), "<workObjects>" & strSwoElements & "</workObjects>")
    End Sub

    Private Function Start() As Program
        m_lstStarted.Add(Program.Start())
        Return m_lstStarted(m_lstStarted.Count - 1)
    End Function

    Private Function ReadSettings() As String
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(Path.Combine(Program.AppFolder, "SWOCleanup.exe.config"))
        Return String.Join(",", From strKey In {"FORM_X", "FORM_Y", "FORM_WIDTH", "FORM_HEIGHT", "COL0_WIDTH"}
                                Select xmlDoc.SelectSingleNode("//add[@key='" & strKey & "']/@value").Value)
    End Function

    <Fact>
    Public Sub Start_PlacesAndSizesTheWindowFromTheSettings()
        Assert.Equal("10,20,330,260,150", Start().Bounds())
    End Sub

    <Fact>
    Public Sub Start_KeepsTheWindowOnTheScreenAndTheColumnWithin100To1000()
        Dim rctArea As Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
        WriteSettings("FORM_X", "-5", "FORM_Y", "100000", "FORM_WIDTH", "100000", "FORM_HEIGHT", "100000", "COL0_WIDTH", "50")
        Assert.Equal(String.Join(",", 0, 0, rctArea.Width, rctArea.Height - 16, 100), Start().Bounds())
        WriteSettings("FORM_X", CStr(rctArea.Width - 99), "COL0_WIDTH", "5000")
        Assert.Equal("0,20,330,260,1000", Start().Bounds())
    End Sub

    ''' <summary>
    ''' The program runs in a process of its own, since it ends by System.Environment.Exit; xdotool
    ''' answers each message box that it opens.
    ''' </summary>
    <Theory>
    <InlineData("GENSWO_FILE")>
    <InlineData("ECF_FOLDER")>
    Public Sub Start_EndsWithExitCode1AfterTwoMessagesOnAMissingPath(ByVal strKey As String)
        WriteSettings(strKey, Path.Combine(m_strTemp, "missing"))
        Dim astrOthers() As String = Windows()
        Dim hsMessages As New HashSet(Of String)
        Dim prc As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Program.AppFolder, "SWOCleanup.exe") & """") With {.UseShellExecute = False})
        Dim dtmEnd As Date = Date.Now.AddSeconds(30)
        While Not prc.WaitForExit(300) AndAlso Date.Now < dtmEnd
            For Each strWindow As String In Windows().Except(astrOthers)
                hsMessages.Add(strWindow)
                Process.Start(New ProcessStartInfo("xdotool", "key --window " & strWindow & " Return") With {.UseShellExecute = False}).WaitForExit()
            Next
        End While
        If Not prc.HasExited Then prc.Kill()
        Assert.Equal(1, prc.ExitCode)
        Assert.Equal(2, hsMessages.Count)
    End Sub

    Private Shared Function Windows() As String()
        Dim prc As Process = Process.Start(New ProcessStartInfo("xdotool", "search --name ""Work Object Cleanup""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim astrWindows() As String = prc.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        prc.WaitForExit()
        Return astrWindows
    End Function
End Class
