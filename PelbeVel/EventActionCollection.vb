''' <summary>
''' The event actions of one device (its policy), kept in an ArrayList and found by position, by
''' LogMessageName or by alert ID. The server saves it as the device's profile XML file.
''' </summary>
<Serializable()> Public Class EventActionCollection
    Implements System.Collections.ICollection
    Public PolicyDescription As String
    Private EventActionArray As New ArrayList

    Default Public Property Item(ByVal index As Integer) As mLogMessageEventAction
        Get
            Return DirectCast(EventActionArray(index), mLogMessageEventAction)
        End Get
        Set(ByVal Value As mLogMessageEventAction)
            EventActionArray(index) = Value
        End Set
    End Property

    Public Sub CopyTo(ByVal a As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        EventActionArray.CopyTo(a, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return EventActionArray.Count
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return EventActionArray.GetEnumerator()
    End Function

    Public Function Add(ByVal EventAction As mLogMessageEventAction) As Integer
        EventActionArray.Add(EventAction)
        Return EventActionArray.Count
    End Function

    ''' <summary>
    ''' Returns the count after removal; an invalid index leaves the list as it was.
    ''' </summary>
    Public Function Remove(ByVal Index As Integer) As Integer
        If Index >= 0 And Index < EventActionArray.Count Then EventActionArray.RemoveAt(Index)
        Return EventActionArray.Count
    End Function

    ''' <summary>
    ''' Replaces the action with the same LogMessageName; an unknown name is not added.
    ''' </summary>
    Public Sub Save(ByVal EventAction As mLogMessageEventAction)
        Dim index As Integer = Find(EventAction.LogMessageName)
        If index >= 0 Then EventActionArray(index) = EventAction
    End Sub

    ''' <summary>
    ''' Returns the index of the action with this LogMessageName, or -1 when none has it.
    ''' </summary>
    Public Function Find(ByVal LogMessageName As String) As Integer
        For CurrentIndex As Integer = 0 To EventActionArray.Count - 1
            If DirectCast(EventActionArray(CurrentIndex), mLogMessageEventAction).LogMessageName = LogMessageName Then
                Return CurrentIndex
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns the action with this LogMessageName, or Nothing.
    ''' </summary>
    Public Function FindLogMessage(ByVal LogMessageName As String) As mLogMessageEventAction
        Dim index As Integer = Find(LogMessageName)
        If index = -1 Then Return Nothing
        Return DirectCast(EventActionArray(index), mLogMessageEventAction)
    End Function

    Public Function Exist(ByVal LogMessageName As String) As Boolean
        Return Find(LogMessageName) >= 0
    End Function

    ''' <summary>
    ''' Returns the index of the action that holds this alert ID, itself or in one of its prefixes,
    ''' or -1.
    ''' </summary>
    Public Function FindAlertID(ByVal AlertID As String) As Integer
        For CurrentIndex As Integer = 0 To EventActionArray.Count - 1
            Dim EventAction As mLogMessageEventAction = DirectCast(EventActionArray(CurrentIndex), mLogMessageEventAction)
            If EventAction.AlertID = AlertID Then Return CurrentIndex
            For Each Prefix As LogMessagePrefix In EventAction.PrefixArray
                If Prefix.AlertID = AlertID Then Return CurrentIndex
            Next
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The actions as an untyped array.
    ''' </summary>
    Public Function getList() As Array
        Return EventActionArray.ToArray
    End Function
End Class
