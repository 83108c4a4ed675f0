''' <summary>
''' A short caller of OmsCommonTypes: runs each job of clsUtilities against the database that the
''' connection string names and prints what it returns.
''' </summary>
Module Program
    Sub Main(args As String())
        If args.Length < 5 Then
            Console.WriteLine("usage: OmsExample.exe CONNECTIONSTRING CUSTINTERNALNO ACCOUNTTYPE MARKET TRADINGDAY [SECURITYCODE=SECURITY ...]")
            Console.WriteLine("  ACCOUNTTYPE: " & String.Join(", ", [Enum].GetNames(GetType(enums.enumCustomerTypes))))
            Console.WriteLine("  MARKET: ADSM " & clsUtilities.ADSM_OMS_MARKET & ", DFM " & clsUtilities.DFM_OMS_MARKET &
                              ", ASE " & clsUtilities.ASE_OMS_MARKET & ", DSM " & clsUtilities.DSM_OMS_MARKET & ", KSA " & clsUtilities.KSA_OMS_MARKET & " (0: the tickets of every market)")
            Return
        End If
        Dim util As New clsUtilities
        ' The same string fills both the connection object and omsConnectionString; the tests set
        ' Connection before getCurrentDate and run the other three calls with only the string set.
        util.Connection = New SqlConnection(args(0))
        util.omsConnectionString = args(0)
        Dim custInternalNo = CLng(args(1))
        ' Enum.Parse accepts a member name or its number, case-sensitively, and throws
        ' ArgumentException on anything else.
        Dim accountType As enums.enumCustomerTypes = [Enum].Parse(GetType(enums.enumCustomerTypes), args(2))
        Dim market = CInt(args(3))
        Dim tradingDay = Date.Parse(args(4), CultureInfo.InvariantCulture)
        Dim dtSec As New DataTable
        dtSec.Columns.Add("AccountNumber", GetType(Long))
        dtSec.Columns.Add("Security", GetType(Integer))
        ' Each extra argument such as 101=7 splits into two strings that the DataTable converts to
        ' the Long and Integer columns; a pair with more than one '=' gives too many values and
        ' throws.
        For Each pair In args.Skip(5)
            dtSec.Rows.Add(pair.Split("="c))
        Next

        Console.WriteLine("Current trading date: " & util.getCurrentDate().ToString("yyyy-MM-dd"))
        Print("Executed tickets", util.getTransactionDetailsAllTickets(custInternalNo, accountType, market))
        Print("Securities traded on " & tradingDay.ToString("yyyy-MM-dd"), util.getCustomerTradingDaySecurities(custInternalNo, tradingDay, market))
        ' The omitted fourth argument keeps its default; per the tests, with True each
        ' SecurityCode takes the Security of the first dtSec row whose AccountNumber equals it, or
        ' DBNull when none does.
        Print("Live securities with back-office ids", util.GetOMSLiveSecurites(custInternalNo, tradingDay, market, , True, dtSec))
    End Sub

    Private Sub Print(title As String, dt As DataTable)
        Console.WriteLine(title & ":")
        Console.WriteLine("  " & String.Join(" | ", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each row As DataRow In dt.Rows
            ' Dates print to the minute; every other value prints as its default string.
            Console.WriteLine("  " & String.Join(" | ", row.ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm"), v))))
        Next
    End Sub
End Module
