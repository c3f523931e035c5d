' Edits the pin numbers of active outputs in a machine-configuration XML file through a fixed-size
' form. On load, the form refuses to start while a named process is running. It then picks the
' first of two fixed XML paths that exists, reads the active outputs into outputList, and builds
' one row per output; each row's pin box carries the output index in its Tag. Saving reloads the
' file, writes each pin box back to its matching Pin element, and proceeds only when the password
' box matches. Backup and restore copy the whole file to and from the desktop under one derived
' name.
Imports System.IO
Imports System.Xml

Public Class Form1
    ''' <summary>
    ''' Filled by LoadXmlData in ascending index order; CreateControls builds one row per entry, so
    ''' rows appear in that order.
    ''' </summary>
    Private outputList As New List(Of OutputInfo)()
    Private xmlFilePath As String
    ''' <summary>
    ''' Each pair is (editable pin box, read-only port box); only Item1 is read back when saving,
    ''' through its Tag index.
    ''' </summary>
    Private textBoxPairs As New List(Of Tuple(Of TextBox, TextBox))()
    Private saveButton As Button
    Private backupButton As Button
    Private restoreButton As Button
    Private windowButton As Button
    Private passwordTextBox As TextBox
    Private outputPanel As Panel
    Private Const CORRECT_PASSWORD As String = "7410"
    ''' <summary>
    ''' Index is the N in the OutputN element names; Port and Pin hold the element text unchanged.
    ''' </summary>
    Private Structure OutputInfo
        Public Index As Integer
        Public Port As String
        Public Pin As String
    End Structure
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Any running process with this name stops the form before the file is read, so the XML is
        ' never loaded or saved while that program runs.
        Dim mach3Processes As Process() = Process.GetProcessesByName("Mach3")
        If mach3Processes.Length > 0 Then
            MessageBox.Show("Mach3.exe is currently running. Please close Mach3 and try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
            Return
        End If
        ' The first path wins: when both files exist, the second one is never used.
        If File.Exists("C:\Mach3\aculite.xml") Then
            xmlFilePath = "C:\Mach3\aculite.xml"
        ElseIf File.Exists("C:\Mach3\waterjet.xml") Then
            xmlFilePath = "C:\Mach3\waterjet.xml"
        Else
            MessageBox.Show("Neither aculite.xml nor waterjet.xml found in C:\Mach3\", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
            Return
        End If

        ' Must run before CreateControls, which builds its rows from outputList.
        LoadXmlData()
        Me.Text = "Output Configuration"
        Dim formHeight As Integer = 530
        ' The size is set before the password box and save button are created, because both place
        ' themselves from ClientSize.Height.
        Me.Size = New Size(550, formHeight)
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        ' Created before CreateControls, which adds every row to this panel; at 30 pixels per row,
        ' twelve rows fill its 360-pixel height and any further rows scroll.
        outputPanel = New Panel() With {
            .Location = New Point(0, 90),
            .Size = New Size(500, 360),
            .AutoScroll = True
        }
        Me.Controls.Add(outputPanel)
        CreateControls()
        CreateBackupRestoreButtons()
        CreatePasswordTextBox()
        CreateSaveButton()
    End Sub
    Private Sub LoadXmlData()
        Try
            Dim xmlDoc As New XmlDocument()
            xmlDoc.Load(xmlFilePath)
            outputList.Clear()
            ' Indexes 0 through 30 inclusive are probed; an output is kept only when its Active
            ' text is exactly 1 and both its Port and Pin elements exist, otherwise it is skipped
            ' silently.
            For i As Integer = 0 To 30
                ' The // XPath returns the first matching element anywhere in the document.
                Dim activeNode As XmlNode = xmlDoc.SelectSingleNode($"//Output{i}Active")
                If activeNode IsNot Nothing AndAlso activeNode.InnerText = "1" Then
                    Dim portNode As XmlNode = xmlDoc.SelectSingleNode($"//Output{i}Port")
                    Dim pinNode As XmlNode = xmlDoc.SelectSingleNode($"//Output{i}Pin")
                    If portNode IsNot Nothing AndAlso pinNode IsNot Nothing Then
                        Dim info As New OutputInfo()
                        info.Index = i
                        info.Port = portNode.InnerText
                        info.Pin = pinNode.InnerText
                        outputList.Add(info)
                    End If
                End If
            Next
        Catch ex As Exception
            ' On failure the error is shown and the form still opens, with whatever outputs were
            ' added before the failure.
            MessageBox.Show($"Error loading XML: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub CreateControls()
        Dim yPosition As Integer = 0
        Dim labelWidth As Integer = 120
        Dim textBoxWidth As Integer = 120
        Dim controlSpacing As Integer = 10
        For Each output In outputList
            Dim labelText As String
            ' Index 3 gives Enable 3, index 9 gives Output 3 (9 - 6), and index 16 gives Output 7
            ' (16 - 9); indexes 0, 13 to 15 and 30 fall through and keep their own number, so 13
            ' gives Output 13.
            If output.Index >= 1 AndAlso output.Index <= 6 Then
                labelText = $"Enable {output.Index}"
            ElseIf output.Index >= 7 AndAlso output.Index <= 12 Then
                labelText = $"Output {output.Index - 6}"
            ElseIf output.Index >= 16 AndAlso output.Index <= 29 Then
                labelText = $"Output {output.Index - 9}"
            Else
                labelText = $"Output {output.Index}"
            End If
            Dim label As New Label() With {
                .Text = labelText,
                .Location = New Point(20, yPosition),
                .Size = New Size(labelWidth, 20)
            }
            outputPanel.Controls.Add(label)
            ' The Tag holds the output index as a boxed Integer, which SaveButton_Click converts
            ' back with CInt to find the Pin element.
            Dim pinTextBox As New TextBox() With {
                .Text = output.Pin,
                .Location = New Point(20 + labelWidth + controlSpacing, yPosition),
                .Size = New Size(textBoxWidth, 20),
                .Tag = output.Index
            }
            outputPanel.Controls.Add(pinTextBox)
            ' The port is shown read-only and is never written back on save.
            Dim portTextBox As New TextBox() With {
                .Text = output.Port,
                .Location = New Point(20 + labelWidth + textBoxWidth + 2 * controlSpacing, yPosition),
                .Size = New Size(textBoxWidth, 20),
                .ReadOnly = True
            }
            outputPanel.Controls.Add(portTextBox)
            textBoxPairs.Add(New Tuple(Of TextBox, TextBox)(pinTextBox, portTextBox))
            ' Rows start at the top of the panel and sit 30 pixels apart.
            yPosition += 30
        Next
    End Sub
    Private Sub CreatePasswordTextBox()
        ' Placed 35 pixels above the client bottom, so its position depends on the form size set
        ' in Form1_Load.
        Dim passwordLabel As New Label() With {
            .Text = "Password:",
            .Location = New Point(130, ClientSize.Height - 35),
            .Size = New Size(100, 20)
        }
        Me.Controls.Add(passwordLabel)
        passwordTextBox = New TextBox() With {
            .Location = New Point(230, ClientSize.Height - 35),
            .Size = New Size(100, 20),
            .PasswordChar = "*"c
        }
        Me.Controls.Add(passwordTextBox)
    End Sub
    Private Sub CreateBackupRestoreButtons()
        backupButton = New Button() With {
            .Text = "Backup XML",
            .Location = New Point(20, 50),
            .Size = New Size(100, 30)
        }
        AddHandler backupButton.Click, AddressOf BackupButton_Click
        Me.Controls.Add(backupButton)
        restoreButton = New Button() With {
            .Text = "Restore XML",
            .Location = New Point(130, 50),
            .Size = New Size(100, 30)
        }
        AddHandler restoreButton.Click, AddressOf RestoreButton_Click
        Me.Controls.Add(restoreButton)
        windowButton = New Button() With {
            .Text = "Open IO Map",
            .Location = New Point(240, 50),
            .Size = New Size(100, 30)
        }
        AddHandler windowButton.Click, AddressOf windowButton_Click
        Me.Controls.Add(windowButton)
    End Sub
    Private Sub CreateSaveButton()
        saveButton = New Button() With {
            .Text = "Save Changes",
            .Location = New Point(20, ClientSize.Height - 40),
            .Size = New Size(100, 30)
        }
        AddHandler saveButton.Click, AddressOf SaveButton_Click
        Me.Controls.Add(saveButton)
    End Sub
    Private Sub BackupButton_Click(sender As Object, e As EventArgs)
        Try
            ' The backup goes to the current user's desktop as Backup_ plus the source file name,
            ' overwriting any earlier backup of the same name.
            Dim desktopPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
            Dim backupFileName As String = System.IO.Path.GetFileName(xmlFilePath)
            Dim backupFilePath As String = System.IO.Path.Combine(desktopPath, $"Backup_{backupFileName}")
            System.IO.File.Copy(xmlFilePath, backupFilePath, True)
            MessageBox.Show($"XML file backed up to {backupFilePath}", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show($"Error backing up XML: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub RestoreButton_Click(sender As Object, e As EventArgs)
        Try
            Dim desktopPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
            Dim backupFileName As String = System.IO.Path.GetFileName(xmlFilePath)
            ' The path is derived exactly as in BackupButton_Click, so only a backup of the
            ' currently selected file name is found.
            Dim backupFilePath As String = System.IO.Path.Combine(desktopPath, $"Backup_{backupFileName}")
            If System.IO.File.Exists(backupFilePath) Then
                ' Overwrites the live file; the form then closes because its rows still show the
                ' old pin values, and a save would write them over the restored file.
                System.IO.File.Copy(backupFilePath, xmlFilePath, True)
                MessageBox.Show("XML file restored successfully! Please restart the application to load the restored data.", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Close()
            Else
                MessageBox.Show("No backup file found on the desktop.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show($"Error restoring XML: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub windowButton_Click(sender As Object, e As EventArgs)
        ' Uses the Visual Basic default instance of Form2.
        Form2.Show()
    End Sub
    Private Sub SaveButton_Click(sender As Object, e As EventArgs)
        ' The entered text must match the constant exactly; otherwise nothing is read or written.
        If passwordTextBox.Text <> CORRECT_PASSWORD Then
            MessageBox.Show("Incorrect password. Please try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        Try
            Dim xmlDoc As New XmlDocument()
            ' The file is reloaded rather than kept from startup, so everything except the edited
            ' Pin values is saved as it is on disk now.
            xmlDoc.Load(xmlFilePath)
            For Each textBoxPair In textBoxPairs
                Dim leftTextBox As TextBox = textBoxPair.Item1
                Dim index As Integer = CInt(leftTextBox.Tag)
                ' Update the Pin node (left text boxes)
                Dim pinNode As XmlNode = xmlDoc.SelectSingleNode($"//Output{index}Pin")
                If pinNode IsNot Nothing Then
                    ' The box text is written as typed; a Pin element that has disappeared since
                    ' startup is skipped.
                    pinNode.InnerText = leftTextBox.Text
                End If
            Next
            ' The file is saved once, after all pins are set, so an exception inside the loop
            ' leaves it unchanged.
            xmlDoc.Save(xmlFilePath)
            MessageBox.Show("Changes saved successfully!", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show($"Error saving XML: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
