' Implements a service contract that tag-reader stations call to log on and off, report status,
' record tag observations, check serial numbers for duplicates and fetch the serial-number range
' for a shop order. Each public call except GetVersion first resolves the caller's remote address
' to a station record in the Galaxy database. When that lookup fails, the station's error is
' copied into the reply and the real work is skipped. Results go back as reply objects carrying an
' error code and message, while shared events tell in-process listeners about connections, status,
' transactions and database state. Every connection in this class is opened through
' OpenConnection, which also updates the shared database status behind DBConnectionStateChange.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports RenleTro
Imports RenleTro.GalaxyTrack
Imports RenleTro.Logger
Imports GalaxyTrackHostLibrary
Imports AppSupport

Namespace GalaxyTrack_Core
Public Class GalaxyTrackData
    Implements Toter.IGalaxyTrackData

    ''' <summary>
    ''' Handler signatures for the shared events below; each passes the StationMaster found for the
    ''' calling address, so listeners can tell which station acted.
    ''' </summary>
    Public Delegate Sub ClientConnectionChangeDelegate(ByVal StnMaster As StationMaster, ByVal IsLoggedOn As Boolean)
    Public Delegate Sub ClientStatusUpdatedDelegate(ByVal StnMaster As StationMaster, ByVal Status As Toter.StationStatus)
    Public Delegate Sub ClientTransactionReceivedDelegate(ByVal StnMaster As StationMaster, ByVal TransactionType As String)

    ''' <summary>
    ''' Notifies listeners of a station status update
    ''' </summary>
    Public Shared Event ClientStatusUpdate As ClientStatusUpdatedDelegate
    ''' <summary>
    ''' Notifies listeners of a transaction from a client
    ''' </summary>
    Public Shared Event ClientTransactionReceived As ClientTransactionReceivedDelegate
    ''' <summary>
    ''' Notifies when a client connects to or disconnects from us.
    ''' </summary>
    Public Shared Event ClientConnectionChanged As ClientConnectionChangeDelegate
    ''' <summary>
    ''' Notifies when the database connection state changes, which means that the reader service 
    ''' should start or stop allowing observations to come into us.
    ''' </summary>
    Public Shared Event DBConnectionStateChange As DatabaseStateChangedDelegate

    ''' <summary>
    ''' Shared status objects for the two databases, updated by OpenConnection according to which
    ''' connection string it opened. Because they are Shared, every instance of this class reports
    ''' into the same two objects.
    ''' </summary>
    Private Shared DBConnected As New DatabaseStatus("Reader Database", False, "")
    Private Shared DBActive As New DatabaseStatus("Activity Database", False, "")

    ''' <summary>
    ''' Looks up the calling station, then asks a stored procedure whether the serial number already
    ''' exists for the customer. The reply carries the error state, while the answer comes back
    ''' through the ByRef flag.
    ''' </summary>
    Public Function IsSerialNumberDuplicate(ByVal CustomerNbr As String, ByVal SerialNumber As String, ByRef IsDuplicate As Boolean) As Toter.StationReply Implements RenleTro.GalaxyTrack.Toter.IGalaxyTrackData.IsSerialNumberDuplicate
        Dim clientIPAddress As String = FindIPAddress()
        Dim csr As New Toter.StationReply(Toter.ErrorCode.NoError, SourceCodeLineString)
        Dim stnMast As StationMaster = Nothing

        ' Starts as True so that every failure path (no connection, unknown station, query
        ' exception) reports the serial number as a duplicate and the caller will not reuse it.
        IsDuplicate = True
        Using dbSql As SqlConnection = New SqlConnection(AppDataPath.GetGalaxyConnectionString())
            If OpenConnection(dbSql) Then
                stnMast = GetStationMaster(dbSql, clientIPAddress)
                If stnMast.HasError Then
                    csr = Toter.StationReply.CopyFromCoreMessage(stnMast)
                Else
                    Try
                        Using sqlComm As SqlCommand = dbSql.CreateCommand
                            sqlComm.CommandText = "spGalaxyTrackSerialNumberIsDuplicate"
                            sqlComm.CommandType = CommandType.StoredProcedure
                            sqlComm.Parameters.AddWithValue("@SerialNumber", SerialNumber)
                            sqlComm.Parameters.AddWithValue("@CustomerNbr", CustomerNbr)
                            ' Any non-zero scalar from the procedure counts as a duplicate; for
                            ' example, 0 gives False and 3 gives True.
                            Dim result As Integer = CInt(sqlComm.ExecuteScalar())
                            IsDuplicate = (result <> 0)
                            csr.ErrMsg = ""
                            csr.ErrCode = Toter.ErrorCode.NoError
                        End Using
                    Catch ex As Exception
                        csr.ErrCode = Toter.ErrorCode.DontKnow
                        csr.ErrMsg = ex.Message
                    End Try
                    ' Raised after the Try block, so listeners hear of the transaction whether or
                    ' not the query succeeded.
                    RaiseEvent ClientTransactionReceived(stnMast, "")
                End If
            Else
                csr = New Toter.StationReply(Toter.ErrorCode.NoDatabaseConnection, "IsDuplicate")
            End If
        End Using

        Return csr
    End Function

    ''' <summary>
    ''' Uses two databases in turn: the Galaxy database to identify the calling station, then the
    ''' Toter database to read the shop order's customer, sales order and serial range. The Galaxy
    ''' database is used again to move the start of the range past suffixes already handed out. The
    ''' reply starts as DontKnow and keeps that state if the Galaxy connection cannot be opened,
    ''' because stnMast then stays Nothing and the second block is skipped.
    ''' </summary>
    Public Function GetSalesData(ByVal ShopOrder As String) As Toter.SalesDataReply Implements RenleTro.GalaxyTrack.Toter.IGalaxyTrackData.GetSalesData
        Dim clientIPAddress As String = FindIPAddress()
        Dim csr As New Toter.SalesDataReply(Toter.ErrorCode.DontKnow, SourceCodeLineString)
        Dim stnMast As StationMaster = Nothing
        Dim orderQuantity As Integer = 0

        Using dbSql As SqlConnection = New SqlConnection(AppDataPath.GetGalaxyConnectionString())
            If OpenConnection(dbSql) Then
                stnMast = GetStationMaster(dbSql, clientIPAddress)
                If stnMast.HasError Then
                    csr = Toter.SalesDataReply.CopyFromCoreMessage(stnMast)
                End If
            End If
        End Using

        ' Guards both the failed-connection case (stnMast Nothing) and the unknown-station case
        ' before any shop order query runs.
        If stnMast IsNot Nothing AndAlso Not stnMast.HasError Then
            Using dbSql As SqlConnection = New SqlConnection(AppDataPath.GetToterConnectionString())
                If OpenConnection(dbSql) Then
                    Try
                        Using sqlComm As SqlCommand = dbSql.CreateCommand
                            sqlComm.CommandText = "spGalacyTrackGetShopOrderData"
                            sqlComm.CommandType = CommandType.StoredProcedure
                            sqlComm.Parameters.AddWithValue("@ShopOrderNbr", ShopOrder)
                            Using sdr As SqlDataReader = sqlComm.ExecuteReader
                                If sdr.HasRows Then
                                    ' Each row overwrites the reply fields and bumps the count, so
                                    ' only a single matching row yields usable data; the count
                                    ' decides the outcome below.
                                    While sdr.Read()
                                        csr.CustomerNumber = GetSqlDataReaderString(sdr.Item("CustomerNbr"), "", False)
                                        csr.SalesOrder = GetSqlDataReaderString(sdr.Item("SalesOrderNbr"), "", False)
                                        csr.BeginSN = GetSqlDataReaderString(sdr.Item("StartingSerialNumber"), "0", False)
                                        csr.EndSN = GetSqlDataReaderString(sdr.Item("EndingSerialNumber"), "0", False)
                                        orderQuantity += 1
                                    End While
                                End If
                            End Using

                            If orderQuantity > 1 Then
                                csr.ErrMsg = "Multiple sales orders found for this shop order.  Can not determine serial numbers."
                                csr.ErrCode = Toter.ErrorCode.TooManyObservations
                            ElseIf orderQuantity = 0 Then
                                csr.ErrMsg = String.Format("Unable to find entries for shop order '{0}'.", ShopOrder)
                                csr.ErrCode = Toter.ErrorCode.ShopOrderNotFound
                            Else
                                ' Splits both ends of the range into a non-numeric prefix and a
                                ' numeric suffix, then requires matching prefixes and equal total
                                ' lengths. For example, "AB1000" and "AB1999" pass, while "AB1000"
                                ' and "AC1999", or "AB1000" and "AB10000", are rejected.
                                Dim BeginPrefix As String = String.Empty
                                Dim BeginSuffix As String = String.Empty
                                Dim EndPrefix As String = String.Empty
                                Dim EndSuffix As String = String.Empty

                                If Not GetPrefixSuffix(csr.BeginSN, BeginPrefix, BeginSuffix) Then
                                    csr.ErrCode = Toter.ErrorCode.InvalidSNRange
                                    csr.ErrMsg = "Invalid first serial number in string."
                                ElseIf Not GetPrefixSuffix(csr.EndSN, EndPrefix, EndSuffix) Then
                                    csr.ErrCode = Toter.ErrorCode.InvalidSNRange
                                    csr.ErrMsg = "Invalid second serial number in string."
                                ElseIf Not BeginPrefix = EndPrefix Then
                                    csr.ErrCode = Toter.ErrorCode.InvalidSNRange
                                    csr.ErrMsg = "Prefixes don't match in sales order."
                                ElseIf Not csr.BeginSN.Length = csr.EndSN.Length Then
                                    csr.ErrCode = Toter.ErrorCode.InvalidSNRange
                                    csr.ErrMsg = "Beginning and ending serial numbers not the same length"
                                Else
                                    ' Asks the Galaxy database for the last suffix already used
                                    ' for this shop order and sales order. When one is found, the
                                    ' range starts just after it; for example, begin suffix "1000"
                                    ' with a last used suffix of 1500 becomes "1501". CStr gives
                                    ' the plain decimal form, with no leading zeros.
                                    Dim BeginSqlSuffix As Int64 = 0
                                    Using dbGalaxy As SqlConnection = New SqlConnection(AppDataPath.GetGalaxyConnectionString())
                                        If OpenConnection(dbGalaxy) Then
                                            If GetLastSalesOrder(dbGalaxy, ShopOrder, csr.SalesOrder, BeginSqlSuffix) Then
                                                If BeginSqlSuffix > 0 Then
                                                    BeginSuffix = CStr(BeginSqlSuffix + 1)
                                                End If
                                            End If
                                        End If
                                    End Using
                                    ' A suffix that is not a valid unsigned number makes CULng
                                    ' throw, which the Catch below reports as DontKnow with the
                                    ' exception message.
                                    Dim BeginLong As ULong = CULng(BeginSuffix)
                                    ' An ending suffix below the adjusted start means the whole
                                    ' range has been used; for example, last used 1999 gives start
                                    ' 2000 against end 1999. The parts are still filled in so the
                                    ' caller can see the numbers involved.
                                    If CULng(EndSuffix) < BeginLong Then
                                        csr.Prefix = BeginPrefix
                                        csr.BeginSN = BeginSuffix
                                        csr.EndSN = EndSuffix
                                        csr.ErrCode = Toter.ErrorCode.InvalidSNRange
                                        csr.ErrMsg = "Last observed suffix was less than first of sales order."
                                    Else
                                        csr.Prefix = BeginPrefix
                                        csr.BeginSN = BeginSuffix
                                        csr.EndSN = EndSuffix
                                        csr.ErrCode = Toter.ErrorCode.NoError
                                        csr.ErrMsg = Nothing
                                    End If
                                End If
                            End If
                        End Using
                    Catch ex As Exception
                        csr.ErrCode = Toter.ErrorCode.DontKnow
                        csr.ErrMsg = ex.Message
                    End Try
                    RaiseEvent ClientTransactionReceived(stnMast, "")
                Else
                    ' Replaces the whole reply, discarding the station and shop order details
                    ' gathered so far.
                    csr = New Toter.SalesDataReply(Toter.ErrorCode.NoDatabaseConnection, "GetSalesData")
                End If
            End Using
        End If

        Return csr
    End Function

    ''' <summary>
    ''' Reads the highest suffix already recorded for the shop order and sales order pair. It
    ''' returns True only when the query ran, and sets UsedSuffix to that value, or to 0 when the
    ''' value is not positive. On an exception UsedSuffix is left untouched, so callers must set it
    ''' before calling, as GetSalesData does with 0.
    ''' </summary>
    Private Function GetLastSalesOrder(ByVal dbSql As SqlConnection, ByVal ShopOrder As String, ByVal NewSalesOrderNumber As String, ByRef UsedSuffix As Int64) As Boolean
        Dim Success As Boolean = False
        Dim LastSuffix As Int64 = 0

        Try
            LogMessage(LogLevel.Trace, "Look for last sales order in ShopOrder '{0}' for Sales Order '{1}'", {ShopOrder, NewSalesOrderNumber})
            Using sqlComm As SqlCommand = dbSql.CreateCommand
                sqlComm.CommandText = "spGalacyTrackGetLastSalesOrder"
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.Parameters.Add(CreateSqlParameter("@ShopOrderNbr", ShopOrder, 50, True))
                sqlComm.Parameters.Add(CreateSqlParameter("@NewSalesOrderNumber", NewSalesOrderNumber, 50, True))

                ' CLng throws when the procedure returns a value that cannot convert to Long,
                ' which lands in the Catch and yields False.
                LastSuffix = CLng(sqlComm.ExecuteScalar())
                If LastSuffix > 0 Then
                    UsedSuffix = LastSuffix
                Else
                    UsedSuffix = 0
                End If
                Success = True
                LogMessage(LogLevel.Debug, "Found last suffix number '{0}', Used Suffix Now = {1}", New Object() {LastSuffix.ToString(), UsedSuffix.ToString()})
            End Using
        Catch ex As Exception
            Success = False
            LogMessage(LogLevel.Error, "Unable check last suffix used with Sales Order. ({0})", ex.ToString())
        End Try

        Return Success
    End Function
    ''' <summary>
    ''' Splits a serial number at its last non-digit: the prefix runs up to and including that
    ''' character and the suffix is the trailing run of digits. "AB12345" gives "AB" and "12345".
    ''' With no such position the whole string becomes the suffix; "12345" gives "" and "12345".
    ''' </summary>
    Private Function GetPrefixSuffix(ByVal SalesOrderNumber As String, ByRef Prefix As String, ByRef Suffix As String) As Boolean
        Prefix = String.Empty
        Suffix = String.Empty
        Dim Idx As Integer = -1
        Dim Success As Boolean = False
        ' The lookahead requires only digits from the next character to the end of the string, so
        ' just one position can match: the final non-digit before a trailing digit run.
        Dim RegMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(SalesOrderNumber, "[^0-9](?=[0-9]+$)", Text.RegularExpressions.RegexOptions.IgnoreCase)

        If RegMatch.Success Then
            Idx = RegMatch.Index
            Prefix = SalesOrderNumber.Substring(0, Idx + 1)
            Suffix = SalesOrderNumber.Substring(Idx + 1)
        Else
            Prefix = ""
            Suffix = SalesOrderNumber
        End If

        ' Success needs a non-empty prefix or a non-blank suffix; only an empty or all-blank input
        ' fails. A value such as "AB" therefore succeeds with the whole string as suffix, and its
        ' later numeric conversion is what fails.
        If Not String.IsNullOrEmpty(Prefix) Then
            Success = True
            LogMessage(LogLevel.Trace, "Result prefix for Sales Order '{1}' was '{0}'", {Prefix, SalesOrderNumber})
        End If

        If Not String.IsNullOrWhiteSpace(Suffix) Then
            Success = True
            LogMessage(LogLevel.Trace, "Result suffix for Sales Order '{1}' was '{0}'", {Suffix, SalesOrderNumber})
        End If

        Return Success
    End Function

    ''' <summary>
    ''' Reports the version of the assembly containing this class, and needs no station lookup or
    ''' database.
    ''' </summary>
    Public Function GetVersion() As String Implements RenleTro.GalaxyTrack.Toter.IGalaxyTrackData.GetVersion
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim name As AssemblyName = asm.GetName()
        Return name.Version.ToString()
    End Function


    ''' <summary>
    ''' Older contract entry point; it packs the separate values into a StationStatus and forwards
    ''' to SetStationStatus_v2, so both versions follow one path.
    ''' </summary>
    Public Function SetStationStatus(UpTime As System.TimeSpan, IsEnabled As Boolean, IsRunning As Boolean, ReaderOnLine As Boolean) As RenleTro.GalaxyTrack.Toter.StationReply Implements RenleTro.GalaxyTrack.Toter.IGalaxyTrackData.SetStationStatus
        Dim status As Toter.StationStatus = New Toter.StationStatus(UpTime, IsEnabled, IsRunning, ReaderOnLine)
        Return SetStationStatus_v2(status)
    End Function
    ''' <summary>
    ''' Identifies the calling station and, if it is known, passes the status to ClientStatusUpdate
    ''' listeners; nothing is written to the database here.
    ''' </summary>
    Public Function SetStationStatus_v2(Status As RenleTro.GalaxyTrack.Toter.StationStatus) As RenleTro.GalaxyTrack.Toter.StationReply Implements RenleTro.GalaxyTrack.Toter.IGalaxyTrackData.SetStationStatus_v2
        Dim clientIPAddress As String = FindIPAddress()
        Dim csr As New RenleTro.GalaxyTrack.Toter.StationReply(RenleTro.GalaxyTrack.Toter.ErrorCode.DontKnow, "SetStationStatus_v2")
        Dim stnMast As StationMaster = Nothing

        Using dbSql As SqlConnection = New SqlConnection(AppDataPath.GetGalaxyConnectionString())
            If OpenConnection(dbSql) Then
                stnMast = GetStationMaster(dbSql, clientIPAddress)
                ' The reply mirrors the station lookup result, so an unknown address comes back as
                ' that station's error. If the connection fails, the reply keeps its initial
                ' DontKnow state.
                csr = Toter.StationReply.CopyFromCoreMessage(stnMast)
                If Not stnMast.HasError Then
                    RaiseEvent ClientStatusUpdate(stnMast, Status)
                End If
            End If
        End Using

        ' Set on every path, including failures, so stations always receive the server's current
        ' time.
        csr.CurrentTime = TimeStamp()
        Return csr
    End Function
    ''' <summary>
    ''' Looks up the station that sent the tag observation and saves the observation for that station.
    ''' </summary>
    Public Function LogTagObservation(TagObs As RenleTro.GalaxyTrack.Toter.TagObservation) As RenleTro.GalaxyTrack.Toter.StationReply Implements RenleTro.GalaxyTrack.Toter.IGalaxyTrackData.LogTagObservation
        Dim clientIPAddress As String = FindIPAddress()
        Dim csr As New RenleTro.GalaxyTrack.Toter.StationReply(RenleTro.GalaxyTrack.Toter.ErrorCode.DontKnow, "LogTagObservation")
        Dim stnMast As StationMaster = Nothing

        Using dbSql As SqlConnection = New SqlConnection(AppDataPath.GetGalaxyConnectionString())
            If OpenConnection(dbSql) Then
                'Need to get the Station Master object that corresponds to the observed tag reader IP address.
                stnMast = GetStationMaster(dbSql, clientIPAddress)
                csr = Toter.StationReply.CopyFromCoreMessage(stnMast)
                If Not stnMast.HasError Then
                    ' The observation is stamped with the configured station name, replacing
                    ' whatever the reader sent, so stored rows use the name held in the Galaxy
                    ' database.
                    TagObs.StationName = stnMast.Name
                    ' Raised before the save, so listeners are told of the observation even when
                    ' storing it fails.
                    RaiseEvent ClientTransactionReceived(stnMast, "Tag Observation")
                    If LogCurrentTagObservation(dbSql, TagObs) Then
                        csr.ErrMsg = ""
                        csr.ErrCode = RenleTro.GalaxyTrack.Toter.ErrorCode.NoError
                    Else
                        csr.ErrCode = Toter.ErrorCode.DBTranRollBack
                        csr.ErrMsg = "Unable to save tag observation."
                    End If
                End If
            End If
        End Using

        csr.CurrentTime = TimeStamp()
        Return csr
    End Function
    ''' <summary>
    ''' Saves one tag observation, with the serial number details it carries, through a stored procedure.
    ''' </summary>
    Private Function LogCurrentTagObservation(ByVal cn As SqlConnection, ByVal TagObs As Toter.TagObservation) As Boolean
        Dim Success As Boolean = False

        Try
            Using sqlComm As SqlCommand = cn.CreateCommand
                sqlComm.CommandText = "spGalaxyTrackInsertTagObservationDetail"
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.Parameters.Add(CreateSqlParameter("@Timestamp", TagObs.Timestamp, True))
                sqlComm.Parameters.Add(CreateSqlParameter("@TagNumber", TagObs.TagNumber, 50, True))

                If TagObs.SerialTag IsNot Nothing Then
                    ' CUShort throws for serial numbers outside 0 to 65535, which is caught below
                    ' and turns into a False result.
                    sqlComm.Parameters.Add(CreateSqlParameter("@SerialNumber", CUShort(TagObs.SerialTag.SerialNumber)))
                    ' The plain serial tag has no first order number, so that parameter is sent as
                    ' DBNull to keep the parameter list the same in all three branches.
                    sqlComm.Parameters.AddWithValue("@SerialNumberOrderNumber1", DBNull.Value)
                    sqlComm.Parameters.Add(CreateSqlParameter("@SerialNumberOrderNumber2", TagObs.SerialTag.OrderNumber, 50, True))
                    sqlComm.Parameters.Add(CreateSqlParameter("@SerialNumberOrderLotNumber", TagObs.SerialTag.LotNumber))
                    sqlComm.Parameters.Add(CreateSqlParameter("@SerialNumberCustomerNumber", TagObs.SerialTag.CustomerNumber, 50, True))
                ElseIf TagObs.ExtendedSerialTag IsNot Nothing Then
                    sqlComm.Parameters.Add(CreateSqlParameter("@SerialNumber", CUShort(TagObs.ExtendedSerialTag.SerialNumber)))
                    sqlComm.Parameters.Add(CreateSqlParameter("@SerialNumberOrderNumber1", TagObs.ExtendedSerialTag.OrderNumber1))
                    sqlComm.Parameters.Add(CreateSqlParameter("@SerialNumberOrderNumber2", TagObs.ExtendedSerialTag.OrderNumber2, 50, True))
                    sqlComm.Parameters.Add(CreateSqlParameter("@SerialNumberOrderLotNumber", TagObs.ExtendedSerialTag.LotNumber))
                    sqlComm.Parameters.Add(CreateSqlParameter("@SerialNumberCustomerNumber", TagObs.ExtendedSerialTag.CustomerNumber, 50, True))
                Else
                    sqlComm.Parameters.AddWithValue("@SerialNumber", DBNull.Value)
                    sqlComm.Parameters.AddWithValue("@SerialNumberOrderNumber1", DBNull.Value)
                    sqlComm.Parameters.AddWithValue("@SerialNumberOrderNumber2", DBNull.Value)
                    sqlComm.Parameters.AddWithValue("@SerialNumberOrderLotNumber", DBNull.Value)
                    sqlComm.Parameters.AddWithValue("@SerialNumberCustomerNumber", DBNull.Value)
                End If
                sqlComm.Parameters.Add(CreateSqlParameter("@StationName", TagObs.StationName, 50, True))
                sqlComm.Parameters.Add(CreateSqlParameter("@ReaderId", TagObs.ReaderId))
                sqlComm.Parameters.Add(CreateSqlParameter("@Antenna", TagObs.Antenna))
                sqlComm.Parameters.Add(CreateSqlParameter("@TagRead", TagObs.TagRead, True))
                sqlComm.Parameters.Add(CreateSqlParameter("@ErrorCode", TagObs.ErrorCode))
                sqlComm.Parameters.Add(CreateSqlParameter("@Code1", TagObs.Code1, 50, True))
                sqlComm.Parameters.Add(CreateSqlParameter("@OrderNumber", TagObs.OrderNumber, 50, True))
                sqlComm.Parameters.Add(CreateSqlParameter("@LotNumber", TagObs.LotNumber, 50, True))
                sqlComm.Parameters.Add(CreateSqlParameter("@CustomerNumber", TagObs.CustomerNumber, 50, True))
                Success = (sqlComm.ExecuteNonQuery() = 1)
            End Using
        Catch ex As Exception
            ' Errors are logged and swallowed here; the caller turns the False result into a
            ' DBTranRollBack reply.
            LogMessage(LogLevel.Error, "Unable to log tag observation. ({0})", ex)
        End Try

        Return Success
    End Function
    ''' <summary>
    ''' Logging on means that the station is ready to provide data to this service.  The station is looked up 
    ''' by the address of the caller and listeners are told whether it is logged on.
    ''' </summary>
    Public Function StationLogOn() As RenleTro.GalaxyTrack.Toter.StationReply Implements RenleTro.GalaxyTrack.Toter.IGalaxyTrackData.StationLogOn
        Dim csr As New RenleTro.GalaxyTrack.Toter.StationReply(Toter.ErrorCode.DontKnow, "StationLogOn")
        Dim clientIPAddress As String = FindIPAddress()
        Dim stnMast As StationMaster = Nothing

        Using dbSql As SqlConnection = New SqlConnection(AppDataPath.GetGalaxyConnectionString())
            If OpenConnection(dbSql) Then
                stnMast = GetStationMaster(dbSql, clientIPAddress)
                csr = Toter.StationReply.CopyFromCoreMessage(stnMast)
                ' An unknown or failed station still raises the event, with logged-on False, so
                ' listeners see every attempt along with its outcome.
                RaiseEvent ClientConnectionChanged(stnMast, Not stnMast.HasError)
            Else
                csr = New Toter.StationReply(Toter.ErrorCode.NoDatabaseConnection, "StationLogOn")
            End If
        End Using

        csr.CurrentTime = TimeStamp()
        Return csr
    End Function
    ''' <summary>
    ''' Mirrors StationLogOn, but always reports the station as disconnected, even when the lookup
    ''' returned an error station.
    ''' </summary>
    Public Function StationLogOff() As RenleTro.GalaxyTrack.Toter.StationReply Implements RenleTro.GalaxyTrack.Toter.IGalaxyTrackData.StationLogOff
        Dim clientIPAddress As String = FindIPAddress()
        Dim csr As New RenleTro.GalaxyTrack.Toter.StationReply(Toter.ErrorCode.NoError, "StationLogOff")
        Dim stnMast As StationMaster = Nothing

        Using dbSql As SqlConnection = New SqlConnection(AppDataPath.GetGalaxyConnectionString())
            If OpenConnection(dbSql) Then
                stnMast = GetStationMaster(dbSql, clientIPAddress)
                csr = Toter.StationReply.CopyFromCoreMessage(stnMast)
                RaiseEvent ClientConnectionChanged(stnMast, False)
            Else
                csr = New Toter.StationReply(Toter.ErrorCode.NoDatabaseConnection, "StationLogOff")
            End If
        End Using

        csr.CurrentTime = TimeStamp()
        Return csr
    End Function

    ''' <summary>
    ''' Calls SP that looks up the station master record based on the IP address supplied.
    ''' and populates the station record.
    ''' </summary>
    Private Function GetStationMaster(ByVal cn As SqlConnection, ByVal IPAddress As String) As StationMaster
        ' Starts as an error station, so if the query throws, the caller receives this
        ' NotImplemented error rather than Nothing and its HasError check still works.
        Dim stnMast As StationMaster = StationMaster.ErrorBuilder(Toter.ErrorCode.NotImplemented, SourceCodeLineString)

        Try
            Using sqlComm As SqlCommand = cn.CreateCommand
                sqlComm.CommandText = "spGalaxyTrackGetStationMasterByIPAddress"
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.Parameters.AddWithValue("@IPAddress", IPAddress)
                Using rdr As SqlDataReader = sqlComm.ExecuteReader()
                    ' Only the first row is read; the LocationId column supplies the station's
                    ' IPAddress.
                    If rdr.Read Then
                        stnMast = New StationMaster
                        stnMast.Name = GetSqlDataReaderString(rdr.Item("Name"), "", False)
                        stnMast.Description = GetSqlDataReaderString(rdr.Item("Description"), "", False)
                        stnMast.IPAddress = GetSqlDataReaderString(rdr.Item("LocationId"), "", False)
                        stnMast.StationAlias = GetSqlDataReaderString(rdr.Item("StationAlias"), "", False)
                    Else
                        stnMast = StationMaster.ErrorBuilder(Toter.ErrorCode.ReaderNotConfigured, "No such Reader with IP address '" & IPAddress & "'.")
                    End If
                End Using
            End Using
        Catch ex As Exception
            LogMessage(LogLevel.Error, "Unable to log in server. ({0})", ex)
        End Try

        Return stnMast
    End Function

    ''' <summary>
    ''' Fills a new list with every configured station and returns True only if all rows were read.
    ''' The list is replaced even on failure, and after an exception it may hold the rows read
    ''' before the error.
    ''' </summary>
    Friend Shared Function LoadAllStations(ByRef Stations As List(Of StationMaster)) As Boolean
        Dim Success As Boolean = False
        Stations = New List(Of StationMaster)

        Using dbSql As SqlConnection = New SqlConnection(AppDataPath.GetGalaxyConnectionString())
            If OpenConnection(dbSql) Then
                Try
                    Using sqlComm As SqlCommand = New SqlCommand("spGalaxyTrackGetAllStationMasters", dbSql)
                        Using rdr As SqlDataReader = sqlComm.ExecuteReader()
                            While rdr.Read()
                                Dim stnMast As New StationMaster
                                ' Unlike GetStationMaster, missing Name, LocationId and
                                ' StationAlias values default to Nothing here, while Description
                                ' still defaults to an empty string.
                                stnMast.Name = GetSqlDataReaderString(rdr.Item("Name"), Nothing, False)
                                stnMast.Description = GetSqlDataReaderString(rdr.Item("Description"), "", False)
                                stnMast.IPAddress = GetSqlDataReaderString(rdr.Item("LocationId"), Nothing, False)
                                stnMast.StationAlias = GetSqlDataReaderString(rdr.Item("StationAlias"), Nothing, False)
                                Stations.Add(stnMast)
                            End While
                            Success = True
                        End Using
                    End Using
                Catch ex As Exception
                    Success = False
                    LogMessage(LogLevel.Error, "Unable to load the station list. ({0})", ex.Message)
                End Try
            End If
        End Using

        Return Success
    End Function

    ''' <summary>
    ''' Opens and closes a Galaxy connection only to test it; going through OpenConnection also
    ''' refreshes the shared Reader Database status and may raise DBConnectionStateChange.
    ''' </summary>
    Friend Function TestDatabaseConnection() As Boolean
        Dim Success As Boolean = False

        Using dbSql As SqlConnection = New SqlConnection(AppDataPath.GetGalaxyConnectionString())
            Success = OpenConnection(dbSql)
        End Using

        Return Success
    End Function

    ''' <summary>
    ''' The message is stored on every call, but the event fires only when the open/closed state
    ''' flips, so listeners are not flooded while the state holds. For example, open, open, closed
    ''' raises one event.
    ''' </summary>
    Private Shared Sub DataConnectionOK(ByVal LedIsLitGreen As Boolean, ByVal ErrMsg As String)
        DBConnected.ErrMsg = ErrMsg
        If Not DBConnected.IsOpen = LedIsLitGreen Then
            DBConnected.IsOpen = LedIsLitGreen
            RaiseEvent DBConnectionStateChange(DBConnected)
        End If
    End Sub
    Private Shared Sub ActivityConnectionOK(ByVal LedIsLitGreen As Boolean, ByVal ErrMsg As String)
        DBActive.ErrMsg = ErrMsg
        If Not DBActive.IsOpen = LedIsLitGreen Then
            DBActive.IsOpen = LedIsLitGreen
            RaiseEvent DBConnectionStateChange(DBActive)
        End If
    End Sub

    ''' <summary>
    ''' Opens the connection, logs any failure, then records the outcome against whichever known
    ''' database the connection string names. A connection string matching neither database updates
    ''' no status.
    ''' </summary>
    Friend Shared Function OpenConnection(ByVal cn As SqlConnection, Optional ByRef ErrMsg As String = "") As Boolean
        Dim Success As Boolean = False

        Try
            cn.Open()
            Success = (cn.State() = ConnectionState.Open)
        Catch ex As Exception
            Success = False
            ErrMsg = ex.Message
            LogMessage(LogLevel.Error, "Unable to check database connection state.  ({0})", ex.Message)
        End Try

        ' Matching is done on the exact string text, so only connections built directly from the
        ' AppDataPath strings update a status.
        Dim ConnectionString As String = cn.ConnectionString()
        If ConnectionString = AppDataPath.GetGalaxyConnectionString() Then
            DataConnectionOK(Success, ErrMsg)
        ElseIf ConnectionString = AppDataPath.GetToterConnectionString() Then
            ActivityConnectionOK(Success, ErrMsg)
        End If

        Return Success
    End Function

    Private Function FindIPAddress() As String
        ' Reads the caller's address from the current service operation, so it works only while
        ' handling an incoming call. This address is the key used to find the station record.
        Return TryCast(OperationContext.Current.IncomingMessageProperties.Item(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty).Address
    End Function
End Class
End Namespace
