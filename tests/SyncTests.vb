Imports Newtonsoft.Json.Linq
Imports Xunit

' The service's jobs against the SQL Server stand-in (stubs/SqlServer), started here on a free port.
Public Class SyncTests
    Private Shared ReadOnly Conn As String = "127.0.0.1," & SqlServer.Start(0) & "|sync|sa|secret"
    Private ReadOnly Web As New Service()

    Private Function CashIn(branch As String) As String
        ' Two rows whose dates are written in different forms, ISO and month/day/year; the first
        ' has no approval date, and the second is approved on 12/03.
        Return Web.transact(Conn, "CASH IN : ", "[{""cashinid"":""1"",""cashindate"":""2026-12-01T09:00:00"",""amount"":1500.5," &
            """datecreated"":""2026-12-01T09:00:00"",""dateupdated"":""2026-12-01T09:00:00"",""dateapproved"":null}," &
            "{""cashinid"":""2"",""cashindate"":""12/02/2026 10:30:00"",""amount"":200,""datecreated"":""12/02/2026 10:30:00""," &
            """dateupdated"":""12/02/2026 10:30:00"",""dateapproved"":""12/03/2026 08:00:00""}]", branch, "1", "B")
    End Function

    Private Function Retrieve(branch As String, since As String) As JArray
        Return JArray.Parse(Web.retrieve(Conn, "CASH IN : ", since, since, since, branch, "1", "B"))
    End Function

    <Fact>
    Public Sub TransactedRowsComeBackSinceTheSyncDates()
        Assert.Equal("success", CashIn("retrieve"))
        Dim rows = Retrieve("retrieve", "")
        Assert.Equal({"1", "2"}, rows.Select(Function(r) CStr(r("cashinid"))))
        Assert.Equal("12/01/2026 09:00:00", CStr(rows(0)("datecreated")))
        Assert.Equal("", CStr(rows(0)("dateapproved")))
        Assert.Equal("1500.5", CStr(rows(0)("amount")))
        ' All three sync dates are 12/01/2026 12:00:00. Row 1's dates are all 12/01 09:00 and its
        ' approval is null, so only row 2, created 12/02, is newer.
        Assert.Equal({"2"}, Retrieve("retrieve", "12/01/2026 12:00:00").Select(Function(r) CStr(r("cashinid"))))
    End Sub

    <Fact>
    Public Sub GetDateSyncGivesTheLatestDatesOfTheBranch()
        CashIn("datesync")
        Dim latest = JArray.Parse(Web.getdatesync(Conn, "CASH IN : ", "datesync", "1", "B"))(0)
        Assert.Equal("12/02/2026 10:30:00", CStr(latest("datecreated")))
        Assert.Equal("12/03/2026 08:00:00", CStr(latest("dateapproved")))
        ' A branch with no rows still gives one row, with its three dates as empty strings.
        Dim none = JArray.Parse(Web.getdatesync(Conn, "CASH IN : ", "no rows", "1", "B"))(0)
        Assert.Equal({"", "", ""}, {"datecreated", "dateupdated", "dateapproved"}.Select(Function(c) CStr(none(c))))
    End Sub

    <Fact>
    Public Sub TransactSucceedsOnAnEmptyDisbursementAndFailsWhereNothingIsStored()
        Assert.Equal("success", Web.transact(Conn, "CASH DISBURSEMENT : ", "[]", "empty", "1", "B"))
        Assert.Equal("failed : Unknown tagname : LOANS :", Web.transact(Conn, "LOANS : ", "[{""cdid"":""1""}]", "empty", "1", "B"))
        Assert.StartsWith("failed : ", Web.transact(Conn, "CASH DISBURSEMENT : ", "[{""cdid"":""1"",""cddate"":""someday""}]", "empty", "1", "B"))
        ' The retrieve finds no disbursement for the branch, so neither the empty batch nor the
        ' failed one left any rows behind.
        Assert.Equal("[]", Web.retrieve(Conn, "CASH DISBURSEMENT : ", "", "", "", "empty", "1", "B"))
        ' A single JSON object rather than an array is refused.
        Assert.StartsWith("failed : ", Web.transact(Conn, "CASH IN : ", "{""cashinid"":""1""}", "empty", "1", "B"))
    End Sub

    <Fact>
    Public Sub RetrieveFailsOnAConnWithoutItsPartsOrABadSyncDate()
        Assert.Equal("failed : Index was outside the bounds of the array.", Web.retrieve("127.0.0.1", "CASH IN : ", "", "", "", "1", "1", "B"))
        Assert.StartsWith("failed : ", Web.retrieve(Conn, "CASH IN : ", "someday", "", "", "1", "1", "B"))
    End Sub

    <Fact>
    Public Sub RetrieveMaxCdidGivesTheHighestOfTheBranch()
        Web.transact(Conn, "CASH DISBURSEMENT : ", "[{""cdid"":""9"",""amount"":1},{""cdid"":""10"",""amount"":2}]", "maxcdid", "1", "B")
        Assert.Equal("10", transaction.retrievemaxcdid(Conn, "maxcdid", "1").Rows(0)("cdid"))
    End Sub

    <Fact>
    Public Sub TransactionTransactRemovesTheBranchRowsOfATable()
        CashIn("remove")
        ' Called with the table type name rather than a tagname, it removes the branch's cashflow
        ' rows and answers "True", after which a retrieve for the branch is empty.
        Assert.Equal("True", transaction.transact(Conn, "cashflow_pc_type", "remove", "1", "B"))
        Assert.Empty(Retrieve("remove", ""))
    End Sub
End Class
