Imports System.Reflection
Imports System.Threading

' Drives the real Form1 with the stand-ins that test.sh sets up: the mod's site on http_proxy, the
' Minecraft install in XDG_CONFIG_HOME, laid anew from TF2_PRISTINE for each test, and the working
' folder TF2_WORK with drive C:'s Minecraft_Backup. Message boxes that appear are recorded in
' Messages and answered with the button given in Answers for the start of their text, else with their
' last button.
Public Class Installer
    Implements IDisposable

    ''' <summary>
    ''' Every path here is read once when the class first loads, so environment variables changed
    ''' later in a run are not seen.
    ''' </summary>
    Public Shared ReadOnly AppData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    Public Shared ReadOnly Minecraft As String = Path.Combine(AppData, ".minecraft")
    Public Shared ReadOnly ModTemp As String = Path.Combine(AppData, "brivanor", "mod_temp")
    Public Shared ReadOnly Prerequisites As String = Path.Combine(AppData, "brivanor", "mod_prerequisites")
    Public Shared ReadOnly CachedMod As String = Path.Combine(ModTemp, "TF2Mod1.4.2.zip")
    Public Shared ReadOnly Work As String = Environment.GetEnvironmentVariable("TF2_WORK")
    ''' <summary>
    ''' On Linux "C:" is an ordinary folder name, so backups land in Work/C:/Minecraft_Backup; the
    ''' constructor makes Work the current directory.
    ''' </summary>
    Public Shared ReadOnly Backups As String = Path.Combine(Work, "C:", "Minecraft_Backup")
    Public Shared ReadOnly Site As String = Environment.GetEnvironmentVariable("TF2_SITE")
    Public Shared ReadOnly Opened As String = Environment.GetEnvironmentVariable("XDG_OPEN_LOG")

    ''' <summary>
    ''' Holds each box's text once, in the order the boxes were first seen.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Keys are text prefixes; a box is answered by the first entry whose key its text starts with,
    ''' else by its last button.
    ''' </summary>
    Public ReadOnly Answers As New Dictionary(Of String, String)
    ''' <summary>
    ''' Used by one file dialog, then reset to Nothing so later dialogs are left open.
    ''' </summary>
    Public BackupToSelect As String
    Public Form As Form1
    ''' <summary>
    ''' A box still open on a later tick is clicked again but recorded only once.
    ''' </summary>
    Private ReadOnly seen As New HashSet(Of Form)
    ''' <summary>
    ''' A Forms timer ticks only while this thread dispatches messages, in Pump or in a modal box's
    ''' own loop, so boxes shown modally still get answered.
    ''' </summary>
    Private WithEvents boxes As New System.Windows.Forms.Timer With {.Interval = 50}

    Public Sub New()
        ' Work posted through SynchronizationContext.Current then runs in the DoEvents loop of
        ' Pump, on this thread.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' Each test starts from a fresh copy of the pristine tree; Backups must already exist and
        ' XDG_OPEN_LOG must be set, or the calls below throw.
        If Directory.Exists(AppData) Then Directory.Delete(AppData, True)
        My.Computer.FileSystem.CopyDirectory(Environment.GetEnvironmentVariable("TF2_PRISTINE"), AppData)
        File.Delete(Path.Combine(Work, "ICSharpCode.SharpZipLib.dll"))
        For Each backup In Directory.GetFiles(Backups)
            File.Delete(backup)
        Next
        File.Delete(Opened)
        Environment.CurrentDirectory = Work
        boxes.Start()
    End Sub

    ' shows Form1 and waits for its version check
    Public Function Show(Optional waitForCheck As Boolean = True) As Form1
        Form = New Form1
        Form.Show()
        If waitForCheck Then Pump(Function() Find(Of Label)("Label4").Text <> "Checking Version Info...")
        Return Form
    End Function

    Public Function Find(Of T As Control)(name As String) As T
        ' Searches all nested controls and takes the first match; a name that matches nothing
        ' throws.
        Return CType(Form.Controls.Find(name, True)(0), T)
    End Function

    Public Sub Click(name As String)
        ' Runs the handler at once; if it shows a modal box, this returns only after the timer has
        ' answered it.
        Find(Of Button)(name).PerformClick()
    End Sub

    ' runs the message loop until the condition holds
    Public Sub Pump(condition As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until condition()
            ' Assert.True(False) throws, ending the loop and failing the test with every message
            ' seen so far.
            If Now > until Then Assert.True(False, "timed out; messages seen: " & String.Join(" | ", Messages))
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    Public Sub PumpUntilMessage(start As String)
        ' Earlier messages count too, so a prefix that was already seen ends the wait at once.
        Pump(Function() Messages.Exists(Function(m) m.StartsWith(start)))
    End Sub

    Public Shared Function OpenedFiles() As String()
        Return If(File.Exists(Opened), File.ReadAllLines(Opened), New String() {})
    End Function

    Private Sub AnswerBoxes(sender As Object, e As EventArgs) Handles boxes.Tick
        ' Copied to an array because clicking can close forms while the loop runs.
        For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If box.GetType().Name = "MessageBoxForm" Then
                Dim text As String = CStr(Field(box, "msgbox_text"))
                If seen.Add(box) Then Messages.Add(text)
                Dim answer = Answers.FirstOrDefault(Function(a) text.StartsWith(a.Key)).Value
                Dim buttons = CType(Field(box, "buttons"), Button()).Where(Function(b) b IsNot Nothing)
                Dim button = If(buttons.FirstOrDefault(Function(b) b.Text = answer), buttons.Last())
                ' The click is posted instead of made inside the tick, so the box closes from its
                ' own message loop.
                box.BeginInvoke(New MethodInvoker(AddressOf button.PerformClick))
            ElseIf box.GetType().Name = "DialogForm" AndAlso BackupToSelect IsNot Nothing Then
                ' The dialog form's "owner" field holds the file dialog, whose name box and open
                ' button are set directly.
                Dim dialog As Object = Field(box, "owner")
                CType(Field(dialog, "fileNameComboBox"), ComboBox).Text = BackupToSelect
                BackupToSelect = Nothing
                CType(Field(dialog, "openSaveButton"), Button).PerformClick()
            End If
        Next
    End Sub

    Private Shared Function Field(owner As Object, name As String) As Object
        Dim type As Type = owner.GetType()
        ' GetField with these flags does not return private fields declared by base types, hence
        ' the climb; the field must exist somewhere in the chain.
        Do Until type.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance) IsNot Nothing
            type = type.BaseType
        Loop
        Return type.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        boxes.Stop()
        For Each open As Form In Application.OpenForms.Cast(Of Form).ToArray()
            ' Forms with a handle are disposed through their message loop; Pump then gives them 10
            ' seconds to go.
            If open.IsHandleCreated Then open.BeginInvoke(New MethodInvoker(AddressOf open.Dispose)) Else open.Dispose()
        Next
        Pump(Function() Application.OpenForms.Count = 0, 10)
    End Sub

End Class
