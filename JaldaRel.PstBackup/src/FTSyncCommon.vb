' Gathers helpers used across synchronization: logging setup, activation state and error
' reporting, progress-bar arithmetic, COM reference release, and registry-driven switches. An
' instance takes a product short name, a settings provider and an OST manager. It creates the main
' synchronizer lazily, passing itself along. The settings, the activation error, StartImmediately
' and Synchronizing are Shared, so the most recently constructed instance decides which settings
' the shared methods read. oLib4Team must be assigned before ActivationState is called; otherwise
' the call fails and reports Invalid.
Imports System.IO
Imports System.Runtime.InteropServices
Imports JaldaRel.Helpers
Imports JaldaRel.Licensing.Wrapper
Imports JaldaRel.Log
Imports JaldaRel.Texts
Imports JaldaRel.PstBackup.Data.Enums
Imports JaldaRel.PstBackup.Synchronization
Imports JaldaRel.PstBackup.Data
Imports JaldaRel.SettingsProvider
Imports Ost2Pst.Interfaces


Public Class FTSyncCommon

    Public Shared oLib4Team As CLib4Team
    Public Shared ThreadSleepTime As Integer = 10
    Public Shared NoGC As Boolean = False

    Public SyncResultRecieved As Boolean = False
    Public SyncStatus As FtSyncStatus
    Public SyncErrors As FTSyncErrors
    Public SyncScheduledResult As Boolean
    Private Shared ActivationError As ActivationErrorStatus
    Private _logFolder As String
    Private WithEvents _mainSynchronizer As FTMainSync
    Private ReadOnly _ostManager As IOstManager
    Private Shared _settings As Settings.FTSettingsProvider
    Private Shared _startImmediately As Boolean = False
    Public Shared Synchronizing As Boolean = False
    Private ReadOnly _productShortName As String = "Ost2"


    ''' <summary>
    ''' _settings is Shared, so constructing another instance replaces the provider seen by
    ''' GetActivationCode and by every existing instance.
    ''' </summary>
    Public Sub New(ByVal productShortName As String, ByVal settings As Settings.FTSettingsProvider, ByRef ostManager As IOstManager)
        _productShortName = productShortName
        _settings = settings
        _ostManager = ostManager
    End Sub

    Public Shared Property StartImmediately() As Boolean
        Get
            Return _startImmediately
        End Get
        Set(ByVal value As Boolean)
            _startImmediately = value
        End Set
    End Property

    Public ReadOnly Property IsBusy() As Boolean
        Get
            ' IsBusy is False until a main synchronizer exists; after that it mirrors the Shared
            ' Synchronizing flag.
            If _mainSynchronizer Is Nothing Then Return False

            Return Synchronizing
        End Get
    End Property

    Public Property MainSynchronizer() As FTMainSync
        Get
            ' The synchronizer is created on first read with this instance as its owner. Later
            ' reads return that same object unless the setter replaces it.
            If _mainSynchronizer Is Nothing Then
                _mainSynchronizer = New FTMainSync(ProductShortName, Me, _settings, _ostManager)
            End If
            Return _mainSynchronizer
        End Get
        Set(ByVal value As FTMainSync)
            _mainSynchronizer = value
        End Set
    End Property

    Private ReadOnly Property ProductShortName() As String
        Get
            Return _productShortName
        End Get
    End Property

    Public Shared Sub ResetErrorCounter(ByRef counter As Integer)
        counter = 0
    End Sub

    ''' <summary>
    ''' Maps processedItems/allItems onto the range startPosition..endPosition and returns True only
    ''' when the bar should advance, writing the new value back through ByRef. Example: 50 of 200
    ''' items with range 10 to 90 gives 80*50/200 = 20, so the target is 30; a stored value of 25
    ''' becomes 30 and the call returns True, while a stored value of 30 or more returns False.
    ''' </summary>
    Public Shared Function CalculateProgressBarValue(ByVal allItems As Long, ByVal processedItems As Long, ByVal startPosition As Integer, ByVal endPosition As Integer, ByRef lastPrgValue As Integer) As Boolean
        Try
            If processedItems > allItems Then Return False

            ' The / operator divides as Double and CInt rounds to the nearest integer, with halves
            ' going to the even value. Zero items with nothing processed gives a non-numeric
            ' quotient; its conversion fails, the failure is logged, and the call returns False.
            Dim valueToAdd As Integer = CInt(((endPosition - startPosition) * processedItems) / allItems)
            If lastPrgValue >= startPosition + valueToAdd Then Return False

            lastPrgValue = startPosition + valueToAdd
            Return True
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Calls Marshal.ReleaseComObject until the wrapper's count reaches zero and ignores any
    ''' failure. The caller's variable is always cleared through ByRef, so the object must not be
    ''' used afterwards.
    ''' </summary>
    Public Shared Sub ReleaseComObject(ByRef reference As Object)
        Try
            If reference Is Nothing Then Return
            If Marshal.IsComObject(reference) Then
                While Marshal.ReleaseComObject(reference) > 0
                End While
            End If
        Catch
        Finally
            reference = Nothing
        End Try
    End Sub

    Public Shared Sub PerformanceOutput(ByVal message As String)
    End Sub

    ''' <summary>
    ''' Get the activation code. If "encrypted" default true, return encoded code
    ''' </summary>
    Public Shared Function GetActivationCode(Optional ByVal encrypted As Boolean = True) As String
        ' An unset or empty ActivationCode setting gives an empty string in both modes. Any
        ' exception, including a failure during encryption, is logged and also gives an empty
        ' string.
        Try
            Dim code As String = String.Empty

            If Not String.IsNullOrEmpty(CStr(_settings(OstToPstSettings.ActivationCode.ToString()).Value)) Then
                If encrypted Then
                    code = FTEncryption.EncryptActCode(CStr(_settings(OstToPstSettings.ActivationCode.ToString()).Value))
                Else
                    code = CStr(_settings(OstToPstSettings.ActivationCode.ToString()).Value)
                End If
            End If

            Return code
        Catch ex As Exception
            FTLog.Error(ex.Message)
            Return String.Empty
        End Try
    End Function

    Public Sub IncreaseErrorCounter(ByRef errorCounter As Integer, ByVal errorText As String)
        Try
            ' The counter is incremented only while it is below the DefaultValue of the
            ' FailuresLimit setting, so it stays capped at that limit. A failure reading or
            ' converting the limit leaves the counter unchanged.
            Dim limit As Integer = CInt(_settings(OstToPstSettings.FailuresLimit.ToString()).DefaultValue)

            If errorCounter < limit Then
                errorCounter += 1
            End If
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub

    Public Sub ConfigureLocalLog()
        ' Logs go under the roaming application data folder, in a fixed vendor directory and then
        ' the product's Logs subfolder. The log name is the product name followed by _Free.
        _logFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex")
        _logFolder = Path.Combine(_logFolder, ProductShortName & "\Logs")
        FTLog.Configure(_logFolder, ProductShortName & "_Free")
        Try
            Dim value As Object = 0
            ' Debug logging turns on only when DebugLog under the product key in the current-user
            ' hive equals 1. A missing value keeps the initial 0, and any read or conversion error
            ' is ignored.
            RegistryHelper.ReadRegistryValue(RegistryHelper.CurrentUser, "Software\braveBex\" & ProductShortName, "DebugLog", value)
            If CInt(value) = 1 Then
                FTLog.ConfigureDebug(_logFolder)
            End If
        Catch
        End Try
    End Sub

    Public Sub ConfigureServerLog()
        FTLog.ConfigureServerListener(CStr(_settings(OstToPstSettings.ServerLogPath.ToString()).Value), ProductShortName, False)
    End Sub

    Public Function UseIndexingThread() As Boolean
        Const returnValueDefault As Integer = 1
        Dim returnValue As Object = returnValueDefault
        Try
            ' UseIndexingThread returns False only when the IndexingThread value exists and is not
            ' 1. A missing value or any error falls through to True.
            If RegistryHelper.ReadRegistryValue(RegistryHelper.CurrentUser, "Software\braveBex\" & ProductShortName, _
                                                "IndexingThread", returnValue) Then
                If CInt(returnValue) = 1 Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch
        End Try

        Return True
    End Function

    Public Function ActivationState() As ActivationStatus
        Dim iRest As Integer = -100
        Try
            ' GetRest results map as follows: 0 gives Activated, any positive value gives Trial,
            ' -2 gives Missing, and anything else or an exception gives Invalid.
            iRest = oLib4Team.GetRest()
            If iRest = 0 Then Return ActivationStatus.Activated
            If iRest > 0 Then Return ActivationStatus.Trial

            If iRest = -2 Then
                Return ActivationStatus.Missing
            End If
            Return ActivationStatus.Invalid
        Catch ex As Exception
            FTLog.Error(ex.Message)
            Return ActivationStatus.Invalid
        End Try
    End Function

    Public Sub SetActivationError()
        SetActivationError(Nothing)
    End Sub

    Public Sub SetActivationError(ByVal message As String)
        Try
            ' Once TrialExpired or Error has been recorded as the activation error, later calls
            ' return without logging again.
            If ActivationError = ActivationErrorStatus.TrialExpired Or ActivationError = ActivationErrorStatus.Error Then
                Return
            End If
            ConfigureServerLog()

            Dim errorMessage As String
            ' With a message, the text goes to the server log, then to the local log together with
            ' the installation ID, and the activation counter is raised and saved. ActivationError
            ' is left unchanged on this path.
            If Not String.IsNullOrEmpty(message) Then
                errorMessage = String.Format(message)

                FTLog.ServerError(errorMessage, CStr(_settings(OstToPstSettings.ServerLogPath.ToString()).Value), FTMainSync._scheduledSync)
                errorMessage = String.Format(LogTexts.Errors_Act1, errorMessage, GetInstallationID())
                FTLog.Error(errorMessage)
                Me.IncreaseErrorCounter(Settings.FTErrorCounter.Default.Activation, errorMessage)
                Settings.FTErrorCounter.Default.Save()
                Return
            Else
                ' Without a message, the code always comes back as -100, so the description uses
                ' the Errors_ActErrCode4 text.
                ActivationError = GetActivationErrorCode()
                Dim errorText As String = GetActivationErrorDescription(ActivationError)

                errorText = String.Format(LogTexts.Errors_Act2, errorText)
                FTLog.ServerError(errorText, CStr(_settings(OstToPstSettings.ServerLogPath.ToString()).Value), FTMainSync._scheduledSync)
                errorText = String.Format(LogTexts.Errors_Act1, errorText, GetInstallationID())

                FTLog.Error(errorText)
                Me.IncreaseErrorCounter(Settings.FTErrorCounter.Default.Activation, errorText)
                Settings.FTErrorCounter.Default.Save()
            End If
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub

    Private Shared Function GetActivationErrorDescription(ByVal errorCode As ActivationErrorStatus) As String
        Dim code As Integer = CInt(errorCode)
        Dim text As String = String.Empty
        Try
            Select Case errorCode
                Case CType(-2, ActivationErrorStatus)
                    text = LogTexts.Errors_ActErrCode1
                Case CType(-4, ActivationErrorStatus)
                    text = LogTexts.Errors_ActErrCode2
                Case CType(-1, ActivationErrorStatus)
                    text = LogTexts.Errors_ActErrCode3
                Case CType(-100, ActivationErrorStatus)
                    text = LogTexts.Errors_ActErrCode4
                Case Else
                    text = LogTexts.Errors_ActErrCode5
            End Select

            text = String.Format(LogTexts.Errors_Act3, text, code)
        Catch
        End Try
        Return text
    End Function

    Private Shared Function GetActivationErrorCode() As ActivationErrorStatus
        Return CType(-100, ActivationErrorStatus)
    End Function

    Private Function GetInstallationID() As String
        Dim guid As Object = String.Empty
        Try
            ' The value starts as an empty string, which is returned unless the registry read
            ' replaces it; read errors are logged.
            RegistryHelper.ReadRegistryValue(1, "Software\braveBex\" & ProductShortName, "GUID", guid)
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
        Return CStr(guid)
    End Function

End Class
