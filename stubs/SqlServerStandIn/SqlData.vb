' Part of a stand-in for SQL Server used to run and test GalaxyTrack (not the real server).
Imports System.Globalization

Namespace SqlServerStandIn

    ''' <summary>A SQL error sent to the client as an ERROR token (Class 11-16 keeps the connection).</summary>
    Friend Class SqlFault
        Inherits Exception
        Public ReadOnly Number As Integer, Severity As Byte

        Public Sub New(ByVal Number As Integer, ByVal Severity As Byte, ByVal Message As String)
            MyBase.New(Message)
            Me.Number = Number : Me.Severity = Severity
        End Sub
    End Class

    ''' <summary>One in-memory table. Column types: t = nvarchar, i = int, d = datetime. A first column Id is an identity.</summary>
    Friend Class Table
        Public ReadOnly Name As String
        Public ReadOnly Columns As New List(Of String)
        Public ReadOnly Types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Rows As New List(Of Dictionary(Of String, Object))
        Private NextId As Integer = 1

        Public Sub New(ByVal Name As String, ByVal Spec As String)
            Me.Name = Name
            For Each c As String In Spec.Split(" "c)
                Dim p As String() = c.Split(":"c)
                Columns.Add(p(0)) : Types(p(0)) = If(p.Length > 1, p(1), "t")
            Next
        End Sub

        ''' <summary>The column's own spelling.</summary>
        Public Function Col(ByVal Name As String) As String
            Dim c As String = Columns.FirstOrDefault(Function(x) x.Equals(Name, StringComparison.OrdinalIgnoreCase))
            If c Is Nothing Then Throw New SqlFault(207, 16, "Invalid column name '" & Name & "'.")
            Return c
        End Function

        ''' <summary>Adds a row (missing columns are NULL); assigns Id when the table has one and it is not given.</summary>
        Public Function Insert(ByVal Values As IDictionary(Of String, Object)) As Dictionary(Of String, Object)
            Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each c As String In Columns
                row(c) = DBNull.Value
            Next
            For Each kv As KeyValuePair(Of String, Object) In Values
                Dim c As String = Col(kv.Key)
                row(c) = Coerce(kv.Value, Types(c))
            Next
            If Name = "Stations" Then
                If row("Name") Is DBNull.Value Then Throw New SqlFault(515, 16, "Cannot insert the value NULL into column 'Name', table 'dbo.Stations'; column does not allow nulls. INSERT fails.")
                If Rows.Any(Function(r) Eq(Cell(r, "Name"), row("Name"))) Then Throw New SqlFault(2627, 16, "Violation of PRIMARY KEY constraint 'PK_Stations'. Cannot insert duplicate key in object 'dbo.Stations'.")
            End If
            If Columns(0) = "Id" Then
                For Each r As Dictionary(Of String, Object) In Rows
                    If TypeOf Cell(r, "Id") Is Integer Then NextId = Math.Max(NextId, CInt(Cell(r, "Id")) + 1)
                Next
                ' An Id supplied by the caller is kept as given, whereas SQL Server refuses an
                ' explicit value for an identity column unless IDENTITY_INSERT is ON.
                If row("Id") Is DBNull.Value Then row("Id") = NextId
                NextId = Math.Max(NextId, CInt(row("Id")) + 1)
            End If
            Rows.Add(row)
            Return row
        End Function

        ''' <summary>Converts a value to a column type (t, i, d); Nothing and DBNull give DBNull.</summary>
        Public Shared Function Coerce(ByVal v As Object, ByVal Type As String) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Try
                Select Case Type
                    Case "i" : Return If(TypeOf v Is String, Integer.Parse(CStr(v).Trim(), inv), Convert.ToInt32(v, inv))
                    Case "d" : Return If(TypeOf v Is String, DateTime.Parse(CStr(v), inv), Convert.ToDateTime(v, inv))
                    ' A datetime turns into text as yyyy-MM-dd HH:mm:ss.fff here, while SQL
                    ' Server's implicit datetime-to-nvarchar conversion uses style 0, as in 'Jan
                    ' 1 2000 12:00AM'.
                    Case Else : Return If(TypeOf v Is DateTime, CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", inv), Convert.ToString(v, inv))
                End Select
            Catch ex As Exception
                Throw New SqlFault(8114, 16, "Error converting data type " & If(TypeOf v Is String, "nvarchar", v.GetType().Name.ToLowerInvariant()) & " to " & If(Type = "i", "int", "datetime") & ".")
            End Try
        End Function

        ''' <summary>A row's value; a missing column reads as DBNull.</summary>
        Public Shared Function Cell(ByVal Row As IDictionary(Of String, Object), ByVal Column As String) As Object
            Dim v As Object = Nothing
            Return If(Row.TryGetValue(Column, v) AndAlso v IsNot Nothing, v, DBNull.Value)
        End Function

        ''' <summary>SQL '=': NULL never matches; text compares case-insensitively ignoring trailing blanks.</summary>
        Public Shared Function Eq(ByVal a As Object, ByVal b As Object) As Boolean
            If a Is Nothing OrElse b Is Nothing OrElse a Is DBNull.Value OrElse b Is DBNull.Value Then Return False
            If TypeOf a Is String AndAlso TypeOf b Is String Then Return String.Equals(CStr(a).TrimEnd(), CStr(b).TrimEnd(), StringComparison.OrdinalIgnoreCase)
            Return a.Equals(b)
        End Function
    End Class

    ''' <summary>The catalogs (databases) of the stand-in. Every catalog has the GalaxyTrack tables and ShopOrders.</summary>
    Public Class SqlData
        ''' <summary>The one lock around all data access.</summary>
        Friend ReadOnly Sync As New Object
        Private ReadOnly Catalogs As New Dictionary(Of String, Dictionary(Of String, Table))(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
            Catalog("GalaxyTrack", True)
        End Sub

        Friend Function Catalog(ByVal Name As String, Optional ByVal Create As Boolean = False) As Dictionary(Of String, Table)
            SyncLock Sync
                Dim c As Dictionary(Of String, Table) = Nothing
                If Not Catalogs.TryGetValue(Name, c) AndAlso Create Then
                    c = New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)
                    For Each t As Table In {
                        New Table("Stations", "Name Description IPAddress Alias StationType"),
                        New Table("EventLog", "Id:i Timestamp:d Level Message"),
                        New Table("TagObservationLog", "Id:i Timestamp:d TagNumber SerialNumber:i SerialNumberOrderNumber1:i SerialNumberOrderNumber2 " &
                                  "SerialNumberOrderLotNumber:i SerialNumberCustomerNumber StationName ReaderId:i Antenna:i TagRead:d ErrorCode:i Code1 " &
                                  "OrderNumber LotNumber CustomerNumber ReaderName Rssi:i PostDate:d"),
                        New Table("ShopOrders", "ShopOrderNbr CustomerNbr SalesOrderNbr StartingSerialNumber EndingSerialNumber")}
                        c(t.Name) = t
                    Next
                    Catalogs(Name) = c
                End If
                Return c
            End SyncLock
        End Function

        ''' <summary>The live rows of a table (column name -> value, DBNull.Value for NULL).</summary>
        Public Function Rows(ByVal Catalog As String, ByVal Table As String) As List(Of Dictionary(Of String, Object))
            Dim c As Dictionary(Of String, Table) = Me.Catalog(Catalog)
            If c Is Nothing OrElse Not c.ContainsKey(Table) Then Throw New ArgumentException("No table " & Catalog & "." & Table)
            Return c(Table).Rows
        End Function

        ''' <summary>Loads rows from a data file: [catalog.table] headers, a column line, then '|' separated rows.</summary>
        Public Sub Load(ByVal FileName As String)
            Dim t As Table = Nothing, cols As String() = Nothing, n As Integer = 0
            SyncLock Sync
                For Each line As String In File.ReadAllLines(FileName, Encoding.UTF8)
                    n += 1
                    Try
                        If line.Trim() = "" OrElse line.TrimStart().StartsWith("#") Then Continue For
                        If line.Trim().StartsWith("[") AndAlso line.Trim().EndsWith("]") Then
                            Dim name As String = line.Trim().Trim("["c, "]"c), dot As Integer = name.LastIndexOf("."c)
                            If dot < 1 OrElse Not Catalog(name.Substring(0, dot), True).TryGetValue(name.Substring(dot + 1), t) Then Throw New InvalidDataException("unknown table " & name)
                            cols = Nothing
                        ElseIf t Is Nothing Then
                            Throw New InvalidDataException("no [catalog.table] header yet")
                        ElseIf cols Is Nothing Then
                            cols = line.Split("|"c).Select(Function(c) t.Col(c.Trim())).ToArray()
                        Else
                            Dim f As String() = line.Split("|"c)
                            If f.Length <> cols.Length Then Throw New InvalidDataException("expected " & cols.Length & " fields")
                            Dim vals As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                            For i As Integer = 0 To cols.Length - 1
                                vals(cols(i)) = If(f(i) = "", DBNull.Value, CObj(f(i)))
                            Next
                            t.Insert(vals)
                        End If
                    Catch ex As Exception
                        Throw New InvalidDataException(FileName & " line " & n & ": " & ex.Message, ex)
                    End Try
                Next
            End SyncLock
        End Sub

        ''' <summary>Copies every table's rows (taken at BEGIN TRANSACTION).</summary>
        Friend Function Snapshot() As List(Of KeyValuePair(Of Table, List(Of Dictionary(Of String, Object))))
            SyncLock Sync
                ' A transaction here is a copy of every row in every catalog, not a record of one
                ' session's own changes.
                Return Catalogs.Values.SelectMany(Function(c) c.Values).Select(Function(t) New KeyValuePair(Of Table, List(Of Dictionary(Of String, Object)))(t,
                    t.Rows.Select(Function(r) New Dictionary(Of String, Object)(r, StringComparer.OrdinalIgnoreCase)).ToList())).ToList()
            End SyncLock
        End Function

        ''' <summary>Puts the rows of a snapshot back (ROLLBACK); the live row lists stay the same objects.</summary>
        Friend Sub Restore(ByVal Snap As List(Of KeyValuePair(Of Table, List(Of Dictionary(Of String, Object)))))
            SyncLock Sync
                For Each p As KeyValuePair(Of Table, List(Of Dictionary(Of String, Object))) In Snap
                    ' Putting back every table as it was at BEGIN also undoes changes that other
                    ' connections made in the meantime, while SQL Server rolls back only the work
                    ' of the transaction being rolled back.
                    p.Key.Rows.Clear() : p.Key.Rows.AddRange(p.Value)
                Next
            End SyncLock
        End Sub
    End Class

End Namespace
