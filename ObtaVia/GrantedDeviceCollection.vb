' Wraps an ArrayList of GrantedDeviceClass records as a serializable ICollection, searched by host
' name or IP address. Find and FindIPAddress return the first matching position or -1, and Save,
' Remove and Items work with those positions. getList flattens the records into a two-row string
' array of host names and device types. SyncRoot is the collection itself and it adds no locking
' of its own.
Option Strict Off
Option Explicit On
Imports System
Imports System.Collections
<Serializable()> Public Class GrantedDeviceCollection
    Implements ICollection
    Private GrantedArray As New ArrayList

    ''' <summary>
    ''' Throws for an index outside 0 to Count-1, as ArrayList does.
    ''' </summary>
    Default Public ReadOnly Property Items(ByVal index As Integer) As GrantedDeviceClass
        Get
            Return CType(GrantedArray(index), GrantedDeviceClass)
        End Get
    End Property

    Public Sub CopyTo(ByVal a As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        GrantedArray.CopyTo(a, index)
    End Sub
    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Count = GrantedArray.Count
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
        GetEnumerator = GrantedArray.GetEnumerator
    End Function
    ''' <summary>
    ''' Appends without checking for an existing host name, so duplicates can occur and Find returns
    ''' only the first; the result is the new count, not the new index.
    ''' </summary>
    Public Function Add(ByVal newDeviceType As GrantedDeviceClass) As Integer
        GrantedArray.Add(newDeviceType)
        Return GrantedArray.Count
    End Function

    ''' <summary>
    ''' Returns the count after removal; an out-of-range index is caught and the function returns 0,
    ''' the Integer default.
    ''' </summary>
    Public Function Remove(ByVal Index As Integer) As Integer
        Try
            GrantedArray.RemoveAt(Index)
            Return GrantedArray.Count
        Catch
            ' nothing yet
        End Try
    End Function

    ''' <summary>
    ''' Replaces the entry whose Hostname matches; a device with an unknown host name is not added.
    ''' </summary>
    Public Sub Save(ByVal GrantedDevice As GrantedDeviceClass)
        Dim Hostname As String = GrantedDevice.Hostname
        Dim Index As Integer = Find(Hostname)
        If Index >= 0 Then GrantedArray.Item(Index) = GrantedDevice
    End Sub
    ''' <summary>
    ''' Row 0 holds host names and row 1 device types, one column per device, so three devices give
    ''' a 2-by-3 array. With no devices the result is a 1-by-1 array holding Nothing.
    ''' </summary>
    Public Function getList() As System.Array
        Dim a(0, 0) As String
        If GrantedArray.Count > 0 Then
            ReDim a(1, GrantedArray.Count - 1)
            For i As Long = 0 To GrantedArray.Count - 1
                a(0, i) = GrantedArray(CInt(i)).hostname
                a(1, i) = GrantedArray(CInt(i)).devicetype
            Next
        Else
            ReDim a(0, 0)   'return a Null array
        End If
        Return a
    End Function
    ''' <summary>
    ''' Linear scan that returns the first index whose Hostname equals the argument; no match, or an
    ''' item that fails the cast, gives -1.
    ''' </summary>
    Public Function Find(ByVal Hostname As String) As Integer
        Dim SingleGrantedDevice As New GrantedDeviceClass
        Try
            For i As Long = 0 To GrantedArray.Count - 1
                SingleGrantedDevice = CType(GrantedArray(CInt(i)), GrantedDeviceClass)
                If SingleGrantedDevice.Hostname = Hostname Then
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
    ''' Same scan on the IPAddress strings; addresses are compared as text, so two differently
    ''' written forms of one address do not match.
    ''' </summary>
    Public Function FindIPAddress(ByVal IPAddress As String) As Integer
        Dim SingleGrantedDevice As New GrantedDeviceClass
        Dim i As Long
        Dim CollectionIpAddress As String
        Try

            For i = 0 To GrantedArray.Count - 1
                SingleGrantedDevice = CType(GrantedArray(CInt(i)), GrantedDeviceClass)
                CollectionIpAddress = SingleGrantedDevice.IPAddress
                If CollectionIpAddress = IPAddress Then
                    Return CInt(i)
                End If
            Next
            Return -1
        Catch
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns True on the first host-name match; otherwise the function ends with the Boolean
    ''' default, so an empty collection or no match gives False.
    ''' </summary>
    Public Function Exist(ByVal Hostname As String) As Boolean
        Dim SingleGrantedDevice As New GrantedDeviceClass
        Try
            If GrantedArray.Count > 0 Then
                For i As Long = 0 To GrantedArray.Count - 1
                    SingleGrantedDevice = CType(GrantedArray(CInt(i)), GrantedDeviceClass)
                    If SingleGrantedDevice.Hostname = Hostname Then
                        Return True
                    End If
                Next i
                SingleGrantedDevice = Nothing
            End If
        Catch
            ' nothing yet
        End Try
    End Function


End Class
