' A short host program: does the host business application's part for the plug-in, with the
' stand-ins of stubs/, so that a user can run each of its jobs.
Imports System.ComponentModel
Imports J2BasePI
Imports J2ContainedInPI
Imports NORVORA

Module Program
    <STAThread>
    Sub Main(Args As String())
        oApp = New clsApp
        If Args.Length > 0 Then IBS.Main.ApplicationLibrary.DataFile = IO.Path.GetFullPath(Args(0))

        Dim oPI As New PI
        AddHandler oPI.SettingsAction, AddressOf SettingsAction
        AddHandler oPI.PropertyGridSettings, AddressOf PropertyGridSettings
        For Each oLine In New Dictionary(Of String, Object) From {
            {"Name", CType(oPI, IBSPI.IIBSPI).Name}, {"UID", oPI.UID}, {"AboutFullName", oPI.AboutFullName},
            {"AboutDescription", oPI.AboutDescription}, {"AboutAuthor", oPI.AboutAuthor}, {"AboutCopyright", oPI.AboutCopyright},
            {"AboutVersion", oPI.AboutVersion}, {"AboutDate", oPI.AboutDate}, {"DLLFile", oPI.DLLFile}, {"ToolTipText", oPI.ToolTipText},
            {"Logo", oPI.Logo.Size}, {"SortOrder", oPI.SortOrder}, {"Enabled", oPI.Enabled}}
            Console.WriteLine($"{oLine.Key}: {oLine.Value}")
        Next

        Dim oForm As New Form With {.Text = "Stock items", .Size = New Size(420, 360)}
        Dim oTop As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
        If oPI.Enabled Then oTop.Controls.Add(oPI)
        Dim btnSettings As New Button With {.Text = "Settings...", .AutoSize = True}
        AddHandler btnSettings.Click, Sub() oPI.EditSettings()
        oTop.Controls.Add(btnSettings)
        ' The item list is handed to the plug-in before it has data, so the first item is looked up at once.
        oPI.ItemBindingSource = New BindingSource
        oForm.Controls.AddRange({New DataGridView With {.DataSource = oPI.ItemBindingSource, .Dock = DockStyle.Fill, .ReadOnly = True,
                                 .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AllowUserToAddRows = False}, oTop})
        oPI.ItemBindingSource.DataSource = IBS.Main.ApplicationLibrary.fGetDataConnection(False).Items
        CType(oPI, iJ2BasePI).PluginInitialized()
        Application.Run(oForm)
    End Sub

    ''' <summary>Each setting is stored in a file of the working folder; the plug-in's defaults stand in for a missing one.</summary>
    Private Sub SettingsAction(sender As Object, e As PluginSettingsEventArgs)
        Dim SettingsFile As String = $"ContainedIn.{e.SettingName}.xml"
        If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.SetSettings Then
            IO.File.WriteAllText(SettingsFile, e.SettingValue)
        ElseIf IO.File.Exists(SettingsFile) Then
            e.SettingValue = IO.File.ReadAllText(SettingsFile)
        Else
            e.SettingValue = New clsPluginSettings().SerializeToXML
        End If
    End Sub

    Private Sub PropertyGridSettings(sender As Object, e As CancelEventArgs)
        Using oDialog As New Form With {.Text = "Settings", .Size = New Size(360, 300)}
            Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            oDialog.Controls.AddRange({New PropertyGrid With {.SelectedObject = sender, .Dock = DockStyle.Fill}, btnOK, btnCancel})
            oDialog.AcceptButton = btnOK
            oDialog.CancelButton = btnCancel
            If oDialog.ShowDialog() = DialogResult.OK Then e.Cancel = False
        End Using
    End Sub
End Module
