' Holds notGrantedDeviceClass records, each a host name with a syslog counter, as a serializable
' ICollection keyed by host name. Find locates the first record for a host name, and Save, Remove
' and DeleteSource act on that position. Items is the indexer callers use, while Item repeats the
' same lookup for XML serialization. getList turns the records into a two-row array of host names
' and counts.
Option Strict Off
Option Explicit On
Imports System
Imports System.Collections
<Serializable()> Public Class NotGrantedDeviceCollection
    Implements ICollection
    Private NotGrantedArray As New ArrayList

    Default Public ReadOnly Property Items(ByVal index As Integer) As notGrantedDeviceClass
        Get
            Return CType(NotGrantedArray(index), notGrantedDeviceClass)
        End Get
    End Property
    ''' <summary>
    ''' XmlSerializer reads a collection's entries through a property named Item (get_Item), so
    ''' notgranted.xml is written through this one; callers use Items.
    ''' </summary>
    Public ReadOnly Property Item(ByVal index As Integer) As notGrantedDeviceClass
        Get
            Return Items(index)
        End Get
    End Property

    Public Sub CopyTo(ByVal a As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        NotGrantedArray.CopyTo(a, index)
    End Sub
    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Count = NotGrantedArray.Count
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

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = NotGrantedArray.GetEnumerator
    End Function
    ''' <summary>
    ''' Appends without a duplicate check and returns the new count; a later Find or DeleteSource
    ''' reaches only the first record for a host name.
    ''' </summary>
    Public Function Add(ByVal newDeviceType As notGrantedDeviceClass) As Integer
        NotGrantedArray.Add(newDeviceType)
        Return NotGrantedArray.Count
    End Function

    ''' <summary>
    ''' An out-of-range index is caught and 0 is returned.
    ''' </summary>
    Public Function Remove(ByVal Index As Integer) As Integer
        Try
            NotGrantedArray.RemoveAt(Index)
            Return NotGrantedArray.Count
        Catch
            ' nothing yet
        End Try
    End Function

    Public Sub Save(ByVal NotGrantedDevice As notGrantedDeviceClass)
        Dim Hostname As String = NotGrantedDevice.HostName
        Dim Index As Integer = Find(Hostname)
        If Index >= 0 Then NotGrantedArray.Item(Index) = NotGrantedDevice
    End Sub
    ''' <summary>
    ''' Row 0 gets host names and row 1 the syslog counts, which the late-bound assignment under
    ''' Option Strict Off turns into strings, so a count of 42 is stored as "42". An empty
    ''' collection yields a 1-by-1 array holding Nothing.
    ''' </summary>
    Public Function getList() As System.Array
        Dim a(0, 0) As String
        If NotGrantedArray.Count > 0 Then
            ReDim a(1, NotGrantedArray.Count - 1)
            For i As Long = 0 To NotGrantedArray.Count - 1
                a(0, i) = NotGrantedArray(CInt(i)).hostname
                a(1, i) = NotGrantedArray(CInt(i)).syslogcount
            Next
        Else
            ReDim a(0, 0)   'return a Null array
        End If
        Return a
    End Function
    ''' <summary>
    ''' Returns the first index whose HostName equals the argument, or -1 when nothing matches or an
    ''' item fails the cast.
    ''' </summary>
    Public Function Find(ByVal Hostname As String) As Integer
        Dim SingleGrantedDevice As New notGrantedDeviceClass
        Try
            For i As Long = 0 To NotGrantedArray.Count - 1
                SingleGrantedDevice = CType(NotGrantedArray(CInt(i)), notGrantedDeviceClass)
                If SingleGrantedDevice.HostName = Hostname Then
                    Return CInt(i)
                End If
            Next i
            SingleGrantedDevice = Nothing
        Catch
            ' nothing yet
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Ends with the Boolean default False when the collection is empty or no host name matches.
    ''' </summary>
    Public Function Exist(ByVal Hostname As String) As Boolean
        Dim SingleGrantedDevice As New notGrantedDeviceClass
        Try
            If NotGrantedArray.Count > 0 Then
                For i As Long = 0 To NotGrantedArray.Count - 1
                    SingleGrantedDevice = CType(NotGrantedArray(CInt(i)), notGrantedDeviceClass)
                    If SingleGrantedDevice.HostName = Hostname Then
                        Return True
                    End If
                Next i
                SingleGrantedDevice = Nothing
            End If
        Catch
            ' nothing yet
        End Try
    End Function
    ''' <summary>
    ''' Removes only the first record whose host name equals Source; an unknown Source leaves the
    ''' collection unchanged.
    ''' </summary>
    Public Sub DeleteSource(ByVal Source As String)
        Try
            Dim Index As Integer = Find(Source)
            If Index >= 0 Then
                Remove(Index)
            End If
        Catch
        End Try
    End Sub
End Class
''' <summary>
''' Record for a device outside the granted list; syslogCount is the value getList reports next to
''' the host name.
''' </summary>
Public Class notGrantedDeviceClass
    Public HostName As String
    Public syslogCount As Long
End Class
