Option Strict On
Option Explicit On



<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")>  _
Public NotInheritable Partial Class FTErrorCounter
    Inherits Global.System.Configuration.ApplicationSettingsBase
    
    Private Shared defaultInstance As FTErrorCounter = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New FTErrorCounter()),FTErrorCounter)
    
    Public Shared ReadOnly Property [Default]() As FTErrorCounter
        Get
            Return defaultInstance
        End Get
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0"),  _
     Global.System.Configuration.SettingsProviderAttribute(GetType(FTErrorCounterProvider))>  _
    Public Property DestinationFolder() As Integer
        Get
            Return CType(Me("DestinationFolder"),Integer)
        End Get
        Set
            Me("DestinationFolder") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0"),  _
     Global.System.Configuration.SettingsProviderAttribute(GetType(FTErrorCounterProvider))>  _
    Public Property ServerLog() As Integer
        Get
            Return CType(Me("ServerLog"),Integer)
        End Get
        Set
            Me("ServerLog") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0"),  _
     Global.System.Configuration.SettingsProviderAttribute(GetType(FTErrorCounterProvider))>  _
    Public Property Activation() As Integer
        Get
            Return CType(Me("Activation"),Integer)
        End Get
        Set
            Me("Activation") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0"),  _
     Global.System.Configuration.SettingsProviderAttribute(GetType(FTErrorCounterProvider))>  _
    Public Property Other() As Integer
        Get
            Return CType(Me("Other"),Integer)
        End Get
        Set
            Me("Other") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0"),  _
     Global.System.Configuration.SettingsProviderAttribute(GetType(FTErrorCounterProvider))>  _
    Public Property ErrorCount() As Integer
        Get
            Return CType(Me("ErrorCount"),Integer)
        End Get
        Set
            Me("ErrorCount") = value
        End Set
    End Property
End Class
