' A COM-visible wrapper that runs a database restore through an object from
' SMOApplication.getRestore and re-raises its progress callbacks as COM events. Restore and
' RestoreForce each fetch a new restore object, register this instance as its callback sink, copy
' this instance's settings onto it, and start the restore. The most recent object stays in
' cmdRestore so that Abort can reach a restore that is still running. The IEUSMOEvent callbacks
' raise the matching events and log any exception a handler throws.
Imports EUSMOInterface
<ComClass(SMORestore.ClassId, SMORestore.InterfaceId, SMORestore.EventsId)> _
Public Class SMORestore
    Implements EUSMOInterface.IEUSMOEvent

    ''' <summary>
    ''' Holds the restore object from the last Restore or RestoreForce call. It is Nothing before
    ''' the first call, and then Abort does nothing.
    ''' </summary>
    Private cmdRestore As IEUSMORestroe = Nothing

    ''' <summary>
    ''' These fixed GUIDs form the COM identity given through ComClass, and registered clients
    ''' depend on them staying the same.
    ''' </summary>
    Public Const ClassId As String = "5b050f89-8ad0-42e0-9ee0-e9fab3cab5bc"
    Public Const InterfaceId As String = "952fe9bb-1d5d-4a74-8bea-a0446e1c24c7"
    Public Const EventsId As String = "84d233b7-72de-48dc-b88f-86a376e9c469"

    Public Event OnRestoreComplete(ByVal sMessage As String)
    Public Event OnRestorePercentComplete(ByVal iPercent As Integer)
    Public Event OnRestoreInformation(ByVal sMessage As String)
    ''' <summary>
    ''' Replace and IsActionDB default to True, and the database name stays Nothing until it is set.
    ''' </summary>
    Private m_IsReplace As Boolean = True
    Private m_IsActionDB As Boolean = True
    Private m_sDataBaseName As String

    Public Property Replace() As Boolean
        Get
            Return m_IsReplace
        End Get

        Set(ByVal value As Boolean)
            m_IsReplace = value
        End Set
    End Property

    Public Property IsActionDB() As Boolean
        Get
            Return m_IsActionDB
        End Get
        Set(ByVal value As Boolean)
            m_IsActionDB = value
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

    ''' <summary>
    ''' Returns True when the restore call finishes. Any failure reaches the caller as an exception,
    ''' never as False, and iFileNumber defaults to 1.
    ''' </summary>
    Public Function Restore(ByVal Server As SMOInstance, ByVal sFileName As String, Optional ByVal iFileNumber As Integer = 1) As Boolean
        Try
            cmdRestore = SMOApplication.getRestore()
            ' Attaching before the restore starts lets callbacks raised during the restore reach
            ' this instance's events.
            cmdRestore.AttachEvent(Me)
            cmdRestore.DataBasename = m_sDataBaseName
            cmdRestore.Replace = Replace
            cmdRestore.IsActionDB = IsActionDB
            cmdRestore.Restore(Server.GetServer(), sFileName, iFileNumber)
        Catch ex As Exception
            ' When the error wraps another exception, the inner one is rethrown so the caller sees
            ' the underlying error.
            If ex.InnerException Is Nothing Then
                Throw ex
            Else
                Throw ex.InnerException
            End If
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Like Restore, but it passes a destination folder and does not copy IsActionDB to the restore
    ''' object.
    ''' </summary>
    Public Function RestoreForce(ByVal Server As SMOInstance, ByVal sFileName As String, ByVal strDestFolder As String, Optional ByVal iFileNumber As Integer = 1) As Boolean
        Try
            cmdRestore = SMOApplication.getRestore()
            cmdRestore.AttachEvent(Me)
            cmdRestore.DataBasename = m_sDataBaseName
            cmdRestore.Replace = Replace
            cmdRestore.Restore(Server.GetServer(), sFileName, strDestFolder, iFileNumber)
        Catch ex As Exception
            If ex.InnerException Is Nothing Then
                Throw ex
            Else
                Throw ex.InnerException
            End If
        End Try

        Return True
    End Function


    Public Sub Abort()
        If cmdRestore IsNot Nothing Then
            cmdRestore.Abort()
        End If
    End Sub

    ''' <summary>
    ''' A handler's exception is logged here, so it does not travel back into the restore object
    ''' that made the callback.
    ''' </summary>
    Public Sub PercentEvent(ByVal iPercent As Integer) Implements EUSMOInterface.IEUSMOEvent.PercentEvent
        Try
            RaiseEvent OnRestorePercentComplete(iPercent)
        Catch ex As Exception
            CEULogFile.OutPutDebug("[smocom]smo restore error:" & ex.Message)
        End Try
    End Sub

    Public Sub CommpleteEvent(ByVal msg As String) Implements EUSMOInterface.IEUSMOEvent.CommpleteEvent
        Try
            RaiseEvent OnRestoreComplete(msg)
        Catch ex As Exception
            CEULogFile.OutPutDebug("[smocom]smo restore error:" & ex.Message)
        End Try
    End Sub

    Public Sub NotifyEvent(ByVal msg As String) Implements EUSMOInterface.IEUSMOEvent.NotifyEvent
        Try
            RaiseEvent OnRestoreInformation(msg)
        Catch ex As Exception
            CEULogFile.OutPutDebug("[smocom]smo restore error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Abort notifications raise no event.
    ''' </summary>
    Public Sub AbortEvent() Implements EUSMOInterface.IEUSMOEvent.AbortEvent

    End Sub
End Class
