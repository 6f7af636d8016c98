' An example host: loads the plug-in and keeps its settings as files beside this program.
' SmsHost REQUEST.xml sends the request and prints it with its responses; with no argument it opens a window.
Imports System.Windows.Forms
Imports J2BasePI

Module Program
    Sub Main(args As String())
        Dim plugin As New SMS_Gateway_Clickatell_PI.PI
        ' Both handlers are attached before PluginInitialized because the plug-in reads its
        ' settings through SettingsAction, and SettingsTests shows that it throws "Event
        ' 'SettingsAction' is not handled!" when no handler is attached.
        AddHandler plugin.SettingsAction, AddressOf OnSettingsAction
        AddHandler plugin.PropertyGridSettings, AddressOf OnPropertyGridSettings
        CType(plugin, iJ2BasePI).PluginInitialized()
        If args.Length > 0 Then
            Dim sms = XElement.Load(args(0))
            ' SendSMS writes its results into the same element, for example a Response attribute
            ' on each To, so printing the element afterwards shows the request together with its
            ' responses.
            plugin.SendSMS(sms)
            Console.WriteLine(sms)
            Return
        End If
        Dim info As New Label With {.Dock = DockStyle.Fill, .Image = plugin.Logo, .ImageAlign = Drawing.ContentAlignment.TopLeft,
            .Padding = New Padding(24, 0, 0, 0), .ContextMenuStrip = plugin.ContextMenuStrip, .Text = String.Join(vbLf,
            plugin.AboutFullName, plugin.AboutDescription, "Version " & plugin.AboutVersion.ToString, plugin.AboutDate, plugin.AboutAuthor,
            plugin.AboutCopyright, plugin.DLLFile, plugin.UID, "Enabled: " & plugin.Enabled, "Sort order: " & plugin.SortOrder)}
        Call New ToolTip().SetToolTip(info, plugin.ToolTipText)
        Dim window As New Form With {.Text = plugin.Name, .Width = 500, .Height = 250}
        window.Controls.Add(info)
        Application.Run(window)
    End Sub

    Sub OnSettingsAction(sender As Object, e As PluginSettingsEventArgs)
        ' Each setting name maps to its own NAME.xml beside the executable; for example, the name
        ' "General" is kept in General.xml.
        Dim file = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, e.SettingName & ".xml")
        If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.StoreSetting Then
            IO.File.WriteAllText(file, e.SettingValue)
        ElseIf IO.File.Exists(file) Then
            ' A load with no file leaves SettingValue unset, which the plug-in treats as having no
            ' stored settings.
            e.SettingValue = IO.File.ReadAllText(file)
        End If
    End Sub

    Sub OnPropertyGridSettings(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
        Dim dialog As New Form With {.Text = "Settings", .Width = 400, .Height = 450, .AcceptButton = ok, .CancelButton = cancel}
        dialog.Controls.AddRange({New PropertyGrid With {.SelectedObject = sender, .Dock = DockStyle.Fill}, ok, cancel})
        ' The grid edits the sender object in place, so Cancel is what tells the plug-in whether
        ' to keep the edit; closing the window also yields Cancel.
        e.Cancel = dialog.ShowDialog() <> DialogResult.OK
    End Sub
End Module
