Imports System.IO
Imports System.Reflection
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the real Form1 as the program does, in a fresh run folder that holds the profile
''' under the literal name Mono resolves C:\Mach3\aculite.xml to, with its own desktop.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' The profile path is used verbatim; because the constructor makes runDir the current
    ''' directory, every profile a test writes lands inside runDir and is removed with it.
    ''' </summary>
    Private Const Aculite As String = "C:\Mach3\aculite.xml"
    Private Const Waterjet As String = "C:\Mach3\waterjet.xml"
    ''' <summary>
    ''' Field initializers run before the constructor body, so this captures the starting directory
    ''' before it changes; it is used to read the sample and restored in Dispose.
    ''' </summary>
    Private ReadOnly home As String = Directory.GetCurrentDirectory()
    Private ReadOnly sample As String = File.ReadAllText(Path.Combine(home, "aculite.xml"))
    ''' <summary>
    ''' A random folder name under the temp path keeps each test instance's profile, backups and
    ''' fake process apart from every other instance.
    ''' </summary>
    Private ReadOnly runDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly desktop As String = Path.Combine(runDir, "Desktop")
    Private ReadOnly messages As New List(Of String)()
    ''' <summary>
    ''' WithEvents lets the Handles clause on closer_Tick attach to whichever Timer is assigned
    ''' here; Open creates it at most once per test instance.
    ''' </summary>
    Private WithEvents closer As Timer

    ''' <summary>
    ''' Creating desktop also creates runDir, and the current directory can only move there after
    ''' that; the environment variable points the form's desktop lookup at the run's Desktop folder.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(desktop)
        Directory.SetCurrentDirectory(runDir)
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", desktop)
    End Sub

    ''' <summary>
    ''' The current directory goes back to home before runDir is deleted recursively, so the folder
    ''' being removed is no longer current.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        closer?.Dispose()
        Directory.SetCurrentDirectory(home)
        Directory.Delete(runDir, True)
    End Sub

    ' Shows a new Form1 (Load runs); every message box that comes is kept as "title: text" and closed.
    Private Function Open() As Form
        ' A message box shown during Load or a click blocks until it closes; this timer keeps
        ' ticking inside the box's modal loop, so it can close the box and let Show or
        ' PerformClick return.
        If closer Is Nothing Then
            closer = New Timer() With {.Interval = 50}
            closer.Start()
        End If
        Dim form As New OutPuts.Form1()
        form.Show()
        ' Lets queued window messages run before the caller asserts on the form.
        Application.DoEvents()
        Return form
    End Function

    Private Sub closer_Tick(sender As Object, e As EventArgs) Handles closer.Tick
        ' ToList takes a snapshot first, because closing a box removes it from OpenForms during
        ' the loop.
        For Each box In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            ' The box text is read from the private field msgbox_text; if that field were absent,
            ' GetField would return Nothing and this line would throw.
            Dim text = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
            messages.Add($"{box.Text}: {text}")
            box.Close()
        Next
    End Sub

    Private Shared Sub Click(form As Form, text As String)
        ' Single requires exactly one button with this caption among the form's direct children,
        ' so buttons nested in containers are not found.
        form.Controls.OfType(Of Button)().Single(Function(b) b.Text = text).PerformClick()
        Application.DoEvents()
    End Sub

    ' Each row as "label|pin|port", with "(ro)" after a read-only box.
    Private Shared Function Rows(form As Form) As String()
        Dim panel = form.Controls.OfType(Of Panel)().Single()
        ' Each label has two boxes in Controls order: box 2i is its pin and box 2i+1 its port.
        Dim boxes = panel.Controls.OfType(Of TextBox)().Select(Function(t) t.Text & If(t.ReadOnly, "(ro)", "")).ToList()
        ' Row 1 pairs label 1 with boxes 2 and 3, which gives for example "Enable 6|7|2(ro)".
        Return panel.Controls.OfType(Of Label)().Select(Function(l, i) $"{l.Text}|{boxes(2 * i)}|{boxes(2 * i + 1)}").ToArray()
    End Function

    ''' <summary>
    ''' A Nothing port or pin leaves that element out, so Output(3, "1", "1", Nothing) yields only
    ''' the Active and Port elements.
    ''' </summary>
    Private Shared Function Output(i As Integer, active As String, port As String, pin As String) As String
        Return $"<Output{i}Active>{active}</Output{i}Active>" &
            If(port Is Nothing, "", $"<Output{i}Port>{port}</Output{i}Port>") &
            If(pin Is Nothing, "", $"<Output{i}Pin>{pin}</Output{i}Pin>")
    End Function

    <Fact>
    Public Sub StartListsActiveOutputsWithLabels()
        ' Outputs 3 (no pin), 4 (no port) and 5 (Active 0) have no row in the expected result; the
        ' remaining outputs appear in index order.
        File.WriteAllText(Aculite, "<profile>" & Output(0, "1", "1", "2") & Output(3, "1", "1", Nothing) &
            Output(4, "1", Nothing, "5") & Output(5, "0", "1", "6") & Output(6, "1", "2", "7") &
            Output(12, "1", "1", "8") & Output(13, "1", "1", "9") & Output(29, "1", "3", "10") & "</profile>")
        Dim form = Open()
        Assert.True(form.Visible)
        Assert.Equal("Output Configuration", form.Text)
        Assert.Equal({"Output 0|2|1(ro)", "Enable 6|7|2(ro)", "Output 6|8|1(ro)", "Output 13|9|1(ro)", "Output 20|10|3(ro)"}, Rows(form))
        Assert.Empty(messages)
        form.Close()
    End Sub

    <Fact>
    Public Sub StartPicksAculiteBeforeWaterjet()
        File.WriteAllText(Waterjet, "<profile>" & Output(16, "1", "2", "11") & "</profile>")
        Dim form = Open()
        Assert.Equal({"Output 7|11|2(ro)"}, Rows(form))
        form.Close()
        ' waterjet.xml is still present, so the second form must show the aculite rows and ignore
        ' waterjet.
        File.WriteAllText(Aculite, sample)
        form = Open()
        Assert.Equal({"Output 0|1|1(ro)", "Enable 1|14|1(ro)", "Output 1|16|1(ro)", "Output 7|7|2(ro)"}, Rows(form))
        form.Close()
    End Sub

    <Fact>
    Public Sub StartWithoutProfileOrWithBrokenOne()
        Dim form = Open()
        Assert.Equal({"Error: Neither aculite.xml nor waterjet.xml found in C:\Mach3\"}, messages)
        Assert.False(form.Visible)
        messages.Clear()
        ' This profile is truncated XML: loading it reports an error but still shows the form,
        ' with an empty panel.
        File.WriteAllText(Aculite, "<profile><Output0Active>1")
        form = Open()
        Assert.StartsWith("Error: Error loading XML", Assert.Single(messages))
        Assert.True(form.Visible)
        Assert.Empty(Rows(form))
        form.Close()
    End Sub

    <Fact>
    Public Sub StartRefusedWhileMach3Runs()
        File.WriteAllText(Aculite, sample)
        ' Copied into runDir under the name Mach3, this sleep process runs for 30 seconds; Finally
        ' kills it so it cannot outlive the test.
        File.Copy("/bin/sleep", "Mach3")
        Dim mach3 = Process.Start(Path.Combine(runDir, "Mach3"), "30")
        Try
            Dim form = Open()
            Assert.Equal({"Error: Mach3.exe is currently running. Please close Mach3 and try again."}, messages)
            Assert.False(form.Visible)
        Finally
            mach3.Kill()
            mach3.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub SaveWritesPinsOnlyWithPassword()
        File.WriteAllText(Aculite, sample)
        Dim form = Open()
        Dim password = form.Controls.OfType(Of TextBox)().Single()
        ' Only the pin boxes can be edited; in the sample, pins(0) edits Output0Pin and pins(3)
        ' edits Output16Pin.
        Dim pins = form.Controls.OfType(Of Panel)().Single().Controls.OfType(Of TextBox)().Where(Function(t) Not t.ReadOnly).ToList()
        pins(0).Text = "9"
        pins(3).Text = ""
        ' After each wrong password the file must be unchanged, and both attempts must show the
        ' same message, which Distinct().Single() checks.
        For Each wrong In {"", "1234"}
            password.Text = wrong
            Click(form, "Save Changes")
            Assert.Equal(sample, File.ReadAllText(Aculite))
        Next
        Assert.Equal("Error: Incorrect password. Please try again.", messages.Distinct().Single())
        messages.Clear()
        password.Text = "7410"
        Click(form, "Save Changes")
        Assert.Equal({"Success: Changes saved successfully!"}, messages)
        ' Both documents are parsed through XmlDocument, so the saved file must equal the sample
        ' apart from exactly these two pin values.
        Dim expected As New XmlDocument()
        expected.LoadXml(sample)
        expected.SelectSingleNode("//Output0Pin").InnerText = "9"
        expected.SelectSingleNode("//Output16Pin").InnerText = ""
        Dim saved As New XmlDocument()
        saved.Load(Aculite)
        Assert.Equal(expected.OuterXml, saved.OuterXml)
        form.Close()
    End Sub

    <Fact>
    Public Sub BackupCopiesProfileToDesktop()
        File.WriteAllText(Aculite, sample)
        Dim form = Open()
        Click(form, "Backup XML")
        ' Mono keeps the backslashes of the path in the file name: Backup_C:\Mach3\aculite.xml.
        Dim backup = Directory.GetFiles(desktop).Single()
        Assert.StartsWith("Backup_", Path.GetFileName(backup))
        Assert.EndsWith("aculite.xml", backup)
        Assert.Equal(sample, File.ReadAllText(backup))
        Assert.Equal({$"Success: XML file backed up to {backup}"}, messages)
        form.Close()
    End Sub

    <Fact>
    Public Sub RestoreBringsBackupBackOrSaysThereIsNone()
        File.WriteAllText(Aculite, sample)
        Dim form = Open()
        ' Restoring before any backup fails, leaves the form open and leaves the profile
        ' untouched.
        Click(form, "Restore XML")
        Assert.Equal({"Error: No backup file found on the desktop."}, messages)
        Assert.True(form.Visible)
        Assert.Equal(sample, File.ReadAllText(Aculite))
        messages.Clear()
        Click(form, "Backup XML")
        ' The profile is overwritten so that the restore has something to undo.
        File.WriteAllText(Aculite, "<profile />")
        Click(form, "Restore XML")
        Assert.Equal(sample, File.ReadAllText(Aculite))
        ' Last skips the backup's own success message, and StartsWith lets extra text follow.
        Assert.StartsWith("Success: XML file restored successfully!", messages.Last())
        Assert.False(form.Visible)
    End Sub

    <Fact>
    Public Sub OpenIoMapShowsTheMap()
        File.WriteAllText(Aculite, sample)
        Dim form = Open()
        Click(form, "Open IO Map")
        ' The map window is located among open forms by its title "IO Mapping".
        Dim map = Application.OpenForms.OfType(Of Form)().Single(Function(f) f.Text = "IO Mapping")
        Dim text = map.Controls.OfType(Of RichTextBox)().Single().Text
        Assert.Contains("Enable 1-6 = Output1-Output6", text)
        Assert.Contains("Output 7-20 = Output16-Output29", text)
        map.Close()
        form.Close()
    End Sub
End Class
