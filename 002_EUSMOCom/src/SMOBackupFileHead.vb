' Holds the header values of one backup set and an ordered list of such entries, both exposed to
' COM clients. Attach copies seven values out of one header DataRow by fixed column position; the
' other properties keep their defaults unless a caller sets them. The collection only stores
' entries that callers have already filled and added.
Imports System.Runtime.InteropServices

''' <summary>
''' ComClass publishes the class to COM under the three GUID constants below, which name the class,
''' its interface and its event interface; changing any of them gives COM a different identity, so
''' clients registered against the old GUIDs stop finding it.
''' </summary>
<ComClass(SMOBackupFileHeadItem.ClassId, SMOBackupFileHeadItem.InterfaceId, SMOBackupFileHeadItem.EventsId)> _
Public Class SMOBackupFileHeadItem
    ''' <summary>
    ''' These are column ordinals into the header row that Attach reads. Fields are read by index,
    ''' not by name, so each ordinal is that column's position in RESTORE HEADERONLY's documented
    ''' column order (BackupName 0, Position 5).
    ''' </summary>
    Private Const DEF_BACKUPNAME = 0
    Private Const DEF_POSITION = 5
    Private Const DEF_USERNAME = 7
    Private Const DEF_SERVERNAME = 8
    Private Const DEF_DATABASENAME = 9
    Private Const DEF_DATABASEVERSION = 10
    Private Const DEF_DATABASECREATEDATE = 11
    Private Const DEF_BACKUPSTARTDATE = 17
    Private Const DEF_BACKUPFINISHDATE = 18
    Private Const DEF_MACHINENAME = 28
    ''' <summary>
    ''' These identifiers must stay unique to this class; the collection class below has its own
    ''' three.
    ''' </summary>
    Public Const ClassId As String = "9b6b24e3-9487-4893-a7dd-493244b0f33a"
    Public Const InterfaceId As String = "fca71e48-9e8c-4514-abb2-7bd5dc2da560"
    Public Const EventsId As String = "3150ab0a-aec4-467b-9435-33d75dcaa161"

    Private m_UserName As String
    Private m_BackupName As String
    Private m_ServerName As String
    Private m_MachineName As String
    ''' <summary>
    ''' Position is the only header value Attach copies by implicit Object-to-Integer conversion
    ''' rather than through ToString or Convert.
    ''' </summary>
    Private m_Position As Integer
    Private m_DatabaseName As String
    Private m_RecoveryModel As String
    Private m_DatabaseVersion As Int32
    Private m_BackupStartDate As Date
    Private m_BackupFinishDate As Date
    Private m_Compressed As Integer
    Private m_BackupType As String
    Private m_DeviceType As Integer
    Private m_FirstLSN As String
    Private m_LastLSN As String
    Private m_CheckpointLSN As String
    Private m_DatabaseBackupLSN As String
    Private m_DifferentialBaseLSN As String
    Private m_BackupTypeDescription As String

    Public Property UserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal Value As String)
            m_UserName = Value
        End Set
    End Property
    Public Property BackupName() As String
        Get
            Return m_BackupName
        End Get
        Set(ByVal Value As String)
            m_BackupName = Value
        End Set
    End Property
    Public Property ServerName() As String
        Get
            Return m_ServerName
        End Get
        Set(ByVal Value As String)
            m_ServerName = Value
        End Set
    End Property
    Public Property MachineName() As String
        Get
            Return m_MachineName
        End Get
        Set(ByVal Value As String)
            m_MachineName = Value
        End Set
    End Property
    Public Property Position() As Integer
        Get
            Return m_Position
        End Get
        Set(ByVal Value As Integer)
            m_Position = Value
        End Set
    End Property
    Public Property DatabaseName() As String
        Get
            Return m_DatabaseName
        End Get
        Set(ByVal Value As String)
            m_DatabaseName = Value
        End Set
    End Property
    Public Property RecoveryModel() As String
        Get
            Return m_RecoveryModel
        End Get
        Set(ByVal Value As String)
            m_RecoveryModel = Value
        End Set
    End Property
    Public Property DatabaseVersion() As Int32
        Get
            Return m_DatabaseVersion
        End Get
        Set(ByVal Value As Int32)
            m_DatabaseVersion = Value
        End Set
    End Property
    Public Property BackupStartDate() As Date
        Get
            Return m_BackupStartDate
        End Get
        Set(ByVal Value As Date)
            m_BackupStartDate = Value
        End Set
    End Property
    Public Property BackupFinishDate() As Date
        Get
            Return m_BackupFinishDate
        End Get
        Set(ByVal Value As Date)
            m_BackupFinishDate = Value
        End Set
    End Property
    Public Property Compressed() As Integer
        Get
            Return m_Compressed
        End Get
        Set(ByVal Value As Integer)
            m_Compressed = Value
        End Set
    End Property
    Public Property BackupType() As String
        Get
            Return m_BackupType
        End Get
        Set(ByVal Value As String)
            m_BackupType = Value
        End Set
    End Property
    Public Property DeviceType() As Integer
        Get
            Return m_DeviceType
        End Get
        Set(ByVal Value As Integer)
            m_DeviceType = Value
        End Set
    End Property
    Public Property FirstLSN() As String
        Get
            Return m_FirstLSN
        End Get
        Set(ByVal Value As String)
            m_FirstLSN = Value
        End Set
    End Property
    Public Property LastLSN() As String
        Get
            Return m_LastLSN
        End Get
        Set(ByVal Value As String)
            m_LastLSN = Value
        End Set
    End Property
    Public Property CheckpointLSN() As String
        Get
            Return m_CheckpointLSN
        End Get
        Set(ByVal Value As String)
            m_CheckpointLSN = Value
        End Set
    End Property
    Public Property DatabaseBackupLSN() As String
        Get
            Return m_DatabaseBackupLSN
        End Get
        Set(ByVal Value As String)
            m_DatabaseBackupLSN = Value
        End Set
    End Property
    Public Property DifferentialBaseLSN() As String
        Get
            Return m_DifferentialBaseLSN
        End Get
        Set(ByVal Value As String)
            m_DifferentialBaseLSN = Value
        End Set
    End Property
    Public Property BackupTypeDescription() As String
        Get
            Return m_BackupTypeDescription
        End Get
        Set(ByVal Value As String)
            m_BackupTypeDescription = Value
        End Set
    End Property
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Attach overwrites BackupName, Position, ServerName, DatabaseName, both backup dates and
    ''' MachineName, and touches nothing else, so a reused item keeps its other values. The row must
    ''' have at least 29 columns, because index 28 is read last. Otherwise an
    ''' IndexOutOfRangeException is raised after the earlier properties are already set.
    ''' </summary>
    Friend Sub Attach(ByRef row As DataRow)
        ' ToString turns a DBNull cell into an empty string, so the text properties never fail on
        ' missing values.
        BackupName = row(DEF_BACKUPNAME).ToString
        ' A DBNull here cannot convert to Integer and throws InvalidCastException; numeric text
        ' such as "3" converts to 3.
        Position = row(DEF_POSITION)
        ServerName = row(DEF_SERVERNAME).ToString
        DatabaseName = row(DEF_DATABASENAME).ToString
        ' Convert.ToDateTime throws InvalidCastException for a DBNull cell, so both date columns
        ' must hold values.
        BackupStartDate = Convert.ToDateTime(row(DEF_BACKUPSTARTDATE))
        BackupFinishDate = Convert.ToDateTime(row(DEF_BACKUPFINISHDATE))
        MachineName = row(DEF_MACHINENAME).ToString
    End Sub
End Class

<ComClass(SMOBackupFileHeadItemCollection.ClassId, SMOBackupFileHeadItemCollection.InterfaceId, SMOBackupFileHeadItemCollection.EventsId)> _
Public Class SMOBackupFileHeadItemCollection
    Public Const ClassId As String = "ba6af9da-5c3d-4ace-bd37-47cf13f786b4"
    Public Const InterfaceId As String = "5931b843-fc07-4692-8b57-d523bea25bbd"
    Public Const EventsId As String = "eaa731fb-bac8-477e-983b-6ead2a3887ea"
    ''' <summary>
    ''' Entries keep insertion order, duplicates are allowed and Add does not check for Nothing.
    ''' </summary>
    Private m_cols As New List(Of SMOBackupFileHeadItem)
    Public Sub Add(ByVal vItem As SMOBackupFileHeadItem)
        m_cols.Add(vItem)
    End Sub
    Public Function GetCount() As Integer
        Return m_cols.Count
    End Function
    ''' <summary>
    ''' Indexes are zero-based. With 3 entries, index 3 fails 3 &gt; 2 and returns Nothing, while
    ''' index 2 returns the last entry. On an empty list any index of 0 or more returns Nothing. A
    ''' negative index passes the check, and List.Item then throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Function Item(ByVal iIndex As Integer) As SMOBackupFileHeadItem
        If iIndex > GetCount() - 1 Then
            Return Nothing
        End If
        Return m_cols.Item(iIndex)
    End Function
    ''' <summary>
    ''' Clear empties the list but leaves the removed items themselves unchanged.
    ''' </summary>
    Public Sub Clear()
        m_cols.Clear()
    End Sub
End Class
