''' <summary>
''' clsUtilities as a caller uses it, through SqlClient and the SQL Server stand-in of stubs/ on a
''' fresh database file made from src/OmsSchema.sql.
''' </summary>
Public Class ClsUtilitiesTests
    ''' <summary>
    ''' Port 0 lets the listener take a free port, and the temp file is one database shared by every
    ''' test in the class; the schema is loaded into it once, by the shared constructor.
    ''' </summary>
    Private Shared ReadOnly Server As New SqlServerStandIn(0, Path.GetTempFileName())
    Private Shared ReadOnly Conn As String = "Server=127.0.0.1," & Server.Port & ";User ID=oms;Password=oms"
    Private Shared ReadOnly Day As Date = #2026-12-14#
    Private Const Spot = enums.enumCustomerTypes.SpotCustomer
    Private Const Filled = enums.enumOrderStatuse.Filled
    Private ReadOnly util As New clsUtilities

    Shared Sub New()
        Exec(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OmsSchema.sql")))
    End Sub

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts with these four tables
        ' empty.
        Exec("DELETE FROM cmnDailyOperations; DELETE FROM OrdersStatus; DELETE FROM PostedOrdersStatus; DELETE FROM MarketWatch")
        util.omsConnectionString = Conn
    End Sub

    Private Shared Sub Exec(sql As String, ParamArray values() As Object)
        Using c As New SqlConnection(Conn), cmd As New SqlCommand(sql, c)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub Live(id As Integer, custNo As Long, accountType As Integer, market As Integer, status As Integer, executed As Integer, price As Double, orderDate As Date, symbol As String, Optional active As Integer = 1)
        ' Side is fixed at 1, and OrderIdentifier is derived from id, so id 7 gives ORD7.
        Exec("INSERT INTO OrdersStatus (id, OrderIdentifier, CharCode, custInternalNo, AccountType, Market, Status, Executed, Price, [Date], Side, Active) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, 1, @p10)",
             id, "ORD" & id, symbol, custNo, accountType, market, status, executed, price, orderDate, active)
    End Sub

    Private Shared Sub Posted(id As Integer, custNo As Long, market As Integer, orderDate As Date, symbol As String)
        Exec("INSERT INTO PostedOrdersStatus (id, CharCode, custInternalNo, Market, [Date], Active) VALUES (@p0, @p1, @p2, @p3, @p4, 1)", id, symbol, custNo, market, orderDate)
    End Sub

    Private Shared Sub Watch(symbol As String, code As Long, market As Integer, Optional active As Integer = 1)
        ' The ISIN is built from the code, so 101 gives AE101, which the later assertions expect.
        Exec("INSERT INTO MarketWatch (SecuritySymbol, SecurityCode, ISINCode, Market, Active) VALUES (@p0, @p1, @p2, @p3, @p4)", symbol, code, "AE" & code, market, active)
    End Sub

    Private Shared Function Column(dt As DataTable, name As String) As Object()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) r(name)).ToArray()
    End Function

    <Fact>
    Public Sub CurrentDate_IsLatestDate_AndConnectionIsLeftAsFound()
        ' Two dates are stored and the later one, Day, must come back; the checks that follow
        ' require getCurrentDate to leave a closed connection closed and an open one open.
        Exec("INSERT INTO cmnDailyOperations ([Date]) VALUES (@p0), (@p1)", Day, Day.AddDays(-1))
        Dim closed As New SqlConnection(Conn)
        util.Connection = closed
        Assert.Equal(Day, util.getCurrentDate())
        Assert.Equal(ConnectionState.Closed, closed.State)
        Using opened As New SqlConnection(Conn)
            opened.Open()
            util.Connection = opened
            Assert.Equal(Day, util.getCurrentDate())
            Assert.Equal(ConnectionState.Open, opened.State)
        End Using
    End Sub

    <Fact>
    Public Sub CurrentDate_OnEmptyTable_Throws()
        util.Connection = New SqlConnection(Conn)
        ' With no rows, the call throws InvalidCastException instead of returning a default date.
        Assert.Throws(Of InvalidCastException)(Sub() util.getCurrentDate())
    End Sub

    <Fact>
    Public Sub TransactionDetails_SumsEachOrdersExecutions()
        Live(1, 5, Spot, 3, Filled, 100, 5, Day, "AAA")
        ' Both rows share id 1, so they merge into one ticket: 100+50 gives 150 shares, 100*5+50*6
        ' gives 800, and averagePrice 5.5 is the mean of the prices 5 and 6.
        Live(1, 5, Spot, 3, Filled, 50, 6, Day, "AAA")
        Dim row = Assert.Single(util.getTransactionDetailsAllTickets(5, Spot, 3).Rows.Cast(Of DataRow))
        Assert.Equal({"AAA", 150L, 800.0, 5.5, Day, 3L, 1L},
                     {row("ticker"), row("sharebalance"), row("balance"), row("averagePrice"), row("Date"), row("Market"), row("id")})
    End Sub

    <Fact>
    Public Sub TransactionDetails_KeepsExecutedActiveOrdersOfTheAccount_InTheMarketAndSymbolAsked()
        Live(1, 5, Spot, 3, Filled, 10, 1, Day, "AAA")
        ' Rejected 8, Cancelled 4, Expired 12 and DoneForDay 10 give ids 9, 5, 13 and 11, none of
        ' which may appear.
        For Each closedStatus In {enums.enumOrderStatuse.Rejected, enums.enumOrderStatuse.Cancelled, enums.enumOrderStatuse.Expired, enums.enumOrderStatuse.DoneForDay}
            Live(1 + closedStatus, 5, Spot, 3, closedStatus, 10, 1, Day, "AAA")
        Next
        ' Each of these rows is excluded for one reason: no executions, inactive, another
        ' customer, or a margin account; ids 24 and 25 differ only in market.
        Live(20, 5, Spot, 3, Filled, 0, 1, Day, "AAA")
        Live(21, 5, Spot, 3, Filled, 10, 1, Day, "AAA", active:=0)
        Live(22, 6, Spot, 3, Filled, 10, 1, Day, "AAA")
        Live(23, 5, enums.enumCustomerTypes.MarginAccount, 3, Filled, 10, 1, Day, "AAA")
        Live(24, 5, Spot, 2, enums.enumOrderStatuse.PartiallyFilled, 10, 1, Day, "BBB")
        Live(25, 5, Spot, 3, enums.enumOrderStatuse.PartiallyFilled, 10, 1, Day, "BBB")
        Assert.Equal({1L, 25L}, Column(util.getTransactionDetailsAllTickets(5, Spot, 3), "id"))
        ' Market 0 takes every market, which adds id 24 from market 2, and the symbol argument
        ' then keeps only the BBB orders.
        Assert.Equal({1L, 24L, 25L}, Column(util.getTransactionDetailsAllTickets(5, Spot, 0), "id"))
        Assert.Equal({24L, 25L}, Column(util.getTransactionDetailsAllTickets(5, Spot, 0, "BBB"), "id"))
    End Sub

    <Fact>
    Public Sub TradingDaySecurities_ListsLiveAndPostedOrdersSecurities()
        Watch("AAA", 101, 3)
        Watch("BBB", 102, 3)
        ' A queued order with nothing executed still counts here, unlike in the transaction
        ' details.
        Live(1, 5, Spot, 3, enums.enumOrderStatuse.Queued, 0, 1, Day, "AAA")
        Posted(2, 5, 3, Day, "BBB")
        ' The trading day carries 10:00, yet orders dated at midnight of that day still match.
        Dim dt = util.getCustomerTradingDaySecurities(5, Day.AddHours(10), 3)
        dt.DefaultView.Sort = "SecuritySymbol"
        Dim rows = dt.DefaultView.ToTable().Rows
        Assert.Equal(2, rows.Count)
        Assert.Equal({3L, "AAA", 101L, "AE101"}, rows(0).ItemArray)
        Assert.Equal({3L, "BBB", 102L, "AE102"}, rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub TradingDaySecurities_MatchTheDayAtMidnight_InTheMarketAsked()
        ' Only AAA may come back: CCC and DDD are in market 2, EEE's watch row is inactive, and
        ' FFF's orders are at 09:00, on the next day, inactive or another customer's.
        Watch("AAA", 101, 3)
        Watch("CCC", 103, 2)
        Watch("DDD", 104, 2)
        Watch("EEE", 105, 3, active:=0)
        Watch("FFF", 106, 3)
        Live(1, 5, Spot, 3, Filled, 10, 1, Day, "AAA")
        Live(2, 5, Spot, 2, Filled, 10, 1, Day, "CCC")
        Posted(3, 5, 2, Day, "DDD")
        Live(4, 5, Spot, 3, Filled, 10, 1, Day, "EEE")
        Live(5, 5, Spot, 3, Filled, 10, 1, Day.AddHours(9), "FFF")
        Posted(6, 5, 3, Day.AddDays(1), "FFF")
        Live(7, 5, Spot, 3, Filled, 10, 1, Day, "FFF", active:=0)
        Posted(8, 6, 3, Day, "FFF")
        Dim dt = util.getCustomerTradingDaySecurities(5, Day, 3)
        Assert.Equal({"AAA"}, Column(dt, "SecuritySymbol"))
    End Sub

    <Fact>
    Public Sub LiveSecurities_TakeSecurityFromTheFirstDtSecRowOfTheCode()
        Watch("AAA", 101, 3)
        Watch("BBB", 102, 3)
        Live(1, 5, Spot, 3, Filled, 10, 1, Day, "AAA")
        Live(2, 5, Spot, 3, Filled, 10, 1, Day, "BBB")
        Dim dtSec As New DataTable
        dtSec.Columns.Add("AccountNumber", GetType(Long))
        dtSec.Columns.Add("Security", GetType(Integer))
        dtSec.Rows.Add(101, 7)
        ' Code 101 has two rows, so the first Security, 7, wins; 999 matches no order and 102 has
        ' no row, so 102 gets DBNull.
        dtSec.Rows.Add(101, 8)
        dtSec.Rows.Add(999, 9)
        Dim dt = util.GetOMSLiveSecurites(5, Day, 3, , True, dtSec)
        dt.DefaultView.Sort = "AccountNumber"
        Dim rows = dt.DefaultView.ToTable().Rows
        Assert.Equal({7, 101L}, rows(0).ItemArray)
        Assert.Equal({DBNull.Value, 102L}, rows(1).ItemArray)
        Assert.Equal({"Market", "SecuritySymbol", "SecurityCode", "ISINCode"},
                     util.GetOMSLiveSecurites(5, Day, 3).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' A clsUtilities with no omsConnectionString set throws InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Function() New clsUtilities().GetOMSLiveSecurites(5, Day, 3, , True, dtSec))
    End Sub

    <Fact>
    Public Sub MarketNumbers_AndSharedCodes()
        ' These are the market numbers the example's usage text prints and that the tests pass as
        ' markets 2 and 3.
        Assert.Equal({3, 2, 1, 4, 7}, {clsUtilities.ASE_OMS_MARKET, clsUtilities.DFM_OMS_MARKET, clsUtilities.ADSM_OMS_MARKET, clsUtilities.DSM_OMS_MARKET, clsUtilities.KSA_OMS_MARKET})
        Assert.Equal({8, 4, 12, 10, 1}, {enums.enumOrderStatuse.Rejected, enums.enumOrderStatuse.Cancelled, enums.enumOrderStatuse.Expired, enums.enumOrderStatuse.DoneForDay, enums.enumCustomerTypes.SpotCustomer}.Select(Function(e) CInt(e)))
        Assert.Equal({3, 100, 16}, {CInt(enumsBo.MediaTypes.SMS), enumsBo.CustomerSystemServices.BalanceAttService, enumsPermissions.enumPermissionAllowedCode.PermissionHaveValue})
    End Sub
End Class
