Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Runtime.InteropServices
Imports JaldaRel.Log

''' <summary>
''' Attaches data files through Redemption, then uses the Outlook object model to bring an Outlook
''' window forward.
''' </summary>
Public Class PstFileAddToOutlookManager
    Public Shared Sub ConnectPst(ByVal fullNames As ArrayList)
        ConnectPst(fullNames, True)

    End Sub


    ''' <summary>
    ''' Every exception is logged by message only and not rethrown, so the caller cannot tell
    ''' whether the files were attached.
    ''' </summary>
    Public Shared Sub ConnectPst(ByVal fullNames As ArrayList, ByVal expandConectedFile As Boolean)
        Try
            Dim oRdoSession As New Redemption.RDOSession
            oRdoSession.Logon()
            ' Files are added in order; a failure stops the loop, and the session is still closed.
            Try
                For Each pstFullNameItem As String In fullNames
                    oRdoSession.Stores.AddPSTStore(pstFullNameItem)
                Next
            Finally
                ' The Redemption session is closed and released before Outlook automation starts;
                ' the forced collection also frees wrappers created implicitly above, such as the
                ' Stores collection.
                oRdoSession.Logoff()
                If Marshal.IsComObject(oRdoSession) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oRdoSession)
            End Try
            GC.Collect()
            GC.WaitForPendingFinalizers()

            Dim app As Outlook.Application
            Dim olFolder As Outlook.Folder

            Dim olNS As Outlook.NameSpace
            Dim explorer As Outlook.Explorer


            If Process.GetProcessesByName("Outlook").Length > 0 Then
                'Scan the ROT (Running Object Table) use the GetActiveObject
                'to find a running instance of this *EXACT* version of Outlook
                'If found, you cannot use this technique to manipulate an instance of a different version of Outlook
                app = Marshal.GetActiveObject("Outlook.Application")

                olNS = app.GetNamespace("MAPI")
                explorer = app.ActiveExplorer()
                ' Outlook may run with no window open: an explorer is then opened on the inbox.
                If explorer Is Nothing Then
                    olFolder = olNS.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
                    explorer = olFolder.GetExplorer()
                End If
            Else
                app = New Outlook.ApplicationClass
                olNS = app.GetNamespace("MAPI")

                olFolder = olNS.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
                ' A newly started Outlook has no window yet, so an explorer is opened on the inbox
                ' to give Activate something to show.
                explorer = olFolder.GetExplorer()

            End If

            ' The explorer is shown first, so that it is the active one that the expansion uses.
            explorer.Activate()
            If expandConectedFile Then
                ExpandAllFolders(app, olNS)
            End If
            ''naznačim namespace - netreba uvolnujme pamat
            olNS = Nothing

        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' With On Error Resume Next, any exception, including one raised inside LoopFolders, ends that
    ''' call, and execution continues at the next statement here.
    ''' </summary>
    Private Shared Sub ExpandAllFolders(ByVal application As Outlook.Application, ByVal olNameSpace As Outlook.NameSpace)
        On Error Resume Next
        'bRecursive: Surely you don't want to search all folders
        'in the mail store? Would you want to find a bunch of
        'items in the deleted items folder that are a year old?

        Dim bRecursive As Boolean, oCurrentFolder As Outlook.MAPIFolder
        'Participate in enumerating folders in the current mail store
        'PERFECT for re-entrant code!
        oCurrentFolder = application.ActiveExplorer().CurrentFolder

        'Initialize root folder only if calling procedure wants to
        If bRecursive Then
            Dim MAPIFolder As Outlook.MAPIFolder

            'Get a reference to the mail store
            MAPIFolder = olNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
            Dim Folders As Outlook.Folders

            'The folder returned by MAPIFolder.Parent is the mail store
            MAPIFolder = MAPIFolder.Parent
            Folders = MAPIFolder.Folders
            LoopFolders(Folders, False, application, olNameSpace)
        Else
            LoopFolders(olNameSpace.Folders, True, application, olNameSpace)
        End If
        ' Puts back the folder that was selected before the walk moved the selection.
        application.ActiveExplorer().CurrentFolder = oCurrentFolder
    End Sub

    ''' <summary>
    ''' Recurses depth-first into subfolders only when bRecursive is True.
    ''' </summary>
    Private Shared Sub LoopFolders(ByVal Folders As Outlook.Folders, ByVal bRecursive As Boolean, ByVal application As Outlook.Application, ByVal olNameSpace As Outlook.NameSpace)
        Dim MAPIFolder As Outlook.MAPIFolder

        For Each MAPIFolder In Folders
            ' Every folder whose name matches the inbox name is selected in turn, which expands its
            ' tree in the explorer.
            If MAPIFolder.Name = olNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Name Then application.ActiveExplorer().CurrentFolder = MAPIFolder
            'The Outlook enigine throws an error if you try to
            'get the .Folders collection of a deleted (no parent)
            'folder object.
            If bRecursive AndAlso MAPIFolder.Folders.Count > 0 Then LoopFolders(MAPIFolder.Folders, bRecursive, application, olNameSpace)
        Next MAPIFolder
    End Sub

End Class
