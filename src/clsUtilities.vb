' Reads order-management data from SQL Server: the latest operations date, a customer's active
' executed order lines, and the securities a customer had orders in on a given day. The class
' keeps two separate connection sources. getCurrentDate uses the connection handed in through
' Connection. The query methods build a fresh connection from the string stored by
' omsConnectionString, so each must be set before the methods that need it. GetOMSLiveSecurites
' builds on getCustomerTradingDaySecurities and can remap its rows against a caller-supplied
' table, and every method passes its exceptions back to the caller.
Imports System.Data.SqlClient
Imports System.Math
Public Class clsUtilities

    ''' <summary>
    ''' Lets each query method build its own SqlConnection per call, and stays empty until
    ''' omsConnectionString is assigned.
    ''' </summary>
    Private omsConnectionStringHolder As String
    ''' <summary>
    ''' Starts as a connection with no connection string, so getCurrentDate cannot open it until the
    ''' Connection property replaces it.
    ''' </summary>
    Dim m_Connection As New SqlClient.SqlConnection
    Dim oms_Connection As New SqlClient.SqlConnection

    Public WriteOnly Property omsConnectionString() As String
        Set(ByVal Value As String)
            oms_Connection = New SqlConnection(Value)
            omsConnectionStringHolder = Value
        End Set
    End Property


    ''' <summary>
    ''' The caller keeps ownership of this connection, because getCurrentDate closes it only when
    ''' that method was the one that opened it.
    ''' </summary>
    Public WriteOnly Property Connection() As SqlClient.SqlConnection
        Set(ByVal Value As SqlClient.SqlConnection)
            m_Connection = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns MAX(date) from cmnDailyOperations. The aggregate always yields one row, so Read
    ''' succeeds, but on an empty table that row holds NULL and the CType of DBNull to Date throws
    ''' InvalidCastException.
    ''' </summary>
    Public Function getCurrentDate() As Date
        Dim reader As SqlDataReader = Nothing
        Dim transDate As Date
        Dim blnOpenedHere As Boolean
        Dim cmd As New SqlCommand
        Try
            ' Opening only a closed connection lets a caller share one that is already open, and
            ' the flag records ownership for the Finally block.
            If m_Connection.State = ConnectionState.Closed Then
                m_Connection.Open()
                blnOpenedHere = True
            End If


            Dim strCurrentDate As String = "select Max(date) as MaxDate from cmnDailyOperations"

            cmd.Connection = m_Connection
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strCurrentDate

            reader = cmd.ExecuteReader()

            If reader.Read Then
                transDate = CType(reader.Item("MaxDate"), Date)
            End If

        Catch sqlEx As SqlException
            Throw sqlEx
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before the connection, which leaves a shared connection free
            ' for the caller's next command.
            If Not reader Is Nothing Then
                reader.Close()
            End If
            If blnOpenedHere Then
                m_Connection.Close()
            End If
        End Try
        ' If no row were read, transDate would keep the Date default of 1 January 0001.
        Return transDate

    End Function

    ''' <summary>
    ''' Aggregates the customer's active orders that have executed quantity, grouped by order and
    ''' security, on a new connection built from omsConnectionString. An empty strSecurityID means
    ''' every security and an omsMarketID of 0 means every market.
    ''' </summary>
    Public Function getTransactionDetailsAllTickets(ByVal custInternalNo As Long, ByVal accountType As enums.enumCustomerTypes, ByVal omsMarketID As Integer, Optional ByVal strSecurityID As String = "") As DataTable

        Dim adp As SqlDataAdapter
        Dim cmd As SqlCommand
        Dim dt As DataTable
        Dim strSQL As String
        Try
            cmd = New SqlCommand("", New SqlConnection(omsConnectionStringHolder))

            strSQL = "   SELECT OrderIdentifier as OrderNumber,CharCode AS ticker,"


            ' For a group holding Executed 100 at Price 10 and 50 at Price 12, sharebalance is 150
            ' and balance is 100*10+50*12 = 1600. averagePrice is the plain AVG of the prices,
            ' which gives 11, not 1600/150.
            strSQL &= "  SUM(Executed) AS sharebalance,"
            ' The constant columns are always zero here and source is always 2, so every result
            ' carries the same fixed set of columns.
            strSQL &= "  0 AS AvailableShares,"
            strSQL &= "  0 AS rate,"
            strSQL &= "  SUM(Executed * Price) AS balance,"
            strSQL &= "  0 AS bep,"
            strSQL &= "  0 AS gain,"
            strSQL &= "  CharCode AS securityname,"
            strSQL &= "  0 AS lastClosingPrice,"
            strSQL &= "  0 AS conversionrate,"
            strSQL &= "  0 AS commission,"
            strSQL &= "  0 AS resshares,"
            strSQL &= "  0 AS mortshares, "
            strSQL &= "  0 AS marginable,"
            strSQL &= "  [Date],"
            strSQL &= "  Side,"
            strSQL &= "  Market,"
            strSQL &= "  2 as source ,"
            strSQL &= "  id ,"
            strSQL &= "  avg(Price) as averagePrice "
            strSQL &= "  FROM OrdersStatus "
            strSQL &= "  WHERE Active = 1 AND "

            ' Each status member joins the text as its number, so this excludes statuses 8, 4, 12
            ' and 10, along with rows where nothing executed.
            strSQL &= " ( status <> " & enums.enumOrderStatuse.Rejected & " and status<>" & enums.enumOrderStatuse.Cancelled & " and status<> " & enums.enumOrderStatuse.Expired & " and status<>" & enums.enumOrderStatuse.DoneForDay & " and executed<>0)"

            strSQL &= " and  custinternalNo=" & Val(custInternalNo)
            ' accountType joins the text as its enum number, so SpotCustomer becomes 1.
            strSQL &= "  and accounttype=" & accountType

            If strSecurityID <> String.Empty Then
                ' The symbol is the only value in this query sent as a parameter.
                strSQL &= " AND CharCode=@SecuritySymbol"
                cmd.Parameters.Add("@SecuritySymbol", strSecurityID)
            End If

            If omsMarketID <> 0 Then
                strSQL &= "  and market=" & omsMarketID
            End If
            ' Rows are grouped on id as well as the order and security columns, so SUM and AVG
            ' cover only rows that share all six values.
            strSQL &= "  GROUP BY OrderIdentifier, CharCode, Side, Market, [Date],id"
            strSQL &= "  ORDER BY CharCode, [Date], id"

            cmd.CommandText = strSQL
            dt = New DataTable
            adp = New SqlDataAdapter(cmd)
            ' Fill opens the new connection and closes it again itself.
            adp.Fill(dt)

            Return dt
        Catch ex As Exception
            Throw ex
        End Try


    End Function
    ''' <summary>
    ''' Fixed market numbers are exposed as Shared read-only properties so they can be read without
    ''' an instance. The values are not consecutive, for example KSA is 7.
    ''' </summary>
    Const m_ASE_OMS_MARKET As Integer = 3
    Public Shared ReadOnly Property ASE_OMS_MARKET() As Integer
        Get
            Return m_ASE_OMS_MARKET
        End Get
    End Property

    Const m_DFM_OMS_MARKET As Integer = 2
    Public Shared ReadOnly Property DFM_OMS_MARKET() As Integer
        Get
            Return m_DFM_OMS_MARKET
        End Get
    End Property

    Const m_ADSM_OMS_MARKET As Integer = 1
    Public Shared ReadOnly Property ADSM_OMS_MARKET() As Integer
        Get
            Return m_ADSM_OMS_MARKET
        End Get
    End Property

    Const m_DSM_OMS_MARKET As Integer = 4
    Public Shared ReadOnly Property DSM_OMS_MARKET() As Integer
        Get
            Return m_DSM_OMS_MARKET
        End Get
    End Property

    Const m_KSA_OMS_MARKET As Integer = 7
    Public Shared ReadOnly Property KSA_OMS_MARKET() As Integer
        Get
            Return m_KSA_OMS_MARKET
        End Get
    End Property


    ''' <summary>
    ''' Returns the getCustomerTradingDaySecurities table unchanged unless AddSecID is True. In that
    ''' case each row becomes a two-column row whose AccountNumber holds the SecurityCode and whose
    ''' Security is copied from the first matching dtSec row. dtSec must then be supplied, because
    ''' Select is called on it.
    ''' </summary>
    Public Function GetOMSLiveSecurites(ByVal Customer As Integer, ByVal AsDate As Date, ByVal market As Integer, Optional ByVal Transaction As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal AddSecID As Boolean = False, Optional ByVal dtSec As DataTable = Nothing) As DataTable
        Try
            Dim dt As DataTable
            Dim drLive As DataRow
            Dim PrevLiveSec() As DataRow
            Dim LiveSec As New DataTable
            Dim dr As DataRow
            dt = getCustomerTradingDaySecurities(Customer, AsDate, market)
            If AddSecID Then
                LiveSec.Columns.Add("Security", GetType(Integer))
                LiveSec.Columns.Add("AccountNumber", GetType(Long))
                For Each drLive In dt.Rows
                    dr = LiveSec.NewRow
                    dr("AccountNumber") = drLive("SecurityCode")
                    ' For SecurityCode 5012 the filter is AccountNumber=5012. An empty match array
                    ' has an upper bound of -1, which leaves Security as DBNull.
                    PrevLiveSec = dtSec.Select("AccountNumber=" & drLive("SecurityCode"))
                    If PrevLiveSec.GetUpperBound(0) > -1 Then
                        dr("Security") = PrevLiveSec(0)("Security")
                    End If
                    LiveSec.Rows.Add(dr)
                Next
                Return LiveSec
            Else
                Return dt
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ' Returns securities including pending market orders
    Public Function getCustomerTradingDaySecurities(ByVal custInternalNo As Long, ByVal TradingDay As Date, ByVal omsMarket As Integer) As DataTable
        Dim cmd As New SqlCommand
        Dim dt As DataTable
        Dim SQL As String = ""
        ' Combines distinct securities from OrdersStatus and PostedOrdersStatus for the customer
        ' and day, each joined to MarketWatch on symbol and market. UNION also drops rows that
        ' appear in both parts, and @mkt simply labels the Market column with the requested
        ' market.
        SQL = "SELECT DISTINCT @mkt as Market, MarketWatch.SecuritySymbol, MarketWatch.SecurityCode, MarketWatch.ISINCode FROM MarketWatch INNER JOIN OrdersStatus ON (MarketWatch.SecuritySymbol=OrdersStatus.CharCode AND MarketWatch.Market=OrdersStatus.Market) "
        SQL = SQL & " WHERE OrdersStatus.custInternalNo=@InternalNo AND (ordersStatus.[Date] BETWEEN @TradingDay AND @TradingDay) AND OrdersStatus.Active=1 AND MarketWatch.Active=1 AND MarketWatch.Market=@Market "
        SQL = SQL & " UNION "
        SQL = SQL & "SELECT DISTINCT @mkt as Market, MarketWatch.SecuritySymbol, MarketWatch.SecurityCode, MarketWatch.ISINCode FROM MarketWatch INNER JOIN PostedOrdersStatus ON (MarketWatch.SecuritySymbol=PostedOrdersStatus.CharCode AND MarketWatch.Market=PostedOrdersStatus.Market) "
        SQL = SQL & " WHERE PostedOrdersStatus.custInternalNo=@InternalNo AND (PostedOrdersStatus.[Date] BETWEEN @TradingDay AND @TradingDay) AND PostedOrdersStatus.Active=1 AND MarketWatch.Active=1 "
        cmd.Parameters.Add("@mkt", omsMarket)
        cmd.Parameters.Add("@InternalNo", custInternalNo)
        ' Taking Date drops the time, so both BETWEEN bounds are midnight of that day.
        cmd.Parameters.Add("@TradingDay", SqlDbType.DateTime).Value = TradingDay.Date
        ' Appended after the UNION, this condition filters the PostedOrdersStatus part, as the
        ' same condition above filters the OrdersStatus part.
        SQL = SQL & " AND MarketWatch.Market=@Market "
        cmd.Parameters.Add("@Market", omsMarket)
        Try
            cmd.CommandText = SQL
            ' A new connection is created on every call, and Fill opens and closes it.
            cmd.Connection = New SqlConnection(omsConnectionStringHolder)
            Dim adp As New SqlDataAdapter(cmd)
            dt = New DataTable
            adp.Fill(dt)
            Return dt
        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
