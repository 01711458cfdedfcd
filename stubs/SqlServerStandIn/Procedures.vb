' Part of a stand-in for SQL Server used to run and test GalaxyTrack (not the real server).
Imports System.Text.RegularExpressions
Imports Row = System.Collections.Generic.Dictionary(Of String, Object)

Namespace SqlServerStandIn

    ''' <summary>The stored procedures GalaxyTrack calls, done on the in-memory tables. Callers hold SqlData.Sync.</summary>
    Friend NotInheritable Class Procedures
        ''' <summary>Procedure name -> {name, parameter names...}.</summary>
        Private Shared ReadOnly Signatures As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)

        Shared Sub New()
            For Each s As String In {"GetStationList", "StationInsert Name Description IPAddress Alias", "StationUpdate Name Description IPAddress Alias",
                    "StationDelete Name", "LogEvent Timestamp Level Message",
                    "GT_GetStationList", "GT_AddNewStation Name Description StationType StationAlias", "GT_UpdateStation Name Description StationType StationAlias",
                    "GT_DeleteStation Name", "GT_LogEvent Timestamp logLevel message", "GT_GetUnPostedTagObservationCount",
                    "GT_GetUnpostedTagObservations numTransactions", "GT_GetNextUnpostedTagObservation", "GT_UpdateTagObservationPostDate dateToBePosted Id",
                    "spGalaxyTrackGetStationMasterByIPAddress IPAddress", "spGalaxyTrackGetAllStationMasters", "spGalaxyTrackSerialNumberIsDuplicate SerialNumber CustomerNbr",
                    "spGalacyTrackGetLastSalesOrder ShopOrderNbr NewSalesOrderNumber",
                    "spGalaxyTrackInsertTagObservationDetail Timestamp TagNumber SerialNumber SerialNumberOrderNumber1 SerialNumberOrderNumber2 " &
                    "SerialNumberOrderLotNumber SerialNumberCustomerNumber StationName ReaderId Antenna TagRead ErrorCode Code1 OrderNumber LotNumber CustomerNumber",
                    "spGalacyTrackGetShopOrderData ShopOrderNbr"}
                Dim p As String() = s.Split(" "c)
                Signatures(p(0)) = p
            Next
        End Sub

        ''' <summary>Runs a procedure; Args maps parameter names without '@' to values.</summary>
        Public Shared Sub Run(ByVal Cat As Dictionary(Of String, Table), ByVal Name As String, ByVal Args As Dictionary(Of String, Object), ByVal W As TokenWriter)
            Dim sig As String() = Nothing
            If Not Signatures.TryGetValue(Name, sig) Then Throw New SqlFault(2812, 16, "Could not find stored procedure '" & Name & "'.")
            Dim pars As String() = sig.Skip(1).ToArray()
            For Each k As String In Args.Keys
                If Not pars.Contains(k, StringComparer.OrdinalIgnoreCase) Then Throw New SqlFault(8145, 16, "@" & k & " is not a parameter for procedure " & sig(0) & ".")
            Next
            For Each k As String In pars
                If Not Args.ContainsKey(k) Then Throw New SqlFault(201, 16, "Procedure or function '" & sig(0) & "' expects parameter '@" & k & "', which was not supplied.")
            Next
            Dim st As Table = Cat("Stations"), ev As Table = Cat("EventLog"), tl As Table = Cat("TagObservationLog")
            Dim unposted As Func(Of List(Of Row)) = Function() tl.Rows.Where(Function(r) Table.Cell(r, "PostDate") Is DBNull.Value).OrderBy(Function(r) Table.Cell(r, "Id")).ToList()
            Const TagCols As String = "Id Timestamp ReaderName StationName ReaderId Antenna Rssi ErrorCode Tag=TagNumber"
            Select Case sig(0)
                Case "GetStationList" : Emit(W, st, "Name Description IPAddress Alias", st.Rows)
                Case "StationInsert" : st.Insert(Args) : W.Count(1)
                Case "StationUpdate" : W.Count(Update(st, "Name", Args))
                Case "StationDelete", "GT_DeleteStation" : W.Count(Delete(st, "Name", Args("Name")))
                Case "LogEvent" : ev.Insert(Args) : W.Count(1)
                Case "GT_GetStationList" : Emit(W, st, "Name Description StationType StationAlias=Alias", st.Rows)
                Case "GT_AddNewStation" : st.Insert(Map(Args, "StationAlias=Alias")) : W.Count(1)
                Case "GT_UpdateStation" : W.Count(Update(st, "Name", Map(Args, "StationAlias=Alias")))
                Case "GT_LogEvent" : ev.Insert(Map(Args, "logLevel=Level")) : W.Count(1)
                Case "GT_GetUnPostedTagObservationCount" : Scalar(W, "i", unposted().Count)
                Case "GT_GetUnpostedTagObservations" : Emit(W, tl, TagCols, unposted().Take(CInt(Args("numTransactions"))))
                Case "GT_GetNextUnpostedTagObservation" : Emit(W, tl, TagCols, unposted().Take(1))
                Case "GT_UpdateTagObservationPostDate" : W.Count(Update(tl, "Id", Map(Args, "dateToBePosted=PostDate")))
                Case "spGalaxyTrackGetStationMasterByIPAddress"
                    Emit(W, st, "Name Description LocationId=IPAddress StationAlias=Alias", st.Rows.Where(Function(r) Table.Eq(Table.Cell(r, "IPAddress"), Table.Coerce(Args("IPAddress"), "t"))))
                Case "spGalaxyTrackGetAllStationMasters" : Emit(W, st, "Name Description LocationId=IPAddress StationAlias=Alias", st.Rows)
                Case "spGalaxyTrackSerialNumberIsDuplicate"
                    Dim sn As Object = Table.Coerce(Args("SerialNumber"), "t"), cust As Object = Table.Coerce(Args("CustomerNbr"), "t")
                    Scalar(W, "i", tl.Rows.Where(Function(r) Table.Eq(Table.Coerce(Table.Cell(r, "SerialNumber"), "t"), sn) AndAlso Table.Eq(Table.Cell(r, "SerialNumberCustomerNumber"), cust)).Count())
                Case "spGalacyTrackGetLastSalesOrder"
                    Dim order As Object = Table.Coerce(Args("ShopOrderNbr"), "t")
                    Scalar(W, "l", tl.Rows.Where(Function(r) Table.Eq(Table.Cell(r, "OrderNumber"), order) AndAlso Table.Cell(r, "SerialNumber") IsNot DBNull.Value).
                        Select(Function(r) CLng(Table.Cell(r, "SerialNumber"))).DefaultIfEmpty(0L).Max())
                Case "spGalaxyTrackInsertTagObservationDetail"
                    Dim vals As New Row(Args, StringComparer.OrdinalIgnoreCase)
                    vals("ReaderName") = Args("StationName") : vals("Rssi") = 0
                    tl.Insert(vals) : W.Count(1)
                Case "spGalacyTrackGetShopOrderData"
                    Dim so As Table = Cat("ShopOrders"), nbr As Object = Table.Coerce(Args("ShopOrderNbr"), "t")
                    Emit(W, so, "CustomerNbr SalesOrderNbr StartingSerialNumber EndingSerialNumber", so.Rows.Where(Function(r) Table.Eq(Table.Cell(r, "ShopOrderNbr"), nbr)))
            End Select
        End Sub

        ''' <summary>sp_executesql: only the two purge statements of the DatabasePurgeManager. Returns @rowCnt in Outputs.</summary>
        Public Shared Sub ExecuteSql(ByVal Cat As Dictionary(Of String, Table), ByVal Statement As String, ByVal Args As Dictionary(Of String, Object), ByVal W As TokenWriter, ByVal Outputs As Dictionary(Of String, Object))
            ' sp_executesql here accepts only these purge statements or a bare procedure name, and
            ' any other text gets error 102, whereas SQL Server runs any valid T-SQL it is given.
            Dim m As Match = Regex.Match(If(Statement, ""), "^\s*DELETE\s+TOP\s*\(\s*@batch\s*\)\s+(EventLog|TagObservationLog)\s+WHERE\s+Timestamp\s*<\s*@purgeDate\s+SELECT\s+@rowCnt\s*=\s*@@ROWCOUNT\s*;?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success AndAlso BareName(Statement) IsNot Nothing Then ' like SQL Server: the declared parameters are not passed on
                Run(Cat, BareName(Statement), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), W)
                Return
            End If
            If Not m.Success Then Throw SyntaxError(Statement)
            For Each k As String In {"batch", "purgeDate"}
                If Not Args.ContainsKey(k) Then Throw New SqlFault(137, 15, "Must declare the scalar variable ""@" & k & """.")
            Next
            Dim t As Table = Cat(m.Groups(1).Value), before As DateTime = CDate(Args("purgeDate"))
            ' Rows go oldest Timestamp first, so TOP (@batch) always removes the same rows here;
            ' SQL Server's DELETE TOP without ORDER BY removes whichever qualifying rows it
            ' reaches first, in no guaranteed order.
            Dim gone As New HashSet(Of Row)(t.Rows.Where(Function(r) TypeOf Table.Cell(r, "Timestamp") Is DateTime AndAlso CDate(Table.Cell(r, "Timestamp")) < before).
                OrderBy(Function(r) CDate(Table.Cell(r, "Timestamp"))).Take(CInt(Args("batch"))))
            t.Rows.RemoveAll(Function(r) gone.Contains(r))
            W.Count(gone.Count)
            Outputs("rowCnt") = gone.Count
        End Sub

        ''' <summary>The procedure name when Text is just a name, optionally after EXEC; else Nothing.</summary>
        Public Shared Function BareName(ByVal Text As String) As String
            Dim m As Match = Regex.Match(If(Text, ""), "^\s*(?:EXEC(?:UTE)?\s+)?(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*;?\s*$", RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value, Nothing)
        End Function

        Public Shared Function SyntaxError(ByVal Text As String) As SqlFault
            Dim word As String = If(Text, "").Trim().Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, 2)(0)
            Return New SqlFault(102, 15, "Incorrect syntax near '" & word & "'.")
        End Function

        ''' <summary>A result set; Spec lists output columns, 'Out=Source' renames a table column.</summary>
        Private Shared Sub Emit(ByVal W As TokenWriter, ByVal T As Table, ByVal Spec As String, ByVal Rows As IEnumerable(Of Row))
            Dim outs As String() = Spec.Split(" "c).Select(Function(s) s.Split("="c)(0)).ToArray()
            Dim src As String() = Spec.Split(" "c).Select(Function(s) s.Split("="c).Last()).ToArray()
            W.Result(outs, src.Select(Function(c) T.Types(c)).ToArray(), Rows.Select(Function(r) src.Select(Function(c) Table.Cell(r, c)).ToArray()).ToList())
        End Sub

        ''' <summary>A one-row, one-column result without a column name.</summary>
        Private Shared Sub Scalar(ByVal W As TokenWriter, ByVal Type As String, ByVal Value As Object)
            W.Result({""}, {Type}, {New Object() {Value}})
        End Sub

        ''' <summary>Copies Args with parameters renamed to columns ('param=Column ...').</summary>
        Private Shared Function Map(ByVal Args As Dictionary(Of String, Object), ByVal Spec As String) As Row
            Dim d As New Row(Args, StringComparer.OrdinalIgnoreCase)
            For Each s As String In Spec.Split(" "c)
                Dim p As String() = s.Split("="c)
                d(p(1)) = d(p(0)) : d.Remove(p(0))
            Next
            Return d
        End Function

        ''' <summary>UPDATE t SET (the other values) WHERE Key = value; returns the rows matched.</summary>
        Private Shared Function Update(ByVal T As Table, ByVal Key As String, ByVal Values As Row) As Integer
            Dim keyValue As Object = Table.Coerce(Values(Key), T.Types(Key))
            Dim sets As Dictionary(Of String, Object) = Values.Where(Function(p) Not p.Key.Equals(Key, StringComparison.OrdinalIgnoreCase)).
                ToDictionary(Function(p) T.Col(p.Key), Function(p) Table.Coerce(p.Value, T.Types(p.Key)))
            Dim hits As List(Of Row) = T.Rows.Where(Function(r) Table.Eq(Table.Cell(r, Key), keyValue)).ToList()
            For Each r As Row In hits
                For Each p As KeyValuePair(Of String, Object) In sets
                    r(p.Key) = p.Value
                Next
            Next
            Return hits.Count
        End Function

        Private Shared Function Delete(ByVal T As Table, ByVal Key As String, ByVal Value As Object) As Integer
            Dim v As Object = Table.Coerce(Value, T.Types(Key))
            Return T.Rows.RemoveAll(Function(r) Table.Eq(Table.Cell(r, Key), v))
        End Function
    End Class

End Namespace
