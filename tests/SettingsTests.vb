Imports J2BasePI
Imports SMS_Gateway_Clickatell_PI
Imports Xunit

''' <summary>Plays the host's part: keeps each setting by name and answers SettingsAction.</summary>
Public Class TestHost
    ''' <summary>
    ''' The handler is added in the constructor, before any test code can make the plug-in read its
    ''' settings.
    ''' </summary>
    Public ReadOnly Plugin As New PI
    Public ReadOnly Stored As New Dictionary(Of String, String)

    Public Sub New(Optional settings As clsPluginSettings = Nothing)
        ' Settings are stored under "General", the name that the plug-in loads and that the tests
        ' read back.
        If settings IsNot Nothing Then Stored("General") = settings.SerializeToXML()
        AddHandler Plugin.SettingsAction, Sub(sender, e)
                                              If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.StoreSetting Then
                                                  Stored(e.SettingName) = e.SettingValue
                                              ElseIf Stored.ContainsKey(e.SettingName) Then
                                                  ' An unknown name leaves SettingValue as Nothing,
                                                  ' just as a host with nothing stored would.
                                                  e.SettingValue = Stored(e.SettingName)
                                              End If
                                          End Sub
    End Sub
End Class

Public Class SettingsTests
    <Fact>
    Public Sub SettingsMenuEditsAndOkStores()
        Dim host As New TestHost(New clsPluginSettings With {.UserName = "ann"})
        AddHandler host.Plugin.PropertyGridSettings, Sub(sender, e)
                                                         ' The plug-in passes its settings object as the
                                                         ' sender; this handler edits it in place in place of
                                                         ' the property-grid dialog.
                                                         CType(sender, clsPluginSettings).UserName = "bob"
                                                         e.Cancel = False
                                                     End Sub
        ' Single fails if there is no item labelled "Settings" or more than one, so this also pins
        ' the menu text; PerformClick raises Click as a user's click would.
        host.Plugin.ContextMenuStrip.Items.Cast(Of Windows.Forms.ToolStripItem).Single(Function(i) i.Text = "Settings").PerformClick()
        Assert.Equal("bob", clsPluginSettings.DeserializeFromXML(host.Stored("General")).UserName)
    End Sub

    <Fact>
    Public Sub CancelStoresNothing()
        Dim host As New TestHost(New clsPluginSettings With {.UserName = "ann"})
        Dim before = host.Stored("General")
        ' This handler never sets e.Cancel, so the test passes only if the plug-in raises the
        ' event with Cancel already True, making an untouched dialog count as cancelled.
        AddHandler host.Plugin.PropertyGridSettings, Sub(sender, e) CType(sender, clsPluginSettings).UserName = "bob"
        host.Plugin.EditSettings()
        ' Assert.Same checks reference identity, so the stored text must not be rewritten at all,
        ' not even with equal content.
        Assert.Same(before, host.Stored("General"))
    End Sub

    <Fact>
    Public Sub EnabledAndSortOrderComeFromStoredSettings()
        Dim host As New TestHost(New clsPluginSettings With {.Enabled = True, .SortOrder = 7})
        ' Enabled and SortOrder come from the stored settings, which are loaded through
        ' SettingsAction.
        Assert.True(host.Plugin.Enabled)
        Assert.Equal(7, host.Plugin.SortOrder)
    End Sub

    <Fact>
    Public Sub LogoLoads()
        ' Checking the width of 16 pixels shows that the logo image was actually loaded.
        Assert.Equal(16, New PI().Logo.Width)
    End Sub

    <Fact>
    Public Sub NoStoredSettings()
        Dim host As New TestHost
        Dim shown = False
        AddHandler host.Plugin.PropertyGridSettings, Sub(sender, e) shown = True
        host.Plugin.EditSettings()
        ' With nothing stored, EditSettings returns without raising PropertyGridSettings and
        ' stores nothing, while reading Enabled or sending throws a plain Exception.
        Assert.False(shown)
        Assert.Empty(host.Stored)
        Assert.Throws(Of Exception)(Function() host.Plugin.Enabled)
        Assert.Throws(Of Exception)(Sub() host.Plugin.SendSMS(<SMS SendType="SingleMsgPerReq" Message="hi"/>))
    End Sub

    <Fact>
    Public Sub SettingsActionNotHandled()
        ' A PI with no SettingsAction handler throws as soon as SortOrder is read, with exactly
        ' this message.
        Dim ex = Assert.Throws(Of Exception)(Function() New PI().SortOrder)
        Assert.Equal("Event 'SettingsAction' is not handled!", ex.Message)
    End Sub
End Class
