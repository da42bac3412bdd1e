''' <summary>
''' A COM-visible list of strings. Add appends, GetCount and Item read, and Clear empties it. Item
''' returns String.Empty for an index past the end; for example, with three entries Item(3) gives an
''' empty string, while a negative index still goes to the list indexer.
''' </summary>
<ComClass(SMOStringCollection.ClassId, SMOStringCollection.InterfaceId, SMOStringCollection.EventsId)> _
Public Class SMOStringCollection

    Public Const ClassId As String = "06705a6d-5dc2-4219-a38e-a412e46bf27a"
    Public Const InterfaceId As String = "301616d5-1a06-44a9-b2e5-159db80371fc"
    Public Const EventsId As String = "bd92f98b-b788-4ea9-9c6d-7d17cf759bd1"

    Private stringList As List(Of String)

    Public Sub New()
        MyBase.New()
        stringList = New List(Of String)
    End Sub

    Public Sub Add(ByVal strValue As String)
        stringList.Add(strValue)
    End Sub

    Public Function GetCount() As Integer
        Return stringList.Count
    End Function

    Public Function Item(ByVal iIndex As Integer) As String
        If iIndex <= GetCount() - 1 Then
            Return stringList(iIndex)
        End If
        Return String.Empty
    End Function

    Public Sub Clear()
        stringList.Clear()
    End Sub

End Class
