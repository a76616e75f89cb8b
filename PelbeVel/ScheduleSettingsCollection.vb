''' <summary>
''' Keeps ScheduleSettings in an ArrayList and looks them up by position or by ScheduleSettingsID.
''' The server saves it as schedules.xml.
''' </summary>
<Serializable()> Public Class ScheduleSettingsCollection
    Implements System.Collections.ICollection
    Private ScheduleArray As New ArrayList

    Default Public Property Item(ByVal index As Integer) As ScheduleSettings
        Get
            Return DirectCast(ScheduleArray(index), ScheduleSettings)
        End Get
        Set(ByVal Value As ScheduleSettings)
            ScheduleArray(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when no schedule has this ID.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal ScheduleSettingsID As String) As ScheduleSettings
        Get
            Dim index As Integer = Find(ScheduleSettingsID)
            If index = -1 Then Return Nothing
            Return DirectCast(ScheduleArray(index), ScheduleSettings)
        End Get
    End Property

    Public Sub CopyTo(ByVal a As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        ScheduleArray.CopyTo(a, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return ScheduleArray.Count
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
        Return ScheduleArray.GetEnumerator()
    End Function

    Public Function Add(ByVal Settings As ScheduleSettings) As Integer
        ScheduleArray.Add(Settings)
        Return ScheduleArray.Count
    End Function

    ''' <summary>
    ''' Returns the count after removal; an invalid index leaves the list as it was.
    ''' </summary>
    Public Function Remove(ByVal Index As Integer) As Integer
        If Index >= 0 And Index < ScheduleArray.Count Then ScheduleArray.RemoveAt(Index)
        Return ScheduleArray.Count
    End Function

    ''' <summary>
    ''' Removes the schedule with this ID, if there is one, and returns the count.
    ''' </summary>
    Public Function Remove(ByVal ScheduleSettingsID As String) As Integer
        Return Remove(Find(ScheduleSettingsID))
    End Function

    ''' <summary>
    ''' Replaces the entry with the same ScheduleSettingsID; settings with an unknown ID are not
    ''' added.
    ''' </summary>
    Public Sub Save(ByVal Settings As ScheduleSettings)
        Dim index As Integer = Find(Settings.ScheduleSettingsID)
        If index >= 0 Then ScheduleArray(index) = Settings
    End Sub

    ''' <summary>
    ''' Returns the index of the schedule with this ID, or -1 when none has it.
    ''' </summary>
    Public Function Find(ByVal ScheduleSettingsID As String) As Integer
        For CurrentIndex As Integer = 0 To ScheduleArray.Count - 1
            If DirectCast(ScheduleArray(CurrentIndex), ScheduleSettings).ScheduleSettingsID = ScheduleSettingsID Then
                Return CurrentIndex
            End If
        Next
        Return -1
    End Function
End Class
