' Stand-in for the host program's plug-in interfaces: only the members the plug-in uses.
Namespace IBSPI
    Public Enum enumSMSSendType
        SingleMsgPerReq
        MultipleMsgPerReq
    End Enum

    Public Interface IIBSPI
    End Interface

    Public Interface iSMSGateway
        Sub SendSMS(ByRef xeSMS As XElement)
    End Interface
End Namespace

Namespace App_Library
    Public Enum enumPluginSettingsType
        XML
    End Enum
End Namespace

Namespace J2BasePI
    Public Interface iJ2BasePI
        Sub PluginInitialized()
        ReadOnly Property SortOrder As Byte
        ReadOnly Property Enabled As Boolean
    End Interface

    Public Delegate Sub PluginSettingsEventHandler(sender As Object, e As PluginSettingsEventArgs)

    Public Class PluginSettingsEventArgs
        Inherits EventArgs
        Public Enum enumSettingAction
            LoadSetting
            StoreSetting
        End Enum
        Public Property SettingAction As enumSettingAction
        Public Property Plugin As Object
        Public Property SettingName As String
        ''' <summary>The setting as XML text; Nothing when none is stored.</summary>
        Public Property SettingValue As String
    End Class

    Public Interface iJ2BaseSettingsPI
        Event PropertyGridSettings As System.ComponentModel.CancelEventHandler
        Event SettingsAction As PluginSettingsEventHandler
        Property enuSettingsType As App_Library.enumPluginSettingsType
        Property GetSuffixName As String
        Sub RaiseSettingAction(ByRef e As PluginSettingsEventArgs)
        Sub EditSettings()
    End Interface

    Public Interface iUserControl
        ReadOnly Property AboutAuthor As String
        ReadOnly Property AboutCopyright As String
        ReadOnly Property AboutDescription As String
        ReadOnly Property AboutFullName As String
        ReadOnly Property AboutDate As Date
        ReadOnly Property AboutVersion As Version
        ReadOnly Property DLLFile As String
        ReadOnly Property ContextMenuStrip As System.Windows.Forms.ContextMenuStrip
        ReadOnly Property ToolTipText As String
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As System.Drawing.Image
        ReadOnly Property Name As String
    End Interface
End Namespace
