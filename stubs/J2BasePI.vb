' Stand-in for the host program's J2BasePI library: the plug-in interfaces that IxnoNex implements.
Namespace J2BasePI

    Public Interface iJ2AboutPI
        ReadOnly Property AboutAuthor As String
        ReadOnly Property AboutCopyright As String
        ReadOnly Property AboutDescription As String
        ReadOnly Property AboutFullName As String
        ReadOnly Property AboutDate As Date
        ReadOnly Property AboutVersion As Version
        ReadOnly Property DLLFile As String
    End Interface

    Public Interface iJ2UIPlugIn
        ReadOnly Property ContextMenuStrip As ContextMenuStrip
        ReadOnly Property ToolTipText As String
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As Image
        ReadOnly Property Name As String
    End Interface

    Public Interface iJ2BasePI
        Inherits iJ2AboutPI, iJ2UIPlugIn
        Sub PluginInitialized()
        ReadOnly Property SortOrder As Byte
        ReadOnly Property Enabled As Boolean
    End Interface

    Public Interface iJ2BaseSettingsPI
        Event PropertyGridSettings As CancelEventHandler
        Event SettingsAction(sender As iJ2BasePI, e As PluginSettingsEventArgs)
        Property enuSettingsType As App_Library.enumPluginSettingsType
        Property GetSuffixName As String
        Sub EditSettings()
    End Interface

    Public Interface iLogMessages
        Event LogMessage(sender As Object, e As J2.J2EventArg.LogMessageEventArgs)
    End Interface

    ''' <summary>Asks the host to read (GET) or store (SET) a plug-in's settings text.</summary>
    Public Class PluginSettingsEventArgs
        Inherits EventArgs

        Public Enum enumSettingAction
            [GET]
            [SET]
        End Enum

        Public Property SettingAction As enumSettingAction
        Public Property Plugin As iJ2BasePI
        Public Property SettingName As String
        ''' <summary>The settings' XML text.</summary>
        Public Property SettingValue As String
    End Class

End Namespace
