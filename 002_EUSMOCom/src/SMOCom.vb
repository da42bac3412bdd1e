' Exposes COM-visible wrappers over a SQL Server management plug-in that is loaded at run time.
' SMOApplication checks for SQL Server version keys in the registry, loads the matching plug-in
' DLL by path with reflection, and keeps the created application object in Shared fields.
' SMOBackup and SMOBackupFileHead get their backup and restore command objects from those Shared
' fields, so an InitApplication call must succeed before any backup or header read. Loading a
' library again replaces the object that every wrapper in the process uses. Recovery modes are
' translated between the local enum and the interface enum in both directions.
Imports EUSMOInterface

''' <summary>
''' The three GUIDs give the COM class, interface and event identities and must stay equal to the
''' constants below, since COM clients bind to them.
''' </summary>
<Microsoft.VisualBasic.ComClass("201e731a-eea1-40d8-ba28-fa6da5241638", "1d51c328-1602-46d6-94d1-c9e84774bf88", "6015a7af-3925-44f9-9950-844ee8087663")> _
Public Class SMOApplication

    Public Const ClassId As String = "201e731a-eea1-40d8-ba28-fa6da5241638"
    Public Const InterfaceId As String = "1d51c328-1602-46d6-94d1-c9e84774bf88"
    Public Const EventsId As String = "6015a7af-3925-44f9-9950-844ee8087663"

    ''' <summary>
    ''' Holds the loaded plug-in assembly; being Shared, a load through any SMOApplication instance
    ''' affects all of them.
    ''' </summary>
    Friend Shared asmSMOType As System.Reflection.Assembly
    ''' <summary>
    ''' Stays Nothing until a LoadLibrary call succeeds. The Shared get methods below then fail with
    ''' a NullReferenceException, which they log and rethrow.
    ''' </summary>
    Friend Shared smoApplication As IEUSMOApplication

    ''' <summary>
    ''' NONE is the result when neither version key is present, and InitApplication then loads
    ''' nothing.
    ''' </summary>
    Public Enum SQLServerSMO
        SMO2005
        SMO2008
        NONE
    End Enum

#Region "private function:"

    ''' <summary>
    ''' 2008 is checked first, so a machine with both the "100" and "90" keys is treated as SMO2008.
    ''' </summary>
    Private Function GetSMOVersion() As SQLServerSMO
        If (IsSMO2008()) Then
            Return SQLServerSMO.SMO2008
        ElseIf (IsSMO2005()) Then
            Return SQLServerSMO.SMO2005
        Else
            Return SQLServerSMO.NONE
        End If
    End Function

    ''' <summary>
    ''' Only the presence of the key under HKEY_LOCAL_MACHINE is tested; it is opened read-only,
    ''' none of its values are read, and it is closed at once.
    ''' </summary>
    Private Function IsSMO2008() As Boolean
        Dim versionKey As Microsoft.Win32.RegistryKey
        versionKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\100", False)
        If (versionKey Is Nothing) Then
            Return False
        Else
            versionKey.Close()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same test as IsSMO2008, for the "90" key.
    ''' </summary>
    Private Shared Function IsSMO2005() As Boolean
        Dim versionKey As Microsoft.Win32.RegistryKey
        versionKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\90", False)
        If (versionKey Is Nothing) Then
            Return False
        Else
            versionKey.Close()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Forces a garbage collection; it does not unload a plug-in assembly, since assemblies loaded
    ''' this way stay in the application domain.
    ''' </summary>
    Public Sub ClearMemory()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Returns False when the file is missing or when loading or creating the instance throws. On
    ''' success both Shared fields point at the new plug-in.
    ''' </summary>
    Private Function LoadLibrary(ByVal fullName As String, ByVal strAppName As String) As Boolean
        Try
            CEULogFile.OutPutDebug("[smocom]smo libary :" & fullName)
            If (Not System.IO.File.Exists(fullName)) Then
                CEULogFile.OutPutDebug("[smocom]file not found:" & fullName)
                Return False
            Else
                CEULogFile.OutPutDebug("[smocom]smo libary file found:" & fullName)
            End If
            ' On a reload only the old references are dropped; the earlier assembly itself stays
            ' loaded.
            If (Not asmSMOType Is Nothing) Then
                asmSMOType = Nothing
                smoApplication = Nothing
                GC.Collect()
            End If
            asmSMOType = System.Reflection.Assembly.LoadFile(fullName)
            ' CreateInstance returns Object, and it is converted to the interface on assignment; a
            ' type that doesn't implement it throws, and the Catch turns that into False.
            smoApplication = asmSMOType.CreateInstance(strAppName)
        Catch ex As Exception
            CEULogFile.OutPutDebug("[smocom]smo libary error:" & ex.Message)
            Return False
        End Try
        Return True
    End Function

#End Region

    Public Sub New()
        MyBase.New()

    End Sub
    ''' <summary>
    ''' Replaced by each EnumInstances call, so a collection returned earlier is left as it was.
    ''' </summary>
    Private instanceCols As SMOStringCollection = New SMOStringCollection()
    Private logWriter As System.IO.TextWriter = Nothing
    Private stream As System.IO.StreamWriter = Nothing

    ''' <summary>
    ''' Copies each name from the plug-in's list into a new COM-visible collection. Without a loaded
    ''' library the NullReferenceException is not caught here.
    ''' </summary>
    Public Function EnumInstances() As SMOStringCollection
        Dim cols As List(Of String) = smoApplication.EnumDataBases()
        Dim idx As Integer
        instanceCols = New SMOStringCollection()
        For idx = 0 To cols.Count - 1
            instanceCols.Add(cols.Item(idx))
        Next
        Return instanceCols
    End Function

    ''' <summary>
    ''' Asks the plug-in for a fresh backup command on each call, logs the result and rethrows any
    ''' error to the caller.
    ''' </summary>
    Public Shared Function getBackup() As IEUSMOBackup
        Try
            Dim backup As IEUSMOBackup = smoApplication.GetBackup()
            CEULogFile.OutPutDebug("[smocom]<< get bakup command success and ready return  >>")
            Return backup
        Catch ex As Exception
            CEULogFile.OutPutDebug("[smocom]<< get bakup command error:" & ex.Message & " >>")
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Like getBackup, but only the failure is logged.
    ''' </summary>
    Public Shared Function getRestore() As IEUSMORestroe
        Try
            Return smoApplication.GetRestroe()
        Catch ex As Exception
            CEULogFile.OutPutDebug("[smocom]<< get restore command error:" & ex.Message & " >>")
            Throw ex
        End Try
    End Function

    Public Shared Function getInstance() As IEUSMOInstance
        Try
            Return smoApplication.GetInstance()
        Catch ex As Exception
            CEULogFile.OutPutDebug("[smocom]<< get Instance error:" & ex.Message & " >>")
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Maps the local mode to the plug-in's mode; every value other than the three listed,
    ''' NONERecover included, becomes NONERecover.
    ''' </summary>
    Friend Shared Function getRecoverMode(ByVal mode As RecoverMode) As EUSMOInterface.RecoverMode
        Select Case mode
            Case RecoverMode.FullRecover
                Return EUSMOInterface.RecoverMode.FullRecover
            Case RecoverMode.LogRecover
                Return EUSMOInterface.RecoverMode.LogRecover
            Case RecoverMode.Simple
                Return EUSMOInterface.RecoverMode.Simple
            Case Else
                Return EUSMOInterface.RecoverMode.NONERecover
        End Select
    End Function

    ''' <summary>
    ''' Inverse of getRecoverMode; both NONERecover and unknown values give NONERecover, so all four
    ''' modes survive a round trip.
    ''' </summary>
    Friend Shared Function getIRecoverMode(ByVal mode As EUSMOInterface.RecoverMode) As RecoverMode
        Select Case mode
            Case EUSMOInterface.RecoverMode.FullRecover
                Return RecoverMode.FullRecover
            Case EUSMOInterface.RecoverMode.LogRecover
                Return RecoverMode.LogRecover
            Case EUSMOInterface.RecoverMode.NONERecover
                Return RecoverMode.NONERecover
            Case EUSMOInterface.RecoverMode.Simple
                Return RecoverMode.Simple
            Case Else
                Return RecoverMode.NONERecover
        End Select
    End Function

    ''' <summary>
    ''' Example: with only the "90" key present, currentPath "C:\App" loads "C:\App\SMO2005.dll" and
    ''' creates "SMO2005.CEUSMO2005Application". The folder is joined with a backslash, so pass it
    ''' without a trailing one.
    ''' </summary>
    Public Function InitApplication(ByVal currentPath As String) As Boolean
        Select Case GetSMOVersion()
            Case SQLServerSMO.NONE
                Return False
            Case SQLServerSMO.SMO2005
                Return LoadLibrary(currentPath & "\SMO2005.dll", "SMO2005.CEUSMO2005Application")
            Case SQLServerSMO.SMO2008
                Return LoadLibrary(currentPath & "\SMO2008.dll", "SMO2008.CEUSMO2008Application")
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Loads the 2005 plug-in whatever the registry says. The Catch is only a last guard, since
    ''' LoadLibrary catches its own errors.
    ''' </summary>
    Public Function InitApplication2005(ByVal currentPath As String) As Boolean
        Try
            Return LoadLibrary(currentPath & "\SMO2005.dll", "SMO2005.CEUSMO2005Application")
        Catch ex As Exception
            Console.WriteLine("SMO LoadLibary Error:" & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' result keeps its default of False if the Catch runs.
    ''' </summary>
    Public Function InitApplication2008(ByVal currentPath As String) As Boolean
        Dim result As Boolean
        Try
            result = LoadLibrary(currentPath & "\SMO2008.dll", "SMO2008.CEUSMO2008Application")
        Catch ex As Exception
            Console.WriteLine("SMO LoadLibary Error:" & ex.Message)
        End Try
        Return result
    End Function

End Class


''' <summary>
''' COM-visible backup wrapper; it also implements the plug-in's event interface so that progress
''' callbacks reach its COM events.
''' </summary>
<Microsoft.VisualBasic.ComClass("b48b34cf-b6ce-4a9c-984a-41c6d23e33e0", "fa176a34-97a1-44a2-a2b2-6577f7e261d0", "5b4dcb49-810d-4849-8393-83aebd43e2fe")> _
Public Class SMOBackup
    Implements IEUSMOEvent

#Region "Create event to public"
    ''' <summary>
    ''' These delegate types give the signatures of the three public events that COM clients
    ''' subscribe to.
    ''' </summary>
    Public Delegate Sub OnBackupCompleteEventHandler(ByVal strMsg As String)
    Public Delegate Sub OnBackupPercentCompleteEventHandler(ByVal iPercent As Integer)
    Public Delegate Sub OnBackupInformationEventHandler(ByVal strMsg As String)

    Public Event OnBackupComplete As OnBackupCompleteEventHandler
    Public Event OnBackupPercentComplete As OnBackupPercentCompleteEventHandler
    Public Event OnBackupInformation As OnBackupInformationEventHandler
#End Region

    Public Const ClassId As String = "b48b34cf-b6ce-4a9c-984a-41c6d23e33e0"
    Public Const InterfaceId As String = "fa176a34-97a1-44a2-a2b2-6577f7e261d0"
    Public Const EventsId As String = "5b4dcb49-810d-4849-8393-83aebd43e2fe"

    ''' <summary>
    ''' The most recent command; each backup call replaces it, and Abort acts on it.
    ''' </summary>
    Private cmdBackup As IEUSMOBackup = Nothing

#Region "this class private variable"
    ''' <summary>
    ''' Append mode defaults to True and every other option to False.
    ''' </summary>
    Private m_LogTruncation As Boolean = False
    Private m_CompressionOn As Boolean = False
    Private m_sDataBaseName As String = String.Empty
    Private m_IsFullBackup As Boolean = False
    Private m_AfterErrorNext As Boolean = False
    Private m_append As Boolean = True

    Public Property IsLogTruncation() As Boolean
        Get
            Return m_LogTruncation
        End Get
        Set(ByVal value As Boolean)
            m_LogTruncation = value
        End Set
    End Property

    Public Property IsCompression() As Boolean
        Get
            Return m_CompressionOn
        End Get
        Set(ByVal value As Boolean)
            m_CompressionOn = value
        End Set
    End Property

    Public Property DataBaseName() As String
        Get
            Return m_sDataBaseName
        End Get
        Set(ByVal value As String)
            m_sDataBaseName = value
        End Set
    End Property

    Public Property IsFullBackup() As Boolean
        Get
            Return m_IsFullBackup
        End Get
        Set(ByVal value As Boolean)
            m_IsFullBackup = value
        End Set
    End Property

    Public Property AfterErrorNext() As Boolean
        Get
            Return m_AfterErrorNext
        End Get
        Set(ByVal value As Boolean)
            m_AfterErrorNext = value
        End Set
    End Property

    Public Property IsAppendMode() As Boolean
        Get
            Return m_append
        End Get
        Set(ByVal value As Boolean)
            m_append = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Gets a new command, registers this object for its callbacks, copies four settings and runs
    ''' the backup; True is returned only after the plug-in call returns. IsAppendMode is not copied
    ''' here, unlike in BackupDataLog.
    ''' </summary>
    Public Function BackupDataBase(ByVal Server As SMOInstance, ByVal _
               sFileName As String, ByVal mode As RecoverMode) As Boolean
        Try
            CEULogFile.OutPutDebug("[smocom]<<SMO:application get backup command!>>")
            cmdBackup = SMOApplication.getBackup()
            CEULogFile.OutPutDebug("[smocom]<<SMO:application set backup command event!>>")
            cmdBackup.AttachEvent(Me)

            CEULogFile.OutPutDebug("[smocom]<<SMO:application set backup command params!>>")
            cmdBackup.DataBaseName = Me.DataBaseName
            cmdBackup.IsCompression = Me.IsCompression
            cmdBackup.IsFullBackup = Me.IsFullBackup
            cmdBackup.IsLogTruncation = Me.IsLogTruncation
            CEULogFile.OutPutDebug("[smocom]<<SMO:backup command will be run>>")
            cmdBackup.BackupDataBase(Server.GetServer, sFileName, SMOApplication.getRecoverMode(mode))
        Catch ex As Exception
            CEULogFile.OutPutDebug("[smocom]<<SMO:backup command run error:" & ex.Message & " >>")
            ' When the plug-in wraps its error, the caller receives the inner exception, while the
            ' log keeps the outer message.
            If ex.InnerException Is Nothing Then
                Throw ex
            End If
            Throw ex.InnerException
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Same order of steps as BackupDataBase, but IsAppendMode is also copied, nothing is logged
    ''' and exceptions are rethrown without unwrapping.
    ''' </summary>
    Public Function BackupDataLog(ByVal Server As SMOInstance, ByVal _
                sFileName As String, ByVal mode As RecoverMode) As Boolean
        Try
            cmdBackup = SMOApplication.getBackup()
            cmdBackup.AttachEvent(Me)
            cmdBackup.DataBaseName = Me.DataBaseName
            cmdBackup.IsAppendMode = Me.IsAppendMode
            cmdBackup.IsCompression = Me.IsCompression
            cmdBackup.IsFullBackup = Me.IsFullBackup
            cmdBackup.IsLogTruncation = Me.IsLogTruncation

            cmdBackup.BackupLog(Server.GetServer, sFileName, SMOApplication.getRecoverMode(mode))

        Catch ex As Exception
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Does nothing before the first backup call; afterwards it goes to the last command even if
    ''' that run has finished.
    ''' </summary>
    Public Sub Abort()
        If Not cmdBackup Is Nothing Then
            cmdBackup.Abort()
        End If
    End Sub

    ''' <summary>
    ''' The plug-in calls this during a run; an exception from a subscriber is logged here so it is
    ''' not passed back into the plug-in.
    ''' </summary>
    Public Sub PercentEvent(ByVal iPercent As Integer) Implements EUSMOInterface.IEUSMOEvent.PercentEvent
        Try
            RaiseEvent OnBackupPercentComplete(iPercent)
        Catch ex As Exception
            CEULogFile.OutPutDebug("[smocom] raise event for percent,error:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Forwards the plug-in's completion message, with the same guarding as PercentEvent.
    ''' </summary>
    Public Sub CommpleteEvent(ByVal msg As String) Implements EUSMOInterface.IEUSMOEvent.CommpleteEvent
        Try
            RaiseEvent OnBackupComplete(msg)


        Catch ex As Exception
            CEULogFile.OutPutDebug("[smocom] raise event for complete,error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the plug-in's information messages, with the same guarding.
    ''' </summary>
    Public Sub NotifyEvent(ByVal msg As String) Implements EUSMOInterface.IEUSMOEvent.NotifyEvent
        Try
            RaiseEvent OnBackupInformation(msg)

        Catch ex As Exception
            CEULogFile.OutPutDebug("[smocom] raise event for information,error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Abort notifications from the plug-in are accepted but not forwarded as any event.
    ''' </summary>
    Public Sub AbortEvent() Implements EUSMOInterface.IEUSMOEvent.AbortEvent
    End Sub
End Class


''' <summary>
''' COM-visible reader for the header of a backup file.
''' </summary>
<Microsoft.VisualBasic.ComClass("ee25e9ce-119c-4f4d-abfd-be7f931c5f06", "3644ba23-e757-4c4d-bf9d-af469c50af70", "1084652b-a380-4b1a-8941-d8e41cb3cbcd")> _
Public Class SMOBackupFileHead

    Public Const ClassId As String = "ee25e9ce-119c-4f4d-abfd-be7f931c5f06"
    Public Const InterfaceId As String = "3644ba23-e757-4c4d-bf9d-af469c50af70"
    Public Const EventsId As String = "1084652b-a380-4b1a-8941-d8e41cb3cbcd"


    ''' <summary>
    ''' Asks the restore command for the header table and wraps each DataRow in an item via Attach,
    ''' one item per row; an empty table gives an empty collection. Needs a loaded library like the
    ''' other wrappers.
    ''' </summary>
    Public Function ReadBackFileHead(ByRef Server As SMOInstance, ByVal sFileName As String) As SMOBackupFileHeadItemCollection
        Dim col As New SMOBackupFileHeadItemCollection
        Dim fileHead As SMOBackupFileHeadItem
        Dim dataRest As IEUSMORestroe = SMOApplication.getRestore

        Dim dt As DataTable = dataRest.GetBackFileHead(Server.GetServer, sFileName)

        For Each row As DataRow In dt.Rows
            fileHead = New SMOBackupFileHeadItem
            fileHead.Attach(row)
            col.Add(fileHead)
        Next
        Return col
    End Function



End Class
