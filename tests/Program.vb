Imports System.Reflection

''' <summary>
''' Works SWOCleanup.Form1 as the program joins it, inside an application domain of its own whose
''' configuration file is SWOCleanup.exe.config beside SWOCleanup.exe. Message boxes are closed as
''' they come, their texts kept.
''' </summary>
Public Class Program
    Inherits MarshalByRefObject

    Public Shared ReadOnly AppFolder As String = AppDomain.CurrentDomain.BaseDirectory

    Private m_frm As SWOCleanup.Form1
    Private m_strBounds As String
    Private ReadOnly m_lstMessages As New List(Of String)
    Private WithEvents m_tmrCloser As New Timer With {.Interval = 100}

    Public Shared Function Start() As Program
        Dim setup As New AppDomainSetup With {.ApplicationBase = AppFolder, .ConfigurationFile = Path.Combine(AppFolder, "SWOCleanup.exe.config")}
        Dim domain As AppDomain = AppDomain.CreateDomain("SWOCleanup", Nothing, setup)
        Dim prg As Program = CType(domain.CreateInstanceAndUnwrap(GetType(Program).Assembly.FullName, GetType(Program).FullName), Program)
        prg.Show()
        Return prg
    End Function

    Public Function Domain() As AppDomain
        Return AppDomain.CurrentDomain
    End Function

    Public Sub Show()
        m_tmrCloser.Start()
        m_frm = New SWOCleanup.Form1
        ' Read before Show, when Mono scales the form by its substitute font's size.
        m_strBounds = String.Join(",", m_frm.Left, m_frm.Top, m_frm.Width, m_frm.Height, Control(Of ListView)("lvwWorkObjects").Columns(0).Width)
        m_frm.Show()
        Application.DoEvents()
    End Sub

    Private Sub m_tmrCloser_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_tmrCloser.Tick
        For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If frm IsNot m_frm Then
                ' Mono's message box keeps its text in the field msgbox_text.
                m_lstMessages.Add(If(frm.InvokeRequired, "Off the form's thread: ", "") & CStr(frm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm)))
                frm.Close()
            End If
        Next
    End Sub

    ''' <summary>Left, top, width and height of the window and column 0's width, as read at start.</summary>
    Public Function Bounds() As String
        Return m_strBounds
    End Function

    ''' <summary>Each item as name, checked, colour and its work object's Unassign.</summary>
    Public Function Items() As String()
        Return Control(Of ListView)("lvwWorkObjects").Items.Cast(Of ListViewItem)().Select(Function(li) String.Join(",", li.Text, li.Checked, li.ForeColor.Name, CType(li.Tag, SWOCleanup.WorkObject).Unassign)).ToArray()
    End Function

    ''' <summary>Turns an item's box over, as a click on it does.</summary>
    Public Sub ClickBox(ByVal strName As String)
        Dim li As ListViewItem = Control(Of ListView)("lvwWorkObjects").FindItemWithText(strName)
        li.Checked = Not li.Checked
        Application.DoEvents()
    End Sub

    ''' <summary>The state that the list's ItemCheck handlers give a click on an item's box.</summary>
    Public Function AnswerToClick(ByVal strName As String) As String
        Dim lvw As ListView = Control(Of ListView)("lvwWorkObjects")
        Dim li As ListViewItem = lvw.FindItemWithText(strName)
        Dim e As New ItemCheckEventArgs(li.Index, If(li.Checked, CheckState.Unchecked, CheckState.Checked), If(li.Checked, CheckState.Checked, CheckState.Unchecked))
        GetType(ListView).GetMethod("OnItemCheck", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lvw, {e})
        Return e.NewValue.ToString()
    End Function

    Public Function WaitForMessage() As String()
        PumpUntil(Function() m_lstMessages.Count > 0)
        Return m_lstMessages.ToArray()
    End Function

    Public Function WaitForLog(ByVal strText As String) As String
        PumpUntil(Function() Control(Of TextBox)("txtLog").Text.Contains(strText))
        Return Control(Of TextBox)("txtLog").Text
    End Function

    Public Sub Click(ByVal strButton As String)
        Control(Of Button)(strButton).PerformClick()
        Application.DoEvents()
    End Sub

    Private Function Control(Of T)(ByVal strName As String) As T
        Return CType(GetType(SWOCleanup.Form1).GetProperty(strName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m_frm, Nothing), T)
    End Function

    ''' <summary>Runs the form's events until fnDone holds, 20 seconds at most.</summary>
    Private Sub PumpUntil(ByVal fnDone As Func(Of Boolean))
        Dim dtmEnd As Date = Date.Now.AddSeconds(20)
        While Not fnDone() AndAlso Date.Now < dtmEnd
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
    End Sub
End Class
