' Connects to a server instance and exposes database operations on it to COM clients. Login must
' run first, because it is the only place here that sets m_Server and the other methods call
' through it. Most failures are rethrown, several after being logged, and usually as the inner
' exception when one exists. AttachDatabase instead returns False when there is no server, and
' DetachDatabase throws its own exception in that case.
Imports System.Runtime.InteropServices

<ComClass(SMOInstance.ClassId, SMOInstance.InterfaceId, SMOInstance.EventsId)> _
Public Class SMOInstance
    Public Const ClassId As String = "5c347a59-0e2b-4e26-a21f-f9ab18622d30"
    Public Const InterfaceId As String = "97c026e1-1db4-4efa-a8d6-afe2d963f903"
    Public Const EventsId As String = "f6c2ece6-137a-470f-b757-3a685b1143f0"

    ''' <summary>
    ''' Passed to both login calls as the target instance name, so it must be set before Login. It
    ''' is empty by default.
    ''' </summary>
    Private m_sName As String = String.Empty
    Private m_sServer As String = String.Empty
    Private m_sVersion As String = String.Empty
    ''' <summary>
    ''' Assigned in Login before the login attempt, so it remains set even when the login returns
    ''' False.
    ''' </summary>
    Private m_Server As EUSMOInterface.IEUSMOInstance

    Public Property Name() As String
        Get
            Return m_sName
        End Get
        Set(ByVal Value As String)
            m_sName = Value
        End Set
    End Property
    Public Sub New()
    End Sub
    ''' <summary>
    ''' With bUseWindowsAuthentication True, only the instance name is sent, and strUser and
    ''' strPassWord are ignored. Each call fetches a fresh instance object and replaces the previous
    ''' one.
    ''' </summary>
    Public Function Login(ByVal strUser As String, ByVal strPassWord As String, ByVal bUseWindowsAuthentication As Boolean) As Boolean
        Try
            m_Server = getInstance()
            If bUseWindowsAuthentication = False Then
                Return m_Server.LoginWithDBUser(m_sName, strUser, strPassWord)
            End If
            Return m_Server.LoginWithWindowsUser(m_sName)
        Catch ex As Exception
            ' If(ex.InnerException, ex) rethrows the wrapped exception when there is one, so
            ' callers see the underlying error rather than the outer wrapper.
            Throw If(ex.InnerException, ex)
        End Try
    End Function
    ''' <summary>
    ''' Each call builds a new collection whose entries have only Name set and no attached object,
    ''' so their RecoverMode reads NONERecover until GetDataBase is used.
    ''' </summary>
    Public Function EnumDBNames() As SMODataBaseCollection
        Dim dCol As New SMODataBaseCollection
        Try
            Dim dbNames As List(Of String)
            dbNames = m_Server.EnumDataBases()
            For Each strDBName As String In dbNames
                Dim SMODatabase As New SMODataBase
                SMODatabase.Name = strDBName
                dCol.Add(SMODatabase)
            Next
        Catch ex As Exception
            EUSMOInterface.CEULogFile.OutPutDebug("[smocom]EnumDBNames() Error:" & ex.Message)
            ' Throw ex rethrows the same object, but its stack trace now starts at this line.
            Throw ex
        End Try
        Return dCol
    End Function
    ''' <summary>
    ''' Returns False before Login. Otherwise the file list is copied into a List(Of String) and the
    ''' option is mapped case by case into the interface enum.
    ''' </summary>
    Public Function AttachDatabase(ByVal databaseName As String, ByVal databaseFiles As SMOStringCollection, ByVal options As AttachDBOptions) As Boolean

        If m_Server Is Nothing Then
            Return False
        End If
        Try
            Dim col As New List(Of String)
            ' A Nothing databaseFiles raises NullReferenceException here, which is logged and
            ' rethrown. An empty collection passes an empty list.
            For i As Integer = 0 To databaseFiles.GetCount - 1
                col.Add(databaseFiles.Item(i))
            Next
            Dim attachOption As EUSMOInterface.AttachDBOptions = EUSMOInterface.AttachDBOptions.None
            ' Any option value not listed here keeps None.
            Select Case options
                Case AttachDBOptions.EnableBroker
                    attachOption = EUSMOInterface.AttachDBOptions.EnableBroker
                Case AttachDBOptions.ErrorBrokerConversations
                    attachOption = EUSMOInterface.AttachDBOptions.ErrorBrokerConversations
                Case AttachDBOptions.NewBroker
                    attachOption = EUSMOInterface.AttachDBOptions.NewBroker
                Case AttachDBOptions.None
                    attachOption = EUSMOInterface.AttachDBOptions.None
                Case AttachDBOptions.RebuildLog
                    attachOption = EUSMOInterface.AttachDBOptions.RebuildLog
            End Select
            ' A False from the server is passed straight back to the caller; any other completion
            ' falls through to True.
            If Not m_Server.AttachDataBase(databaseName, col, attachOption) Then Return False
        Catch ex As Exception
            EUSMOInterface.CEULogFile.OutPutDebug("[smocom]AttachDatabase() Error:" & ex.Message)
            Throw If(ex.InnerException, ex)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The result is True whenever the server call returns without an exception.
    ''' </summary>
    Public Function DetachDatabase(ByVal databaseName As String, ByVal updateStatistics As Boolean) As Boolean
        Try
            If m_Server IsNot Nothing Then
                m_Server.DeAttachDataBase(databaseName, updateStatistics)
                Return True
            End If
            ' This exception has no inner exception, so the catch rethrows it unchanged.
            Throw New Exception("Server is nothing")
        Catch ex As Exception
            Throw If(ex.InnerException, ex)
        End Try
    End Function
    ''' <summary>
    ''' The result is True unless the server call throws.
    ''' </summary>
    Public Function KillProcess(ByVal databaseName As String) As Boolean
        Try

            m_Server.KellProcess(databaseName)
        Catch ex As Exception
            Throw If(ex.InnerException, ex)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Declared without an As clause, so the interface object is returned as Object and callers
    ''' must cast it or use late binding.
    ''' </summary>
    Friend Function GetServer()
        Return m_Server
    End Function
    ''' <summary>
    ''' The returned wrapper is attached to the server's database object, so RecoverMode reads and
    ''' writes go through to it.
    ''' </summary>
    Public Function GetDataBase(ByVal szDBName As String) As SMODataBase
        Try
            EUSMOInterface.CEULogFile.OutPutDebug("[smocom]<< SMOCOM:get data base " & szDBName & ">>")
            Dim imdb As EUSMOInterface.IEUSMODataBase = m_Server.getDataBase(szDBName)
            Dim db As New SMODataBase
            db.Attach(imdb)
            Return db
        Catch ex As Exception
            EUSMOInterface.CEULogFile.OutPutDebug("[smocom]<< SMOCOM:get data base Error:" & ex.Message & ">>")
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' GetDataBase serves as an existence probe. If it returns, the database exists and False is
    ''' returned without creating anything. If it throws for any reason, including a failed lookup,
    ''' creation is attempted and the server's result is returned. Exceptions from that creation
    ''' call leave the method uncaught.
    ''' </summary>
    Public Function CreateDataBase(ByVal szDBName As String) As Boolean
        Try
            Me.GetDataBase(szDBName)
            Return False
        Catch ex As Exception
            Return m_Server.CreateDataBase(szDBName)
        End Try
    End Function
End Class
