' Wraps a database object from the EUSMOInterface layer and collects such wrappers and file
' descriptions for COM clients. SMODataBase stores its Name locally and forwards RecoverMode to
' the interface object handed to Attach. Without an attached object, reads give NONERecover and
' writes are dropped. SMODBFile only holds values, and both collections are plain ordered lists
' that return Nothing for an index past the end.
Imports System.Runtime.InteropServices

<ComClass(SMODataBase.ClassId, SMODataBase.InterfaceId, SMODataBase.EventsId)> _
Public Class SMODataBase
    Public Const ClassId As String = "1e4942fa-2b61-45b1-80b2-81e4efd65854"
    Public Const InterfaceId As String = "23982c24-8f26-4756-aab3-02859077ba82"
    Public Const EventsId As String = "0b508ae3-cd33-46ad-8ada-9f3e70cc6a86"
    ''' <summary>
    ''' Stays Nothing until Attach is called, and Name is kept apart from it, so a wrapper can have
    ''' a name but no backing object.
    ''' </summary>
    Dim m_databaseSMOObject As EUSMOInterface.IEUSMODataBase

    Private m_Name As String
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Attach replaces any earlier object. Passing Nothing returns the wrapper to the detached
    ''' behaviour of RecoverMode.
    ''' </summary>
    Friend Sub Attach(ByVal dbSource As EUSMOInterface.IEUSMODataBase)
        m_databaseSMOObject = dbSource
    End Sub
    ''' <summary>
    ''' Values are converted by name between this enum and the one used by the attached object:
    ''' getIRecoverMode on read, getRecoverMode on write.
    ''' </summary>
    Public Property RecoverMode() As RecoverMode
        Get
            ' Without an attached object the getter reports NONERecover instead of failing.
            If m_databaseSMOObject Is Nothing Then
                Return RecoverMode.NONERecover
            End If
            Return getIRecoverMode(m_databaseSMOObject.RecoverMode)
        End Get
        Set(ByVal Value As RecoverMode)
            ' Without an attached object the assignment is silently ignored, so a later read still
            ' returns NONERecover.
            If m_databaseSMOObject Is Nothing Then
                Return
            End If
            m_databaseSMOObject.RecoverMode = getRecoverMode(Value)
        End Set
    End Property
End Class

<ComClass(SMODataBaseCollection.ClassId, SMODataBaseCollection.InterfaceId, SMODataBaseCollection.EventsId)> _
Public Class SMODataBaseCollection
    Public Const ClassId As String = "45c72d4b-86c6-488b-881d-8ddb7df106ea"
    Public Const InterfaceId As String = "299a0e4b-10df-41ca-a53d-79cedf48780c"
    Public Const EventsId As String = "18afc835-e8de-448e-8872-2f48c521af98"
    ''' <summary>
    ''' Keeps insertion order and accepts duplicates or Nothing.
    ''' </summary>
    Private m_cols As New List(Of SMODataBase)
    Public Sub Add(ByVal vItem As SMODataBase)
        m_cols.Add(vItem)
    End Sub
    Public Function GetCount() As Integer
        Return m_cols.Count
    End Function
    ''' <summary>
    ''' Same bounds rule as the other collections: an index past the last entry gives Nothing, and a
    ''' negative index throws ArgumentOutOfRangeException from List.Item.
    ''' </summary>
    Public Function Item(ByVal iIndex As Integer) As SMODataBase
        If iIndex > GetCount() - 1 Then
            Return Nothing
        End If
        Return m_cols.Item(iIndex)
    End Function
    Public Sub Clear()
        m_cols.Clear()
    End Sub
End Class

''' <summary>
''' Plain value holder for one database file. Nothing here fills it, so every value comes from
''' whoever creates it.
''' </summary>
<ComClass(SMODBFile.ClassId, SMODBFile.InterfaceId, SMODBFile.EventsId)> _
Public Class SMODBFile
    Public Const ClassId As String = "29c95fce-e768-4d44-8c76-ebcd7e42b04f"
    Public Const InterfaceId As String = "3f8b6abc-ded8-4ac4-8e9f-92756962fd19"
    Public Const EventsId As String = "6a4cee96-80d5-4f5c-b98b-ebcdd87d332f"
    Private m_GroupName As String
    Private m_FileName As String
    Private m_MaxSize As Double
    Private m_Size As Double
    Private m_bIsPrimary As Boolean
    Private m_bIsOffLine As Boolean
    Public Property GroupName() As String
        Get
            Return m_GroupName
        End Get
        Set(ByVal Value As String)
            m_GroupName = Value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal Value As String)
            m_FileName = Value
        End Set
    End Property
    Public Property MaxSize() As Double
        Get
            Return m_MaxSize
        End Get
        Set(ByVal Value As Double)
            m_MaxSize = Value
        End Set
    End Property
    Public Property Size() As Double
        Get
            Return m_Size
        End Get
        Set(ByVal Value As Double)
            m_Size = Value
        End Set
    End Property
    Public Property IsPrimary() As Boolean
        Get
            Return m_bIsPrimary
        End Get
        Set(ByVal Value As Boolean)
            m_bIsPrimary = Value
        End Set
    End Property
    Public Property IsOffLine() As Boolean
        Get
            Return m_bIsOffLine
        End Get
        Set(ByVal Value As Boolean)
            m_bIsOffLine = Value
        End Set
    End Property
    Public Sub New()

    End Sub
End Class

<ComClass(SMODBFileCollection.ClassId, SMODBFileCollection.InterfaceId, SMODBFileCollection.EventsId)> _
Public Class SMODBFileCollection
    Public Const ClassId As String = "b9601836-9be5-4b32-87e3-03c88bfdaa27"
    Public Const InterfaceId As String = "f6a6245f-4b5f-4682-b39b-8ce05c493d41"
    Public Const EventsId As String = "76ef8120-a531-489e-8a29-7843dde2121c"
    Private m_cols As New List(Of SMODBFile)
    Public Sub Add(ByVal vItem As SMODBFile)
        m_cols.Add(vItem)
    End Sub
    Public Function GetCount() As Integer
        Return m_cols.Count
    End Function
    Public Function Item(ByVal iIndex As Integer) As SMODBFile
        ' Compares against m_cols.Count directly, which gives the same result as GetCount.
        If iIndex > m_cols.Count - 1 Then
            Return Nothing
        End If
        Return m_cols.Item(iIndex)
    End Function
    Public Sub Clear()
        m_cols.Clear()
    End Sub
End Class
