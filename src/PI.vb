' Plugin that sends SMS batches through an SMS push web service and gives the host its about data,
' context menu and settings. It never reads settings itself. Each load or store raises the
' SettingsAction event, keyed by the setting name "General", and the host's handler returns XML
' that is deserialized into clsPluginSettings. SendSMS reloads settings on every call. SortOrder
' and Enabled go through GetSettings, which caches them in the _Settings field. EditSettings shows
' the settings via the PropertyGridSettings event, stores them when accepted and refreshes that
' cache.
Imports NORVORA
Imports IBSPI
Imports J2BasePI
Imports System.Windows.Forms

Public Class PI
    Implements IBSPI.iSMSGateway, J2BasePI.iJ2BasePI, IBSPI.IIBSPI, J2BasePI.iJ2BaseSettingsPI, J2BasePI.iUserControl

#Region "SMS Gateway"
    ''' <summary>
    ''' Expects a root element with SendType and Message attributes and one child per recipient
    ''' carrying a Mobile attribute; a missing attribute ends in a NullReferenceException. Children
    ''' are changed in place: Mobile may be rewritten and a Response attribute holding the server's
    ''' reply is added, so the caller reads results from the same XML.
    ''' </summary>
    Public Sub SendSMS(ByRef xeSMS As XElement) Implements IBSPI.iSMSGateway.SendSMS
        'Get Setting
        Dim _Settings As clsPluginSettings = Nothing
        ' This local _Settings hides the cached field of the same name, so each send fetches
        ' settings from the host again and ignores the cache.
        Dim SettingArgs As New PluginSettingsEventArgs With {.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.LoadSetting,
                                                             .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(SettingArgs)
        If SettingArgs.SettingValue IsNot Nothing Then _Settings = clsPluginSettings.DeserializeFromXML(SettingArgs.SettingValue)
        'check _Settings
        If _Settings Is Nothing Then Throw New Exception("Settings values could not be deserialized!")
        'prepare message (for all messages)
        Dim enuSendType As enumSMSSendType = [Enum].Parse(GetType(enumSMSSendType), xeSMS.Attribute("SendType").Value)
        Dim strMessage As String = xeSMS.Attribute("Message").Value
        'Send Message
        Dim EndAddr As New System.ServiceModel.EndpointAddress(_Settings.ServiceAddress)
        ' If the auth reply is empty or doesn't start with "OK", nothing is sent and an exception
        ' carries the reply.
        Using cMsg As New ClickatellProxy.PushServerWSPortTypeClient(New System.ServiceModel.BasicHttpBinding(System.ServiceModel.BasicHttpSecurityMode.Transport), EndAddr)
            'get SessionID
            Dim strSessionID As String = cMsg.auth(_Settings.APIID, _Settings.UserName, _Settings.Password)
            'check auth result
            If Not strSessionID.IsNullOrEmpty() AndAlso strSessionID.StartsWith("OK", StringComparison.InvariantCultureIgnoreCase) Then
                'SessionID was true
                strSessionID = strSessionID.Split(":")(1) ' Session ID is 'OK: <SessionID>', so we need to get only the Session ID Value
                Dim arrMsgReturn As String() = {}
                'veryfiy or correct mobile numbers
                For Each xeMsg As XElement In xeSMS.Elements
                    Dim strMobileNumber As String = xeMsg.Attribute("Mobile").Value
                    ' A number whose length equals the configured local length is taken as local
                    ' and gets the country code prefixed; with length 9 and code 41, "791234567"
                    ' becomes "41791234567". Numbers of any other length are sent as given.
                    If strMobileNumber.Length = _Settings.LocalMobileNumberLength Then _
                        xeMsg.Attribute("Mobile").SetValue(_Settings.LocalCountryCode.ToString & strMobileNumber)
                Next
                'send messages
                Select Case enuSendType
                    ' One request per group carries all of that group's numbers with the same
                    ' shared text; VS_ placeholders are not filled in this mode.
                    Case enumSMSSendType.MultipleMsgPerReq
                        'split messagees into groups
                        For Each xeGroup As IEnumerable(Of XElement) In xeSMS.Elements.SplitEnumerable(_Settings.SplitIntoSubGroupSize)
                            ' The trailing zeros and empty strings fill the remaining parameters
                            ' of the proxy's sendmsg signature.
                            arrMsgReturn = cMsg.sendmsg(strSessionID, _Settings.APIID, _Settings.UserName, _Settings.Password,
                                                        xeGroup.Select(Function(n) n.Attribute("Mobile").Value).ToArray(), _Settings.From, strMessage,
                                                        0, 0, 0, 0, 0, 0, 0, 0, 0, String.Empty, 0, String.Empty, String.Empty, String.Empty, 0)
                            'check if there are enough data from server to add response to XElements
                            If xeGroup.Count = arrMsgReturn.Count Then
                                ' Replies are matched to recipients by position; when the reply
                                ' count differs from the group size, no element in that group gets
                                ' a Response attribute.
                                For i = 0 To xeGroup.Count - 1
                                    xeGroup(i).Add(New XAttribute("Response", arrMsgReturn(i)))
                                Next
                            End If
                        Next
                    ' One request per recipient, so each text can be personalised.
                    Case enumSMSSendType.SingleMsgPerReq
                        For i As Integer = 0 To xeSMS.Elements.Count - 1
                            Dim xeMsg As XElement = xeSMS.Elements()(i)
                            ' Attributes named VS_<key>, prefix matched in any case, supply
                            ' placeholder values: VS_Name="Ann" turns "Hi %Name%" into "Hi Ann".
                            ' The replacement itself is case-sensitive, so "%name%" would stay.
                            Dim lstAttr As List(Of XAttribute) = xeMsg.Attributes.
                                Where(Function(a) a.Name.LocalName.StartsWith("VS_", StringComparison.InvariantCultureIgnoreCase)).ToList
                            Dim strMessageNew As String = strMessage
                            For Each xaMsg As XAttribute In lstAttr
                                strMessageNew = strMessageNew.Replace("%{0}%".FormatWith(xaMsg.Name.LocalName.Substring(3)), xaMsg.Value)
                            Next
                            arrMsgReturn = cMsg.sendmsg(strSessionID, _Settings.APIID, _Settings.UserName, _Settings.Password,
                                                        {xeMsg.Attribute("Mobile").Value}, _Settings.From, strMessageNew,
                                                        0, 0, 0, 0, 0, 0, 0, 0, 0, String.Empty, 0, String.Empty, String.Empty, String.Empty, 0)
                            'check if there are enough data from server to add response to XElement
                            If arrMsgReturn.Count = 1 Then xeMsg.Add(New XAttribute("Response", arrMsgReturn(0)))
                        Next
                    Case Else
                        ' Any other value parsed from SendType lands here, after authentication
                        ' has already succeeded.
                        Throw New NotImplementedException("SMS Send Type '{0}' it not yet implemented in Clickatel.SendSMS!".FormatWith([Enum].GetName(GetType(enumSMSSendType), enuSendType)))
                End Select
            Else
                Throw New Exception("Clickatell authentication failed: '{0}'!".FormatWith(strSessionID))
            End If
        End Using
    End Sub
#End Region

#Region "JPI"
    Private Sub PluginInitialized() Implements iJ2BasePI.PluginInitialized
    End Sub

    Public ReadOnly Property SortOrder As Byte Implements iJ2BasePI.SortOrder
        Get
            ' Loaded once and cached; a save from EditSettings replaces the cache.
            GetSettings()
            ' With no stored settings GetSettings throws, so reading SortOrder fails as well.
            Return _Settings.SortOrder
        End Get
    End Property
#End Region

#Region "JSettingsPI"
    Public ReadOnly Property Enabled As Boolean Implements iJ2BasePI.Enabled
        Get
            GetSettings()
            ' Same load path as SortOrder, so Enabled also throws when the host has nothing
            ' stored.
            Return _Settings.Enabled
        End Get
    End Property
#End Region

#Region "JUIPI"
    Public ReadOnly Property AboutAuthor As String Implements iUserControl.AboutAuthor
        Get
            Return "NORVORA Limited"
        End Get
    End Property

    Public ReadOnly Property AboutCopyright As String Implements iUserControl.AboutCopyright
        Get
            Return "© NORVORA Limited"
        End Get
    End Property

    Public ReadOnly Property AboutDescription As String Implements iUserControl.AboutDescription
        Get
            Return "Send SMS messages using Clickatell APIs"
        End Get
    End Property

    Public ReadOnly Property AboutFullName As String Implements iUserControl.AboutFullName
        Get
            Return "Clickatell SMS Gateway"
        End Get
    End Property

    Public ReadOnly Property AboutDate As Date Implements iUserControl.AboutDate
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.LastWriteTime
        End Get
    End Property

    Public ReadOnly Property AboutVersion As Version Implements iUserControl.AboutVersion
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.AssemblyVersion
        End Get
    End Property

    Public ReadOnly Property DLLFile As String Implements iUserControl.DLLFile
        Get
            ' Full path of the file the plugin assembly was loaded from.
            Return New IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FullName
        End Get
    End Property

    Private _ContextMenuStrip As System.Windows.Forms.ContextMenuStrip = Nothing
    ''' <summary>
    ''' Built on first read and reused afterwards; its single Settings item runs EditSettings.
    ''' </summary>
    Public ReadOnly Property ContextMenuStrip As System.Windows.Forms.ContextMenuStrip Implements iUserControl.ContextMenuStrip
        Get
            If _ContextMenuStrip Is Nothing Then
                _ContextMenuStrip = New System.Windows.Forms.ContextMenuStrip
                _ContextMenuStrip.Items.Add("Settings", Nothing, Sub() EditSettings())
            End If
            Return _ContextMenuStrip
        End Get
    End Property

    Public ReadOnly Property ToolTipText As String Implements iUserControl.ToolTipText
        Get
            Return "Clickatell SMS Gateway"
        End Get
    End Property

    Public ReadOnly Property UID As System.Guid Implements iUserControl.UID
        Get
            ' A constant value, so the host sees the same identifier on every call and every run.
            Return New Guid("ec02c4d1-6fbf-4380-a4f7-22ff7c2716a6")
        End Get
    End Property

    Public ReadOnly Property Logo As System.Drawing.Image Implements iUserControl.Logo
        Get
            Return My.Resources.Clickatell
        End Get
    End Property

    Public ReadOnly Property Name As String Implements iUserControl.Name
        Get
            Return "Clickatell SMS Gateway"
        End Get
    End Property
#End Region

#Region "JPSPI"
    Public Event PropertyGridSettings As System.ComponentModel.CancelEventHandler Implements iJ2BaseSettingsPI.PropertyGridSettings

    Public Event SettingsAction As PluginSettingsEventHandler Implements iJ2BaseSettingsPI.SettingsAction

    Public Property enuSettingsType As App_Library.enumPluginSettingsType Implements iJ2BaseSettingsPI.enuSettingsType

    Public Property GetSuffixName As String = "" Implements iJ2BaseSettingsPI.GetSuffixName

    Friend Sub RaiseSettingAction(ByRef e As J2BasePI.PluginSettingsEventArgs) Implements iJ2BaseSettingsPI.RaiseSettingAction
        ' A host subscriber is required; without one, every settings load or store throws, and
        ' with it SendSMS, SortOrder, Enabled and EditSettings.
        If SettingsActionEvent IsNot Nothing Then RaiseEvent SettingsAction(Me, e) Else Throw New Exception("Event 'SettingsAction' is not handled!")
    End Sub

    ''' <summary>
    ''' Filled by GetSettings on first need and replaced by EditSettings after a save; SendSMS never
    ''' reads it.
    ''' </summary>
    Private _Settings As clsPluginSettings = Nothing

    ''' <summary>
    ''' Loads the stored "General" settings, lets a host handler edit them, and writes them back
    ''' only when the handler confirms.
    ''' </summary>
    Public Sub EditSettings() Implements iJ2BaseSettingsPI.EditSettings
        Dim _PluginSettings As clsPluginSettings = Nothing
        Dim SettingArgs As New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.LoadSetting,
                                                             .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(SettingArgs)
        ' Unlike GetSettings, a missing stored value quietly ends the edit instead of throwing.
        If SettingArgs.SettingValue Is Nothing Then Exit Sub
        _PluginSettings = clsPluginSettings.DeserializeFromXML(SettingArgs.SettingValue)

        'Show Property Grid
        Dim CancelArgs As New System.ComponentModel.CancelEventArgs With {.Cancel = True}
        ' The settings object is passed as the sender. Cancel starts as True, so a handler must
        ' set it to False for a save to happen; with no handler, nothing is stored.
        RaiseEvent PropertyGridSettings(_PluginSettings, CancelArgs)
        If CancelArgs.Cancel = True Then Exit Sub
        'Save Settings
        SettingArgs.SettingValue = _PluginSettings.SerializeToXML()
        ' The same event args are reused, now carrying the serialized XML and the store action.
        SettingArgs.SettingAction = PluginSettingsEventArgs.enumSettingAction.StoreSetting
        RaiseSettingAction(SettingArgs)
        ' The cache changes only after the store event returns, so a handler that throws leaves
        ' the old cached values in place.
        _Settings = _PluginSettings
    End Sub

    ''' <summary>
    ''' Loads at most once; while the cache is set, later calls return at once, so settings stored
    ''' by anything other than EditSettings are not seen.
    ''' </summary>
    Private Sub GetSettings()
        If _Settings Is Nothing Then
            Dim SettingArgs As New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.LoadSetting,
                                                                 .Plugin = Me, .SettingName = "General"}
            RaiseSettingAction(SettingArgs)
            If SettingArgs.SettingValue IsNot Nothing Then
                _Settings = clsPluginSettings.DeserializeFromXML(SettingArgs.SettingValue)
            Else
                Throw New Exception("Could not get Settigns for this Plugin!")
            End If
        End If
    End Sub
#End Region

End Class
