Option Strict On
Option Explicit On

<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "12.0.0.0")> _
Partial Friend NotInheritable Class FTErrorCounter
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As FTErrorCounter = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New FTErrorCounter), FTErrorCounter)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region

    Public Shared ReadOnly Property [Default]() As FTErrorCounter
        Get

#If _MyType = "WindowsForms" Then
            If Not addedHandler Then
                SyncLock addedHandlerLockObject
                    If Not addedHandler Then
                        AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                        addedHandler = True
                    End If
                End SyncLock
            End If
#End If
            Return defaultInstance
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0"), _
     Global.System.Configuration.SettingsProviderAttribute(GetType(SafePSTBackup.Settings.FTErrorCounterProvider))> _
    Public Property DestinationFolder() As Integer
        Get
            Return CType(Me("DestinationFolder"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("DestinationFolder") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0"), _
     Global.System.Configuration.SettingsProviderAttribute(GetType(SafePSTBackup.Settings.FTErrorCounterProvider))> _
    Public Property ServerLog() As Integer
        Get
            Return CType(Me("ServerLog"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("ServerLog") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0"), _
     Global.System.Configuration.SettingsProviderAttribute(GetType(SafePSTBackup.Settings.FTErrorCounterProvider))> _
    Public Property Activation() As Integer
        Get
            Return CType(Me("Activation"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Activation") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0"), _
     Global.System.Configuration.SettingsProviderAttribute(GetType(SafePSTBackup.Settings.FTErrorCounterProvider))> _
    Public Property Other() As Integer
        Get
            Return CType(Me("Other"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Other") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0"), _
     Global.System.Configuration.SettingsProviderAttribute(GetType(SafePSTBackup.Settings.FTErrorCounterProvider))> _
    Public Property ErrorCount() As Integer
        Get
            Return CType(Me("ErrorCount"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("ErrorCount") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0"), _
     Global.System.Configuration.SettingsProviderAttribute(GetType(SafePSTBackup.Settings.FTErrorCounterProvider))> _
    Public Property ConnectionSlowLan() As Integer
        Get
            Return CType(Me("ConnectionSlowLan"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("ConnectionSlowLan") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.System.Configuration.DefaultSettingValueAttribute("0"), _
 Global.System.Configuration.SettingsProviderAttribute(GetType(SafePSTBackup.Settings.FTErrorCounterProvider))> _
    Public Property ConnectionSlowWan() As Integer
        Get
            Return CType(Me("ConnectionSlowWan"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("ConnectionSlowWan") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
Global.System.Configuration.DefaultSettingValueAttribute("0"), _
Global.System.Configuration.SettingsProviderAttribute(GetType(SafePSTBackup.Settings.FTErrorCounterProvider))> _
    Public Property ConnectionSlowOther() As Integer
        Get
            Return CType(Me("ConnectionSlowOther"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("ConnectionSlowOther") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
Global.System.Configuration.DefaultSettingValueAttribute("0"), _
Global.System.Configuration.SettingsProviderAttribute(GetType(SafePSTBackup.Settings.FTErrorCounterProvider))> _
    Public Property ConnectionSlowIPRange() As Integer
        Get
            Return CType(Me("ConnectionSlowIPRange"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("ConnectionSlowIPRange") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0"), _
     Global.System.Configuration.SettingsProviderAttribute(GetType(SafePSTBackup.Settings.FTErrorCounterProvider))> _
    Public Property DestinationRequiredSpace() As Integer
        Get
            Return CType(Me("DestinationRequiredSpace"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("DestinationRequiredSpace") = value
        End Set
    End Property
End Class
