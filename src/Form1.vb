Option Compare Text

Imports System.IO
Imports System.Configuration
Imports System.Reflection
Imports System.Text
Imports System.Xml

Partial Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        'Populate work object collection from data in comma-delimited file
        GetAppConfigSettings()
        ' Settings must load first: the list view column uses m_intCol0Width, the watcher uses
        ' m_strECFFolder and GetWorkObjects reads m_strGenSWOFile.
        InitializeListView()
        InitializeWatcher()
        GetWorkObjects()
        PopulateListView()

    End Sub

    Private m_strGenSWOFile As String                    'GENSWO file
    Private m_strECFFolder As String                     'RemoteWare ECF poll folder
    Private m_wocWorkObjects As New WorkObjectCollection 'Collection of work objects that will be manipulated
    Private m_fswWatcher As FileSystemWatcher            'FSW used to monitor ECF folder for output files from RW
    Private m_intCol0Width As Integer                    'Width of listview column 0

#Region "Form methods that handle file system watcher events"

    Private Sub m_fswWatcher_Renamed(ByVal source As Object, ByVal e As System.IO.RenamedEventArgs)

        Dim strFile As String
        strFile = e.Name

        ' Option Compare Text makes these comparisons case-insensitive, so "SWOCleanup.ecp" from
        ' the folder matches.
        If strFile = "SWOCLEANUP.ECP" Then
            'Update log to show that input ECF file was processed
            txtLog.AppendText("done." & vbCrLf)
            ' ECP marks only pickup; ECB or ECE still follows with the result.
            txtLog.AppendText("Waiting for RemoteWare to process ECF file...")
        ElseIf strFile = "SWOCLEANUP.ECB" Then
            'Update user that job finished successfully
            txtLog.AppendText("done." & vbCrLf)
            txtLog.AppendText("Work Objects were cleaned successfully!" & vbCrLf)
            MessageBox.Show("Work Objects were cleaned successfully!", "Work Object Cleanup", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ElseIf strFile = "SWOCLEANUP.ECE" Then
            'RW encountered errors with our request, user should look at RW server log for specifics
            txtLog.AppendText("ERROR" & vbCrLf)
            txtLog.AppendText("See RemoteWare Server Log for error details." & vbCrLf)
            MessageBox.Show("RemoteWare encountered an error cleaning one or more work objects, see the RemoteWare Server Log for details", "Work Object Cleanup", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub

#End Region

#Region "Form methods that manipulate form components"

    Private Sub lvwWorkObjects_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lvwWorkObjects.ItemCheck

        Dim wo As WorkObject

        wo = CType(lvwWorkObjects.Items(e.Index).Tag, WorkObject)
        ' Locked objects keep their stored Unassign value; the checkbox change is never applied to
        ' them.
        If wo.Locked Then
            'User not allowed do modify unassign setting
            e.NewValue = If(wo.Unassign, CheckState.Checked, CheckState.Unchecked)
            ' Mono turns the box over whatever NewValue says, so it is set back once the click is done.
            Dim li As ListViewItem = lvwWorkObjects.Items(e.Index)
            lvwWorkObjects.BeginInvoke(New MethodInvoker(Sub() li.Checked = wo.Unassign))
        Else
            'Update work object to reflect state of checkbox
            wo.Unassign = Convert.ToBoolean(e.NewValue)
        End If

    End Sub

    Private Sub btnPerformCleanup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPerformCleanup.Click

        'Perform cleanup
        PerformCleanup()

    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click

        'Close form
        Me.Close()
    End Sub

#End Region

#Region "Methods that utilize an object to hold work object information"

    ''' <summary>
    ''' Builds m_wocWorkObjects from the GENSWO file, applying saved choices from workobjects.xml
    ''' and dropping duplicate names.
    ''' </summary>
    Private Sub GetWorkObjects()

        'Get previously saved data (if it is there), then parse current SWO file and compare
        Dim wocSavedWorkObjects As New WorkObjectCollection
        Dim wocSWOWorkObjects As New WorkObjectCollection
        Dim intOrigCount As Integer, wo As WorkObject, X As Integer, Y As Integer

        Try

            'Try to retrieve work object list from data file
            Dim fiDataFile As FileInfo
            Dim strDataFile As String
            Dim xmlNode As Xml.XmlNode
            Dim xmlDoc As Xml.XmlDocument

            strDataFile = AppFolder() & "\workobjects.xml"
            ' With no saved file, every object is treated as new from the GENSWO file.
            If File.Exists(strDataFile) = False Then Exit Try

            fiDataFile = New FileInfo(strDataFile)
            xmlDoc = New Xml.XmlDocument
            ' No external DTDs or entities are resolved while loading.
            xmlDoc.XmlResolver = Nothing

            'Load the data file
            xmlDoc.Load(fiDataFile.FullName)

            'Load work objects from file
            For Each xmlNode In xmlDoc("workObjects")
                If xmlNode.Name = "swo" Then
                    Dim wo1 As New WorkObject
                    With wo1
                        ' A missing attribute fails here, and the Catch then ends the application.
                        .Name = xmlNode.Attributes.GetNamedItem("name").Value
                        .Locked = CBool(xmlNode.Attributes.GetNamedItem("locked").Value)
                        .Unassign = CBool(xmlNode.Attributes.GetNamedItem("unassign").Value)
                        .Source = WorkObject.woSource.XML
                    End With
                    wocSavedWorkObjects.Add(wo1)
                End If
            Next

        Catch ex As Exception

            MessageBox.Show("Fatal error: Could not get work objects from data file.", "Work Object Cleanup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The list cannot be shown without this data, so the process ends with exit code 1.
            System.Environment.Exit(1)

        End Try

        'Try to get work objects from GENSWO file
        Try

            'Get list of work objects from GENSWO file
            Dim strRecord As String, sr As StreamReader

            'Mark all work objects as new
            sr = File.OpenText(m_strGenSWOFile)
            While sr.Peek <> -1
                strRecord = sr.ReadLine()
                If strRecord.StartsWith("OBJECTS") Then
                    ' This takes the text starting two characters after the first "=". For
                    ' "OBJECTS = Foo", InStr gives 9 and Mid starts at 11, returning "Foo".
                    strRecord = Mid$(strRecord, InStr(strRecord, "=") + 2)
                    Dim wo1 As New WorkObject
                    wo1.Name = Trim(strRecord)
                    ' New objects from the GENSWO file start checked, so anything without a saved
                    ' choice is unassigned by default.
                    wo1.Unassign = True
                    wo1.Source = WorkObject.woSource.SWO
                    wocSWOWorkObjects.Add(wo1)
                ElseIf strRecord.StartsWith("ASSIGN_CLIENT_GROUPS") Then
                    'Store client group info and associate with client
                    strRecord = Mid$(strRecord, InStr(strRecord, "=") + 2)
                    If wocSWOWorkObjects.Count > 0 Then
                        ' Client groups attach to the most recently read OBJECTS entry. A line
                        ' that comes before any OBJECTS line is ignored.
                        wocSWOWorkObjects(wocSWOWorkObjects.Count - 1).ClientGroups = strRecord
                    End If
                End If
            End While
            sr.Close()

        Catch ex As Exception
            MessageBox.Show("Fatal error: Could not get work objects from GENSWO file.", "Work Object Cleanup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            System.Environment.Exit(1)
        End Try

        'Compare two collections and apply "source" heirarchey
        'XML > SWO
        'Custom work objects error on side of caution and remain checked
        For Each wo In wocSWOWorkObjects
            ' Saved choices override the defaults from the GENSWO file, and matched objects take
            ' Source XML, so they are not shown red. Saved names no longer in the GENSWO file are
            ' dropped here and vanish on the next save.
            For Each wo1 As WorkObject In wocSavedWorkObjects
                If wo.Name = wo1.Name Then
                    With wo
                        .Locked = wo1.Locked
                        .Unassign = wo1.Unassign
                        .Source = wo1.Source
                    End With
                End If
            Next
        Next

        'Perform key field matching, set invalid work object attribute
        intOrigCount = wocSWOWorkObjects.Count

        ' Only the first object with a given name is kept; later ones are marked Invalid. The
        ' comparison ignores case, so for A, B, a the third is dropped. With fewer than two
        ' objects the loop does not run.
        For X = 0 To intOrigCount - 2
            If wocSWOWorkObjects(X).Invalid = False Then
                For Y = X + 1 To intOrigCount - 1
                    If wocSWOWorkObjects(X).Name = wocSWOWorkObjects(Y).Name Then
                        wocSWOWorkObjects(Y).Invalid = True
                    End If
                Next Y
            End If
        Next X

        'Results into a single object list
        'Do not add invalid work objects
        For Each wo In wocSWOWorkObjects
            ' Invalid duplicates are left out, so any client groups read for them are not carried
            ' over.
            If wo.Invalid = False Then m_wocWorkObjects.Add(wo)
        Next

    End Sub

    ''' <summary>
    ''' Saves name, unassign and locked for each listed object, replacing workobjects.xml.
    ''' </summary>
    Private Sub SaveWorkObjects()

        'Update data file to include new list of work objects
        Dim strDataFile As String
        Dim xmlWriter As Xml.XmlTextWriter
        Dim wo As WorkObject

        Try
            ' The document is written to a temporary file first, so a failure while writing leaves
            ' the existing workobjects.xml untouched.
            strDataFile = AppFolder() & "\workobjects.xm_"
            xmlWriter = New Xml.XmlTextWriter(strDataFile, New UTF8Encoding)
            xmlWriter.Formatting = Xml.Formatting.Indented
            xmlWriter.Indentation = 4

            'Write document level elements
            xmlWriter.WriteStartDocument()
            xmlWriter.WriteStartElement("workObjects")

            'Write out each work object, then close file
            For Each wo In m_wocWorkObjects
                xmlWriter.WriteStartElement("swo")
                xmlWriter.WriteAttributeString("name", wo.Name)
                ' The Booleans are written as "True" or "False", which CBool reads back when
                ' loading.
                xmlWriter.WriteAttributeString("unassign", wo.Unassign)
                xmlWriter.WriteAttributeString("locked", wo.Locked)
                xmlWriter.WriteEndElement()  'Close swo element
            Next

            'Close the root element and the document
            xmlWriter.WriteEndElement()     'workObjects root element
            xmlWriter.Flush()               'End document
            xmlWriter.Close()

            'Overwrite existing file with new one
            File.Copy(strDataFile, AppFolder() & "\workobjects.xml", True)
            Kill(strDataFile)

        Catch ex As Exception

            MessageBox.Show("Could not save work objects to data file.", "Work Object Cleanup", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    Private Sub PopulateListView()

        'Extract information from work objects and add to the listview
        Dim li As ListViewItem, wo As WorkObject

        For Each wo In m_wocWorkObjects
            li = New ListViewItem
            With li
                .Text = wo.Name
                .Tag = wo
                If wo.Locked = True Then .ForeColor = Color.Gray
                ' Red (new, unsaved object) takes precedence over gray (locked).
                If wo.Source = WorkObject.woSource.SWO Then .ForeColor = Color.Red
                .Checked = wo.Unassign
            End With
            lvwWorkObjects.Items.Add(li)
        Next

    End Sub

#End Region

#Region "Methods used to initialize application settings"

    Private Sub GetAppConfigSettings()

        'Load settings from app configuration, store in member variables
        Dim arSettings As AppSettingsReader
        Dim di As DirectoryInfo
        Dim intFormWidth, intFormHeight, intFormX, intFormY As Integer

        Try

            arSettings = New AppSettingsReader

            'Resize and reposition the window
            intFormX = CType(arSettings.GetValue("FORM_X", GetType(System.Int32)), Integer)
            intFormY = CType(arSettings.GetValue("FORM_Y", GetType(System.Int32)), Integer)

            'Make sure form is inside primary monitor's real estate...
            If intFormX < 0 OrElse intFormX > System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - 100 Then intFormX = 0
            If intFormY < 0 OrElse intFormY > System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - 100 Then intFormY = 0
            Me.Location = New Point(intFormX, intFormY)

            intFormWidth = CType(arSettings.GetValue("FORM_WIDTH", GetType(System.Int32)), Integer)
            intFormHeight = CType(arSettings.GetValue("FORM_HEIGHT", GetType(System.Int32)), Integer)

            'Make sure form will fit inside current screen...
            If intFormWidth < 0 Then
                ' The fallback size is the form's MinimumSize.
                intFormWidth = Me.MinimumSize.Width
            ElseIf intFormWidth > System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width Then
                intFormWidth = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width
            End If
            If intFormHeight < 0 Then
                intFormHeight = Me.MinimumSize.Height
            ElseIf intFormHeight > System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - 16 Then
                ' The height is capped 16 pixels short of the working area.
                intFormHeight = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - 16
            End If

            Me.Width = intFormWidth
            Me.Height = intFormHeight

            'Get width for column 0 in listview (store for update later on)
            m_intCol0Width = CType(arSettings.GetValue("COL0_WIDTH", GetType(System.Int32)), Integer)
            ' The column width is kept within 100 to 1000.
            If m_intCol0Width < 100 Then m_intCol0Width = 100
            If m_intCol0Width > 1000 Then m_intCol0Width = 1000

            'Get path to GENSWO file
            m_strGenSWOFile = CType(arSettings.GetValue("GENSWO_FILE", GetType(System.String)), String)
            If File.Exists(m_strGenSWOFile) = False Then
                MessageBox.Show("Invalid value for parameter GENSWO_FILE", "Work Object Cleanup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' The throw only reaches the Catch below, which shows a second, fatal message and
                ' exits.
                Throw New Exception
            End If

            'Get path to ECF Folder
            m_strECFFolder = CType(arSettings.GetValue("ECF_FOLDER", GetType(System.String)), String)
            di = New DirectoryInfo(m_strECFFolder)
            If di.Exists = False Then
                MessageBox.Show("Invalid value for parameter ECF_FOLDER", "Work Object Cleanup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Throw New Exception
            End If


        Catch ex As Exception

            MessageBox.Show("Fatal error: Could not load application settings.", "Work Object Cleanup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            System.Environment.Exit(1)

        End Try

    End Sub

    Private Sub SaveAppConfigSettings()

        'Save settings for form dimensions to app configuration, store in member variables
        Dim fiConfigFile As FileInfo
        Dim xmlDoc As Xml.XmlDocument
        Dim xmlNode As Xml.XmlNode

        Try

            'Load app configuration file
            fiConfigFile = New FileInfo(AppFolder() + "\SWOCleanup.exe.config")
            xmlDoc = New Xml.XmlDocument
            ' No external DTDs or entities are resolved while loading.
            xmlDoc.XmlResolver = Nothing

            'Save current settings for main form
            xmlDoc.Load(fiConfigFile.FullName)
            ' Only keys already present in appSettings are updated; missing keys are not added.
            ' Every "add" node needs a key attribute.
            For Each xmlNode In xmlDoc("configuration")("appSettings")
                If xmlNode.Name = "add" Then
                    If xmlNode.Attributes.GetNamedItem("key").Value = "FORM_X" Then xmlNode.Attributes.GetNamedItem("value").Value = CStr(Me.Location.X)
                    If xmlNode.Attributes.GetNamedItem("key").Value = "FORM_Y" Then xmlNode.Attributes.GetNamedItem("value").Value = CStr(Me.Location.Y)
                    If xmlNode.Attributes.GetNamedItem("key").Value = "FORM_WIDTH" Then xmlNode.Attributes.GetNamedItem("value").Value = CStr(Me.Width)
                    If xmlNode.Attributes.GetNamedItem("key").Value = "FORM_HEIGHT" Then
                        xmlNode.Attributes.GetNamedItem("value").Value = CStr(Me.Height)
                    End If
                    If xmlNode.Attributes.GetNamedItem("key").Value = "COL0_WIDTH" Then xmlNode.Attributes.GetNamedItem("value").Value = CStr(Me.lvwWorkObjects.Columns(0).Width)

                End If
            Next
            xmlDoc.Save(fiConfigFile.FullName)

        Catch ex As Exception

            MessageBox.Show("Fatal error: Could not save application settings.", "Work Object Cleanup", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    Private Sub InitializeListView()

        'Add single column to the listview
        Me.lvwWorkObjects.Columns.Add("Name", m_intCol0Width, HorizontalAlignment.Left)

    End Sub

    Private Sub InitializeWatcher()

        'Watch for renamed files in the ECF folder in case we've been instructed to
        'cleanup work objects.  Output files from RW will jog our memory.  Status codes
        'will be determined from the output file extension...
        '   ECP = input ECF file has been processed by RW
        '   ECB = output ECF file indicates success!
        '   ECE = output ECF file indicates error.  Details are in the server log.
        m_fswWatcher = New FileSystemWatcher
        ' Events arrive on the form's thread, which alone may touch txtLog and show messages.
        m_fswWatcher.SynchronizingObject = Me
        ' No events are raised until PerformCleanup sets EnableRaisingEvents.
        AddHandler m_fswWatcher.Renamed, AddressOf m_fswWatcher_Renamed

        'Set path and filter for file watcher
        m_fswWatcher.Path = m_strECFFolder
        m_fswWatcher.Filter = "SWOCleanup.*"
        ' Only name changes are reported, which is how the server signals status.
        m_fswWatcher.NotifyFilter = IO.NotifyFilters.FileName

    End Sub

#End Region

#Region "Methods that manipulate files and folders"

    Private Function AppFolder() As String

        'Get the path to the current executable
        Dim asmCurrent As [Assembly]
        Dim strFullPath As String

        Try

            asmCurrent = [Assembly].GetExecutingAssembly()
            ' The path has no trailing separator, so callers append "\" and the file name.
            strFullPath = System.IO.Path.GetDirectoryName(asmCurrent.Location)
            Return strFullPath

        Catch ex As Exception

            MsgBox("FATAL ERROR")

        End Try

    End Function

#End Region

#Region "Methods that perform work object cleanup"

    ''' <summary>
    ''' Writes the ECF file, purges old status files, enables the watcher, then copies the file into
    ''' the poll folder. Each step that fails stops the rest.
    ''' </summary>
    Private Sub PerformCleanup()

        'Generate the ECF file we will send to remoteware to do the cleanup
        Dim strLocalECFFile As String = AppFolder() & "\SWOCleanup.ec_"
        Dim strECFFolderFile As String = m_strECFFolder & "\SWOCleanup.ecf"

        Try

            'Prepare application log for ECF file information
            txtLog.AppendText("Generating ECF file to unassign clients...")

            ' FileMode.Create overwrites any file left by an earlier run.
            Dim fs As New FileStream(strLocalECFFile, FileMode.Create)
            Dim sw As New StreamWriter(fs)
            Dim wo As WorkObject

            sw.WriteLine("TYPE                    = WORK_OBJECT")
            sw.WriteLine()

            For Each wo In m_wocWorkObjects
                'Only create stanza to fire script if it is set up to be unassigned
                If wo.Unassign Then
                    sw.WriteLine("OBJECTS                 = " & wo.Name)
                    sw.WriteLine("ACTION                  = UPDATE")
                    sw.WriteLine("UNASSIGN_CLIENTS        = ALL")
                    sw.WriteLine()
                    ' A second stanza removes client groups, only when groups were read for this
                    ' object.
                    If wo.ClientGroups > "" Then
                        sw.WriteLine("OBJECTS                 = " & wo.Name)
                        sw.WriteLine("ACTION                  = UPDATE")
                        sw.WriteLine("UNASSIGN_CLIENT_GROUPS  = " & wo.ClientGroups)
                        sw.WriteLine()
                    End If
                End If
            Next

            'Flush and close the stream
            sw.Flush()
            sw.Close()

            'Update log with status
            txtLog.AppendText("done." & vbCrLf)

        Catch ex As Exception

            'Display an error message informing that the operation was cancelled...
            MessageBox.Show("Could not generate ECF file, operation cancelled.", "Work Object Cleanup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub


        End Try

        'Monitor ECF folder for output files that will indicate how job went
        '   SWOCLEANUP.ECP      Indicates RW has moved our ECF to .XMT
        '   SWOCLEANUP.ECB      Job was processed successfully!
        '   SWOCLEANUP.ECE      Job encounted errors, see server log for details
        'Take appropriate action based on status of output files

        'Purge old ECF files
        Try

            'Cycle ECF folder looking for output files from RW.
            txtLog.AppendText("Purging old ECF files...")

            ' The purge must run before the copy, because the pattern SWOCleanup.* also matches
            ' the new SWOCleanup.ecf. The Dir check is there because Kill raises an error when
            ' nothing matches.
            If Dir(m_strECFFolder & "\SWOCleanup.*", FileAttribute.Normal) > "" Then
                Kill(m_strECFFolder & "\SWOCleanup.*")
            End If

            'Purge complete, start watching the ECF folder...
            txtLog.AppendText("done." & vbCrLf)
            ' The watcher is enabled before the copy so that renames the server makes right after
            ' picking up the file are not missed.
            m_fswWatcher.EnableRaisingEvents = True

        Catch ex As Exception

            'Display an error message informing that the operation was cancelled...
            MessageBox.Show("Could not purge old ECF files from ECF folder, operation cancelled.", "Work Object Cleanup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub

        End Try

        'Copy the ECF file to the ECF folder
        Try

            'Copy the ECF file to the folder
            txtLog.AppendText("Copying ECF file to " & strECFFolderFile & "...")
            File.Copy(strLocalECFFile, strECFFolderFile, True)
            txtLog.AppendText("done." & vbCrLf)

            'Let user know we will now wait for output files from RW.
            txtLog.AppendText("Waiting for RemoteWare to poll ECF folder...")

        Catch ex As Exception

            'Display an error message informing that the operation was cancelled...
            MessageBox.Show("Could not copy ECF file to ECF folder, operation cancelled.", "Work Object Cleanup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Nothing was submitted, so the watcher is turned off again.
            m_fswWatcher.EnableRaisingEvents = False

        End Try


    End Sub

#End Region

    ''' <summary>
    ''' Both saves show a message on failure but never cancel the close.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        'Save data file and attributes
        SaveWorkObjects()

        'Save form attributes to config file
        SaveAppConfigSettings()

    End Sub

End Class
