' Stand-in for the host business application's plug-in interfaces (J2BasePI, App_Library, IBSPI),
' which can't be had here: only the members that the plug-in calls.
Imports System.ComponentModel

Namespace J2BasePI
    Public Interface iJ2BasePI
        Sub PluginInitialized()
        ReadOnly Property SortOrder As Byte
        ReadOnly Property AboutAuthor As String
        ReadOnly Property AboutCopyright As String
        ReadOnly Property AboutDescription As String
        ReadOnly Property AboutFullName As String
        ReadOnly Property AboutDate As Date
        ReadOnly Property AboutVersion As Version
        ReadOnly Property DLLFile As String
        ReadOnly Property ToolTipText As String
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As Image
    End Interface

    Public Interface iJ2BaseSettingsPI
        Event PropertyGridSettings As CancelEventHandler
        Event SettingsAction As PluginSettingsEventHandler
        Property enuSettingsType As App_Library.enumPluginSettingsType
        Property GetSuffixName As String
        Sub RaiseSettingAction(ByRef e As PluginSettingsEventArgs)
        Sub EditSettings()
    End Interface

    Public Delegate Sub PluginSettingsEventHandler(sender As Object, e As PluginSettingsEventArgs)

    ''' <summary>A plug-in's request to the host to read or write one of its stored settings.</summary>
    Public Class PluginSettingsEventArgs
        Inherits EventArgs
        Public Enum enumSettingAction
            GetSettings
            SetSettings
        End Enum
        Public Property SettingAction As enumSettingAction
        Public Property Plugin As Object
        Public Property SettingName As String
        Public Property SettingValue As String
    End Class
End Namespace

Namespace App_Library
    Public Enum enumPluginSettingsType
        General
    End Enum
End Namespace

Namespace IBSPI
    Public Interface IIBSPI
        ReadOnly Property Name As String
    End Interface

    ''' <summary>A plug-in shown beside the stock-item screen, which hands it its item list.</summary>
    Public Interface iContainedIn
        Event SetContainedInIcon(sender As Object, e As EventArgs)
        Property ItemBindingSource As BindingSource
    End Interface
End Namespace
