' Looks up reference data in the LiteDB file MacOUI.db under AppPath: MAC vendors by address
' prefix and enterprise entries by OID number. Each call opens and disposes its own database
' handle and returns Nothing on any exception.
Imports LiteDB
Imports PelbeVel

Module dbLite_Services

    Public Function findMacVendorByMacPrefix(MacPrefix As String) As List(Of MACVendors)
        Dim col As LiteCollection(Of MACVendors)
        Dim LiteDBPath As String = AppPath
        Try
            Using LiteDB As LiteDatabase = New LiteDatabase(LiteDBPath & "\MacOUI.db")
                ' Separators are stripped, letters upper-cased and the text cut to six characters,
                ' so "00:1a:2b:3c:4d:5e" becomes "001A2B" before the prefix match.
                MacPrefix = MacPrefix.Replace(":", "").Replace(".", "").Replace("-", "").ToUpper
                If MacPrefix.Length > 6 Then MacPrefix = MacPrefix.Substring(0, 6)
                col = LiteDB.GetCollection(Of MACVendors)("MacVendors")
                findMacVendorByMacPrefix = col.Find(Query.StartsWith("MACPrefix", MacPrefix)).ToList()
            End Using
        Catch ex As Exception
            findMacVendorByMacPrefix = Nothing
        Finally
            col = Nothing
        End Try

    End Function

    Public Function findEnterprisesByOID(OID As Long) As List(Of Enterprises)
        Dim LiteDBPath As String = AppPath
        Try
            Using LiteDB As LiteDatabase = New LiteDatabase(LiteDBPath & "\MacOUI.db")
                Dim col As LiteCollection(Of Enterprises) = LiteDB.GetCollection(Of Enterprises)("Enterprises")
                ' Exact match on the OID field; a number with no entry gives an empty list, not
                ' Nothing.
                findEnterprisesByOID = col.Find(Query.EQ("OID", OID)).ToList()
            End Using
        Catch ex As Exception
            findEnterprisesByOID = Nothing
        End Try

    End Function

End Module
