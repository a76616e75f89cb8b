Imports System.Reflection
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports PelbeVel

''' <summary>
''' Example admin client: calls one operation of the server's Remoting API (ISyslogServerManager at
''' tcp://127.0.0.1:3897/ObtaVia.soap) by name, with its arguments from the command line, and
''' prints the result. Example: ObtaViaClient ServerLogin admin secret
''' </summary>
Module ObtaViaClient
    ''' <summary>
    ''' Every call goes to this fixed address on the local machine, port 3897, at the ObtaVia.soap
    ''' object URI.
    ''' </summary>
    Const ServerUrl As String = "tcp://127.0.0.1:3897/ObtaVia.soap"

    ''' <summary>
    ''' Returns the process exit code. It returns 2 for a usage or lookup problem, found before any
    ''' connection is made. It returns 1 when argument conversion or the remote call throws, and 0
    ''' on success. Args(0) names the operation, and the remaining entries are its arguments in
    ''' declaration order.
    ''' </summary>
    Function Main(ByVal Args As String()) As Integer
        If Args.Length = 0 Then
            Console.WriteLine("Usage: ObtaViaClient <operation> [arguments ...]   (an ISyslogServerManager operation, e.g. getDevices)")
            Return 2
        End If
        ' Matches the name without regard to case and also matches the argument count, so
        ' overloads with different parameter counts are told apart. Example: "getdevices" with no
        ' further arguments finds a parameterless GetDevices. Array.Find returns the first match
        ' in GetMethods order.
        Dim Operation As MethodInfo = Array.Find(GetType(ISyslogServerManager).GetMethods(),
            Function(m) String.Equals(m.Name, Args(0), StringComparison.OrdinalIgnoreCase) AndAlso m.GetParameters().Length = Args.Length - 1)
        If Operation Is Nothing Then
            Console.WriteLine("No operation " & Args(0) & " with " & (Args.Length - 1) & " arguments in ISyslogServerManager")
            Return 2
        End If
        Try
            ChannelServices.RegisterChannel(New TcpChannel, False)
            ' GetObject only builds a proxy. A wrong address or a stopped server shows up at
            ' Invoke below and lands in the Catch.
            Dim Manager As ISyslogServerManager = CType(Activator.GetObject(GetType(ISyslogServerManager), ServerUrl), ISyslogServerManager)
            Dim Parameters As ParameterInfo() = Operation.GetParameters()
            ' VB array bounds are upper indices, so this gives one slot per parameter. With zero
            ' parameters the bound is -1 and the array is empty.
            Dim Values(Parameters.Length - 1) As Object
            For i As Integer = 0 To Parameters.Length - 1
                ' Args is offset by one because Args(0) holds the operation name. Text that cannot
                ' convert, such as "abc" for an Integer, throws here and exits with 1.
                Values(i) = ToParameterType(Args(i + 1), Parameters(i).ParameterType)
            Next
            Dim Result As Object = Operation.Invoke(Manager, Values)
            ' For a Sub, Invoke returns Nothing, so nothing is printed.
            If Operation.ReturnType IsNot GetType(Void) Then PrintValue(Result, "")
            Return 0
        Catch ex As Exception
            ' Reflection wraps an exception thrown by the invoked method in
            ' TargetInvocationException. Unwrapping it reports the method's own exception type and
            ' message.
            Dim Inner As Exception = If(TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
            Console.WriteLine("Error: " & Inner.GetType().Name & ": " & Inner.Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' ByRef parameters report types such as Int32&amp;, so the element type is used instead. Enums
    ''' parse case-insensitively, and Guid gets its own constructor because Convert.ChangeType does
    ''' not produce it. Everything else converts with the invariant culture, so "1.5" always reads
    ''' the dot as the decimal point.
    ''' </summary>
    Private Function ToParameterType(ByVal Text As String, ByVal ParameterType As Type) As Object
        If ParameterType.IsByRef Then ParameterType = ParameterType.GetElementType()
        If ParameterType.IsEnum Then Return [Enum].Parse(ParameterType, Text, True)
        If ParameterType Is GetType(Guid) Then Return New Guid(Text)
        Return Convert.ChangeType(Text, ParameterType, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Recursive printer. Strings count as simple, so they are not enumerated character by
    ''' character. The DictionaryEntry test comes before IEnumerable, so a Hashtable holding "a"→1
    ''' prints "- a: 1". Each nested enumerable adds another "- " to the indent.
    ''' </summary>
    Private Sub PrintValue(ByVal Value As Object, ByVal Indent As String)
        If IsSimple(Value) Then
            Console.WriteLine(Indent & If(Value Is Nothing, "(nothing)", Value.ToString()))
        ElseIf TypeOf Value Is DataSet Then
            For Each Table As DataTable In CType(Value, DataSet).Tables
                Console.WriteLine(Indent & "[" & Table.TableName & "] " & Table.Rows.Count & " rows")
                Console.WriteLine(Indent & String.Join(vbTab, Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                For Each Row As DataRow In Table.Rows
                    Console.WriteLine(Indent & String.Join(vbTab, Row.ItemArray.Select(Function(v) Convert.ToString(v))))
                Next
            Next
        ElseIf TypeOf Value Is DictionaryEntry Then
            PrintNamed(Convert.ToString(CType(Value, DictionaryEntry).Key), CType(Value, DictionaryEntry).Value, Indent)
        ElseIf TypeOf Value Is IEnumerable Then
            For Each Item As Object In CType(Value, IEnumerable)
                PrintValue(Item, Indent & "- ")
            Next
        Else
            For Each Field As FieldInfo In Value.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
                PrintNamed(Field.Name, Field.GetValue(Value), Indent)
            Next
            For Each Prop As PropertyInfo In Value.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                ' Indexed properties such as Item need index arguments for GetValue, so they are
                ' skipped.
                If Prop.GetIndexParameters().Length = 0 Then PrintNamed(Prop.Name, Prop.GetValue(Value), Indent)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A complex value prints "Name:" alone and then its contents two spaces deeper.
    ''' </summary>
    Private Sub PrintNamed(ByVal Name As String, ByVal Value As Object, ByVal Indent As String)
        If IsSimple(Value) Then
            Console.WriteLine(Indent & Name & ": " & If(Value Is Nothing, "(nothing)", Value.ToString()))
        Else
            Console.WriteLine(Indent & Name & ":")
            PrintValue(Value, Indent & "  ")
        End If
    End Sub

    ''' <summary>
    ''' Date, Decimal and Guid are not primitive types in .NET, so they are listed explicitly to
    ''' keep them from being expanded member by member.
    ''' </summary>
    Private Function IsSimple(ByVal Value As Object) As Boolean
        Return Value Is Nothing OrElse TypeOf Value Is String OrElse Value.GetType().IsPrimitive OrElse Value.GetType().IsEnum OrElse
            TypeOf Value Is Date OrElse TypeOf Value Is Decimal OrElse TypeOf Value Is Guid
    End Function
End Module
