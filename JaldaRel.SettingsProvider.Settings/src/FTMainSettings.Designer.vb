Option Strict On
Option Explicit On



<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")>  _
Public NotInheritable Partial Class FTMainSettings
    Inherits Global.System.Configuration.ApplicationSettingsBase
    
    Private Shared defaultInstance As FTMainSettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New FTMainSettings()),FTMainSettings)
    
    Public Shared ReadOnly Property [Default]() As FTMainSettings
        Get
            Return defaultInstance
        End Get
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property DestinationPath() As String
        Get
            Return CType(Me("DestinationPath"),String)
        End Get
        Set
            Me("DestinationPath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property SourcePath() As String
        Get
            Return CType(Me("SourcePath"),String)
        End Get
        Set
            Me("SourcePath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("<?xml version=""1.0"" encoding=""utf-16""?>" & Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&"<ArrayOfString xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" />")>  _
    Public Property OSTToConvert() As Global.System.Collections.Specialized.StringCollection
        Get
            Return CType(Me("OSTToConvert"),Global.System.Collections.Specialized.StringCollection)
        End Get
        Set
            Me("OSTToConvert") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property SyncInterval() As Integer
        Get
            Return CType(Me("SyncInterval"),Integer)
        End Get
        Set
            Me("SyncInterval") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property SyncIntervalMinutes() As Integer
        Get
            Return CType(Me("SyncIntervalMinutes"),Integer)
        End Get
        Set
            Me("SyncIntervalMinutes") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property ActivationCode() As String
        Get
            Return CType(Me("ActivationCode"),String)
        End Get
        Set
            Me("ActivationCode") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property DetailLogPath() As String
        Get
            Return CType(Me("DetailLogPath"),String)
        End Get
        Set
            Me("DetailLogPath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property ServerLogPath() As String
        Get
            Return CType(Me("ServerLogPath"),String)
        End Get
        Set
            Me("ServerLogPath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property StartWithWindows() As Boolean
        Get
            Return CType(Me("StartWithWindows"),Boolean)
        End Get
        Set
            Me("StartWithWindows") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property HideGUI() As Boolean
        Get
            Return CType(Me("HideGUI"),Boolean)
        End Get
        Set
            Me("HideGUI") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property DestinationFolderCheckInterval() As Integer
        Get
            Return CType(Me("DestinationFolderCheckInterval"),Integer)
        End Get
        Set
            Me("DestinationFolderCheckInterval") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property DestinationFolderCheck() As Boolean
        Get
            Return CType(Me("DestinationFolderCheck"),Boolean)
        End Get
        Set
            Me("DestinationFolderCheck") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property SyncStartTime() As String
        Get
            Return CType(Me("SyncStartTime"),String)
        End Get
        Set
            Me("SyncStartTime") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
    Public Property FailuresLimit() As Integer
        Get
            Return CType(Me("FailuresLimit"),Integer)
        End Get
        Set
            Me("FailuresLimit") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property AdminEmail() As String
        Get
            Return CType(Me("AdminEmail"),String)
        End Get
        Set
            Me("AdminEmail") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property DelayWhenStartedWithWindows() As Integer
        Get
            Return CType(Me("DelayWhenStartedWithWindows"),Integer)
        End Get
        Set
            Me("DelayWhenStartedWithWindows") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property SkipNonLocalOSTs() As Boolean
        Get
            Return CType(Me("SkipNonLocalOSTs"),Boolean)
        End Get
        Set
            Me("SkipNonLocalOSTs") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property PasswordMode() As String
        Get
            Return CType(Me("PasswordMode"),String)
        End Get
        Set
            Me("PasswordMode") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("<?xml version=""1.0"" encoding=""utf-16""?>" & Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&"<ArrayOfString xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" />")>  _
    Public Property SkipFolders() As Global.System.Collections.Specialized.StringCollection
        Get
            Return CType(Me("SkipFolders"),Global.System.Collections.Specialized.StringCollection)
        End Get
        Set
            Me("SkipFolders") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property DeleteDeletedItems() As Boolean
        Get
            Return CType(Me("DeleteDeletedItems"),Boolean)
        End Get
        Set
            Me("DeleteDeletedItems") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property DeleteDeletedFolders() As Boolean
        Get
            Return CType(Me("DeleteDeletedFolders"),Boolean)
        End Get
        Set
            Me("DeleteDeletedFolders") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property DeleteDeletedPSTFiles() As Boolean
        Get
            Return CType(Me("DeleteDeletedPSTFiles"),Boolean)
        End Get
        Set
            Me("DeleteDeletedPSTFiles") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property CreateDestinationPath() As Boolean
        Get
            Return CType(Me("CreateDestinationPath"),Boolean)
        End Get
        Set
            Me("CreateDestinationPath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property CreatePST() As Boolean
        Get
            Return CType(Me("CreatePST"),Boolean)
        End Get
        Set
            Me("CreatePST") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
    Public Property TruncateLogsWhenExceed() As Long
        Get
            Return CType(Me("TruncateLogsWhenExceed"),Long)
        End Get
        Set
            Me("TruncateLogsWhenExceed") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("30")>  _
    Public Property TruncateLogsTo() As Long
        Get
            Return CType(Me("TruncateLogsTo"),Long)
        End Get
        Set
            Me("TruncateLogsTo") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property SyncCustomForms() As Boolean
        Get
            Return CType(Me("SyncCustomForms"),Boolean)
        End Get
        Set
            Me("SyncCustomForms") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property SyncPrivateItems() As Boolean
        Get
            Return CType(Me("SyncPrivateItems"),Boolean)
        End Get
        Set
            Me("SyncPrivateItems") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property SyncInLastMonths() As Integer
        Get
            Return CType(Me("SyncInLastMonths"),Integer)
        End Get
        Set
            Me("SyncInLastMonths") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property SyncInLastMonthsCalendar() As Integer
        Get
            Return CType(Me("SyncInLastMonthsCalendar"),Integer)
        End Get
        Set
            Me("SyncInLastMonthsCalendar") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property SyncInLastMonthsTasks() As Integer
        Get
            Return CType(Me("SyncInLastMonthsTasks"),Integer)
        End Get
        Set
            Me("SyncInLastMonthsTasks") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property SyncInLastMonthsJournal() As Integer
        Get
            Return CType(Me("SyncInLastMonthsJournal"),Integer)
        End Get
        Set
            Me("SyncInLastMonthsJournal") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property SyncInLastMonthsMails() As Integer
        Get
            Return CType(Me("SyncInLastMonthsMails"),Integer)
        End Get
        Set
            Me("SyncInLastMonthsMails") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ConnectToOutlook() As Boolean
        Get
            Return CType(Me("ConnectToOutlook"),Boolean)
        End Get
        Set
            Me("ConnectToOutlook") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ScanProfile() As Boolean
        Get
            Return CType(Me("ScanProfile"),Boolean)
        End Get
        Set
            Me("ScanProfile") = value
        End Set
    End Property
End Class
