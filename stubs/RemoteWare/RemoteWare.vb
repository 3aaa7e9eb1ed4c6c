' A plain stand-in for the RemoteWare server, which is not rebuilt here. It plays the part that
' Work Object Cleanup needs: it polls its ECF folder for SWOCleanup.ecf, takes it by renaming it
' to SWOCleanup.ecp, checks each stanza against its GENSWO file and answers by renaming its reply
' to SWOCleanup.ecb (no error) or SWOCleanup.ece, with a line per error in SERVER.LOG beside its
' GENSWO file.
' Usage: RemoteWare.exe [ECF folder] [GENSWO file], by default the two that src/App.config names.
Module RemoteWare

    Sub Main(ByVal args As String())
        Dim strECFFolder As String = If(args.Length > 0, args(0), "stubs/RemoteWare/ECF")
        Dim strGenSWOFile As String = If(args.Length > 1, args(1), "stubs/RemoteWare/GENSWO.TXT")
        Dim strInput As String = Path.Combine(strECFFolder, "SWOCleanup.ecf")

        Directory.CreateDirectory(strECFFolder)
        Console.WriteLine("RemoteWare stand-in polling " & strECFFolder)
        Do
            If File.Exists(strInput) Then
                ' Let the copy into the folder finish before the file is taken.
                Threading.Thread.Sleep(500)
                ProcessECF(strECFFolder, strGenSWOFile)
            End If
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    Private Sub ProcessECF(ByVal strECFFolder As String, ByVal strGenSWOFile As String)
        Dim strTaken As String = Path.Combine(strECFFolder, "SWOCleanup.ecp")
        rename(Path.Combine(strECFFolder, "SWOCleanup.ecf"), strTaken)

        Dim dicGroups As Dictionary(Of String, List(Of String)) = ReadGenSWO(strGenSWOFile)
        Dim lstErrors As New List(Of String)
        Dim strObject As String = Nothing, strAction As String = Nothing
        Dim booType As Boolean = False

        ' A blank line (or the end of the file) closes a stanza.
        For Each strLine As String In New List(Of String)(File.ReadAllLines(strTaken)) From {""}
            Dim intEquals As Integer = strLine.IndexOf("="c)
            If intEquals < 0 Then
                strObject = Nothing
                strAction = Nothing
                Continue For
            End If
            Dim strKey As String = strLine.Substring(0, intEquals).Trim()
            Dim strValue As String = strLine.Substring(intEquals + 1).Trim()
            Select Case strKey
                Case "TYPE"
                    booType = strValue = "WORK_OBJECT"
                    If Not booType Then lstErrors.Add("Unknown TYPE " & strValue)
                Case "OBJECTS"
                    strObject = strValue
                    If Not dicGroups.ContainsKey(strValue) Then lstErrors.Add("Work object not found: " & strValue)
                Case "ACTION"
                    strAction = strValue
                    If strValue <> "UPDATE" Then lstErrors.Add("Unknown ACTION " & strValue)
                Case "UNASSIGN_CLIENTS", "UNASSIGN_CLIENT_GROUPS"
                    If strObject Is Nothing OrElse strAction Is Nothing Then
                        lstErrors.Add(strKey & " without OBJECTS and ACTION")
                    ElseIf strKey = "UNASSIGN_CLIENT_GROUPS" AndAlso dicGroups.ContainsKey(strObject) Then
                        For Each strGroup As String In strValue.Split(","c)
                            If Not dicGroups(strObject).Contains(strGroup.Trim()) Then
                                lstErrors.Add("Client group " & strGroup.Trim() & " is not assigned to " & strObject)
                            End If
                        Next
                    End If
                Case Else
                    lstErrors.Add("Unknown keyword " & strKey)
            End Select
        Next
        If Not booType Then lstErrors.Add("TYPE = WORK_OBJECT missing")

        ' The reply is written under a temporary name, then renamed, as the server signals by renames.
        Dim strReply As String = Path.Combine(strECFFolder, "SWOCleanup.tmp")
        File.WriteAllLines(strReply, If(lstErrors.Count = 0, {"No errors."}, lstErrors.ToArray()))
        If lstErrors.Count = 0 Then
            rename(strReply, Path.Combine(strECFFolder, "SWOCleanup.ecb"))
        Else
            Dim strLog As String = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(strGenSWOFile)), "SERVER.LOG")
            For Each strError As String In lstErrors
                File.AppendAllText(strLog, DateTime.Now.ToString("s") & " SWOCleanup.ecf: " & strError & Environment.NewLine)
            Next
            rename(strReply, Path.Combine(strECFFolder, "SWOCleanup.ece"))
        End If
        Console.WriteLine("SWOCleanup.ecf processed, " & lstErrors.Count & " error(s)")
    End Sub

    ' Mono's File.Move links and unlinks, which a FileSystemWatcher does not report as a rename.
    <Runtime.InteropServices.DllImport("libc")>
    Private Function rename(ByVal strOldPath As String, ByVal strNewPath As String) As Integer
    End Function

    ''' <summary>
    ''' The work objects of the GENSWO file, names without regard to case, each with the client
    ''' groups that its ASSIGN_CLIENT_GROUPS lines assign to it.
    ''' </summary>
    Private Function ReadGenSWO(ByVal strGenSWOFile As String) As Dictionary(Of String, List(Of String))
        Dim dicGroups As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Dim strObject As String = Nothing
        For Each strLine As String In File.ReadAllLines(strGenSWOFile)
            Dim strValue As String = strLine.Substring(strLine.IndexOf("="c) + 1).Trim()
            If strLine.StartsWith("OBJECTS") Then
                strObject = strValue
                If Not dicGroups.ContainsKey(strObject) Then dicGroups.Add(strObject, New List(Of String))
            ElseIf strLine.StartsWith("ASSIGN_CLIENT_GROUPS") AndAlso strObject IsNot Nothing Then
                For Each strGroup As String In strValue.Split(","c)
                    dicGroups(strObject).Add(strGroup.Trim())
                Next
            End If
        Next
        Return dicGroups
    End Function

End Module
