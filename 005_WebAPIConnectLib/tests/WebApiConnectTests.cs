/*
 * Runs the WebApiConnect client against a live web API server supplied by WebApiServerFixture and
 * checks each family of calls by posting records and reading them back. xUnit builds a new
 * instance of the class for each test, so every test gets its own error list, wired in through the
 * fixture's Connect, and its own eight-character tag that keeps its statuses, codes and types
 * apart on the shared server. The asserts pin down how the client reports trouble: failed reads
 * return null and log one message, connection checks return a status code, and some calls throw.
 * Posted reads a stored record back from a response, and Seed writes records through the raw
 * HttpClient.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Formatting;
using WebAPIConnectLib;
using WebApiViewModels.PayrollViewModels;
using WebApiViewModels.ViewModels;
using WebApiViewModels.WageEasyViewModels;
using Xunit;

public class WebApiConnectTests : IClassFixture<WebApiServerFixture>
{
    readonly WebApiServerFixture server;
    /// <summary>
    /// Collects every message the client passes to its error handler during one test; tests assert
    /// on it to show that calls logged nothing, or exactly which failures were logged.
    /// </summary>
    readonly List<string> errors = new List<string>();
    readonly WebApiConnect api;
    /// <summary>
    /// The first eight hex digits of a new GUID, appended to statuses and codes so that queries on
    /// the shared server match only this test's records.
    /// </summary>
    readonly string tag = Guid.NewGuid().ToString("N")[..8];

    public WebApiConnectTests(WebApiServerFixture server)
    {
        this.server = server;
        api = server.Connect(errors);
    }

    /// <summary>
    /// Blocks on the deserialised body of a library response to get the record as the server stored
    /// it, including its assigned id. The wrapper exposes content and success as methods, unlike
    /// HttpResponseMessage, where they are properties.
    /// </summary>
    T Posted<T>(WebApiResponse response) => response.Content().ReadAsAsync<T>().Result;

    /// <summary>
    /// Posts through the HttpClient that the connection exposes, and fails the test at once if the
    /// server rejects the record.
    /// </summary>
    void Seed(string route, object item) => Assert.True(api.GetClient().PostAsJsonAsync(route, item).Result.IsSuccessStatusCode);

    [Fact]
    public void UsersAndUserTypes()
    {
        Seed("api/UserType/", new UserTypeView());
        Assert.NotEmpty(api.GetUserTypes());
        var me = api.AddUser(new UserView { UserName = WebApiServerFixture.User }).Content.ReadAsAsync<UserView>().Result;
        var other = api.AddUser(new UserView { UserName = "other" + tag }).Content.ReadAsAsync<UserView>().Result;
        Assert.Contains(api.GetUsers(), u => u.UserGuid == other.UserGuid);
        Assert.Equal("other" + tag, api.GetUser(other.UserGuid.ToString()).UserName);
        Assert.Equal(WebApiServerFixture.User, api.GetCurrrentLoginUser().Content.ReadAsAsync<UserView>().Result.UserName);
        Assert.Equal(HttpStatusCode.OK, api.DeleteUser(other.UserGuid));
        // After the delete, the read returns null and logs Error: NotFound, which is the only
        // message logged in this test.
        Assert.Null(api.GetUser(other.UserGuid.ToString()));
        Assert.Equal(new[] { "Error: NotFound" }, errors);
        Assert.NotEqual(Guid.Empty, me.UserGuid);
    }

    [Fact]
    public void ConnectionChecks_RefuseWrongCredentials()
    {
        Assert.Equal(HttpStatusCode.OK, api.GetConnectApi());
        Assert.Equal(HttpStatusCode.OK, api.AuthenticateAmiUser());
        // A wrong password yields Unauthorized as a return value, and the error lands in this
        // test's list, as the assert below shows.
        Assert.Equal(HttpStatusCode.Unauthorized, server.Connect(errors, "wrong").GetConnectApi());
        Assert.Equal(new[] { "Error: Unauthorized" }, errors);

        // Nothing listens on port 1, so both checks report ServiceUnavailable instead of throwing,
        // and each logs one message, two in all.
        var noServer = new WebApiConnect("u", "p", "k", "http://127.0.0.1:1/");
        var refused = new List<string>();
        noServer.OnLogError += refused.Add;
        Assert.Equal(HttpStatusCode.ServiceUnavailable, noServer.GetConnectApi());
        Assert.Equal(HttpStatusCode.ServiceUnavailable, noServer.AuthenticateAmiUser());
        Assert.Equal(2, refused.Count);
    }

    [Fact]
    public void ChangeEmployeeRequests()
    {
        var status = "Pending" + tag;
        var first = Posted<ChangeEmployeeView>(api.PostChangeEmployeeViewHttpResponse(new ChangeEmployeeView { ChangeStatus = status }));
        Assert.Equal(HttpStatusCode.OK, api.PostChangeEmployeeViewHttpStatus(new ChangeEmployeeView { ChangeStatus = status }));
        // The immediate request is a different record type, so the status query below counts only
        // the two ChangeEmployeeView posts.
        Assert.True(api.PostChangeEmployeeImmediateViewHttpResponse(new ChangeEmployeeImmediateView()).IsSuccessStatusCode());

        Assert.Equal(status, api.GetChangeEmployeeById(first.ChangeEmployeeId).ChangeStatus);
        Assert.True(api.GetChangeEmployeeByIdViewHttpResponse(first.ChangeEmployeeId).IsSuccessStatusCode());
        Assert.Equal(2, api.GetChangeEmployeeByStatus(status).Count());
        // With the same id given as both bounds, only that record comes back.
        Assert.Equal(new[] { first.ChangeEmployeeId }, api.GetChangeEmployeeByFromId(first.ChangeEmployeeId, first.ChangeEmployeeId).Select(c => c.ChangeEmployeeId));

        Assert.True(api.PostChangeEmployeeStatusUpdate(new ChangeEmployeeStatusUpdateView { ChangeEmployeeId = first.ChangeEmployeeId, ChangeStatus = "Done" + tag }).IsSuccessStatusCode());
        Assert.Equal("Done" + tag, api.GetChangeEmployeeById(first.ChangeEmployeeId).ChangeStatus);
        Assert.Empty(errors);
    }

    [Fact]
    public void ChangeEmployeeByIdAndChangeStatus_DropsRejectedAndMergesWithoutRepeats()
    {
        var status = "Approved" + tag;
        var old = Posted<ChangeEmployeeView>(api.PostChangeEmployeeViewHttpResponse(new ChangeEmployeeView { ChangeStatus = status }));
        var rejected = Posted<ChangeEmployeeView>(api.PostChangeEmployeeViewHttpResponse(new ChangeEmployeeView { ChangeStatus = "Rejected" }));
        var recent = Posted<ChangeEmployeeView>(api.PostChangeEmployeeViewHttpResponse(new ChangeEmployeeView { ChangeStatus = status }));

        // Ids follow posting order: old, then rejected, then recent. Querying from the rejected id
        // leaves the Rejected record out, keeps the older record with a lower id, and lists recent
        // exactly once, so the merged results have no repeats.
        var merged = api.GetChangeEmployeeByIdAndChangeStatus(rejected.ChangeEmployeeId, status).Select(c => c.ChangeEmployeeId).ToList();

        Assert.DoesNotContain(rejected.ChangeEmployeeId, merged);
        Assert.Contains(old.ChangeEmployeeId, merged);
        Assert.Single(merged, recent.ChangeEmployeeId);
    }

    [Fact]
    public void ChangeEmployeeStatusUpdateWithRetries_TriesAgainAfterAFailure()
    {
        var item = Posted<ChangeEmployeeView>(api.PostChangeEmployeeViewHttpResponse(new ChangeEmployeeView { ChangeStatus = "New" }));
        Assert.True(api.PostChangeEmployeeStatusUpdateWithRetries(new ChangeEmployeeStatusUpdateView { ChangeEmployeeId = item.ChangeEmployeeId, ChangeStatus = "Sent" }, 2).IsSuccessStatusCode());
        Assert.Empty(errors);

        // Id -5 does not exist. With 2 retries the call is made three times, each failure logging
        // Error: NotFound, and a failed response is returned rather than thrown.
        var failed = api.PostChangeEmployeeStatusUpdateWithRetries(new ChangeEmployeeStatusUpdateView { ChangeEmployeeId = -5, ChangeStatus = "Sent" }, 2);
        Assert.False(failed.IsSuccessStatusCode());
        Assert.Equal(3, errors.Count(e => e == "Error: NotFound"));
    }

    [Fact]
    public void WageEasyChangeEmployeeRequests()
    {
        var status = "Pending" + tag;
        var first = Posted<WeChangeEmployeeView>(api.PostWeChangeEmployeeViewHttpResponse(new WeChangeEmployeeView { ChangeStatus = status }));
        var second = Posted<WeChangeEmployeeView>(api.PostWeChangeEmployeeViewHttpResponse(new WeChangeEmployeeView { ChangeStatus = status }));

        Assert.Equal(status, api.GetWeChangeEmployeeById(first.WeChangeEmployeeId).ChangeStatus);
        Assert.Equal(2, api.GetWeChangeEmployeeByStatus(status).Count());
        // Starting at the second id leaves out the first record, whose id is lower.
        Assert.Single(api.GetWeChangeEmployeeByFromId(second.WeChangeEmployeeId, 0));
        Assert.Single(api.GetWeChangeEmployeeByFromIdAndStatus(second.WeChangeEmployeeId, status));
        Assert.True(api.PostWeChangeEmployeeStatusUpdate(new WeChangeEmployeeStatusUpdateView { WeChangeEmployeeId = second.WeChangeEmployeeId, ChangeStatus = "Done" }).IsSuccessStatusCode());
        // Once the second record's status is Done, only the first record still matches the status
        // from the first id onward.
        Assert.Equal(new[] { first.WeChangeEmployeeId }, api.GetWeChangeEmployeeByIdAndChangeStatus(first.WeChangeEmployeeId, status).Select(c => c.WeChangeEmployeeId));
    }

    [Fact]
    public void LeavePlanning()
    {
        var status = "Open" + tag;
        var plan = Posted<LeavePlanningView>(api.PostLeavePlanningViewHttpResponse(new LeavePlanningView { LeavePlanningStatus = status }));
        Assert.Equal(status, api.GetLeavePlanningById(plan.LeavePlanningId).LeavePlanningStatus);
        Assert.Single(api.GetLeavePlanningByFromId(plan.LeavePlanningId, 0));
        Assert.Single(api.GetLeavePlanningByStatus(status));
        // The update's response is not checked; the two queries after it confirm the record moved
        // from the old status to the new one.
        api.PostLeavePlanningStatusUpdate(new LeavePlanningStatusUpdateView { LeavePlanningId = plan.LeavePlanningId, LeavePlanningStatus = "Closed" + tag });
        Assert.Empty(api.GetLeavePlanningByStatus(status));
        Assert.Single(api.GetLeavePlanningByStatus("Closed" + tag));
    }

    [Fact]
    public void LeaveApplications()
    {
        var status = "Applied" + tag;
        var a = Posted<LeaveApplicationView>(api.PostLeaveApplicationViewHttpResponse(new LeaveApplicationView { ChangeStatus = status, ReferenceNumber = "R" + tag }));
        var b = Posted<LeaveApplicationView>(api.PostLeaveApplicationViewHttpResponse(new LeaveApplicationView { ChangeStatus = status }));

        Assert.Equal("R" + tag, api.GetLeaveApplicationById(a.LeaveApplicationId).ReferenceNumber);
        // A range from a's id to b's id returns both records, so both bounds are included.
        Assert.Equal(2, api.GetLeaveApplicationByFromId(a.LeaveApplicationId, b.LeaveApplicationId).Count());
        Assert.Equal(2, api.GetLeaveApplicationByStatus(status).Count());
        // Looking up by reference number returns a task, which the test blocks on with Result.
        Assert.Equal(a.LeaveApplicationId, api.GetLeaveApplicationByRefID("R" + tag).Result.LeaveApplicationId);
        Assert.Single(api.GetLeaveApplicationByIdAndChangeStatus(b.LeaveApplicationId, status));
        // A non-empty id list restricts the match to those ids, while the empty list on the next
        // line applies no id filter, and both records come back.
        Assert.Equal(new[] { b.LeaveApplicationId }, api.GetLeaveApplicationByIdsAndChangeStatus(a.LeaveApplicationId, status, new List<int> { b.LeaveApplicationId }).Select(l => l.LeaveApplicationId));
        Assert.Equal(2, api.GetLeaveApplicationByIdsAndChangeStatus(a.LeaveApplicationId, status, new List<int>()).Count);
        // Only a range is asserted here: the result is at least 1 and no larger than a's id.
        Assert.InRange(api.GetMinLeaveApplicationIdBeforePurge(30), 1, a.LeaveApplicationId);

        Assert.True(api.PostLeaveApplicationStatusUpdate(new LeaveApplicationStatusUpdateView { LeaveApplicationId = a.LeaveApplicationId, ChangeStatus = "Approved" }).IsSuccessStatusCode());
        Assert.Equal("Approved", api.GetLeaveApplicationById(a.LeaveApplicationId).ChangeStatus);
        Assert.Empty(errors);
    }

    [Fact]
    public void LeaveHistory()
    {
        // The cut-off is 2026-01-01: the record terminated in March 2026 falls after it, and the
        // one terminated in 2020 falls before it.
        var since = new DateTime(2026, 1, 1);
        var history = new List<LeaveApplicationView>
        {
            new LeaveApplicationView { ReferenceNumber = "active" },
            new LeaveApplicationView { ReferenceNumber = "left", TerminationDate = new DateTime(2026, 3, 1) },
            new LeaveApplicationView { ReferenceNumber = "left long ago", TerminationDate = new DateTime(2020, 3, 1) }
        };
        var stored = Posted<List<LeaveApplicationView>>(api.PostLeaveHistoryViewHttpResponse(history));

        // With the first argument false, only the record with no termination date comes back. True
        // adds the record terminated after the cut-off, and the 2020 termination is never
        // returned.
        Assert.Equal(new[] { "active" }, api.GetLeaveHistory(false, since, true, 1, 10).Select(l => l.ReferenceNumber));
        Assert.Equal(new[] { "active", "left" }, api.GetLeaveHistory(true, since, true, 1, 10).Select(l => l.ReferenceNumber));
        // Page 2 with a page size of 1 holds exactly the second record.
        Assert.Single(api.GetLeaveHistory(true, since, true, 2, 1));

        // The query after this one returns only "left", which shows that stored[0] was the active
        // record; marking it picked up drops it from the query whose third argument is false.
        api.PostLeaveHistoryStatusHttpResponse(new List<LeaveHistoryStatusUpdateView> { new LeaveHistoryStatusUpdateView { LeaveApplicationId = stored[0].LeaveApplicationId, PickedUp = true } });
        Assert.Equal(new[] { "left" }, api.GetLeaveHistory(true, since, false, 1, 10).Select(l => l.ReferenceNumber));
    }

    [Fact]
    public void MifData()
    {
        var status = "New" + tag;
        var mif = Posted<MifDataView>(api.PostMifDataViewHttpResponse(new MifDataView { MifDataStatus = status }));
        Assert.Equal(status, api.GetMifDataById(mif.MifDataId).MifDataStatus);
        Assert.Single(api.GetMifDataByByStatus(status));
        Assert.Contains(api.GetMifDataAll(), m => m.MifDataId == mif.MifDataId);
        // The status update moves the record off its New status, so the query on the old status
        // comes back empty.
        api.PostMifDataStatusUpdate(new MifDataStatusUpdateView { MifDataId = mif.MifDataId, MifDataStatus = "Loaded" });
        Assert.Empty(api.GetMifDataByByStatus(status));
    }

    [Fact]
    public void OnBoarding()
    {
        // PostOnBoarding returns the raw response, which is read back to get the id the server
        // assigned.
        var onBoarding = Posted<OnBoardingView>(api.PostOnBoarding(new OnBoardingView()));
        Assert.Equal(onBoarding.OnBoardingId, api.GetOnBoarding(onBoarding.OnBoardingId).OnBoardingId);
    }

    [Fact]
    public void Lookups()
    {
        var type = "T" + tag;
        api.PostLookupViewHttpResponse(new LookupView { Type = type, Code = "A" });
        // The list post includes a lookup of another type, which the typed query leaves out; the
        // typed query returns the codes in the order A, B.
        api.PostLookupViewListHttpResponse(new List<LookupView> { new LookupView { Type = type, Code = "B" }, new LookupView { Type = "other", Code = "A" } });
        Assert.Equal(new[] { "A", "B" }, api.GetLookups(type).Items.Select(l => l.Code));
        // The untyped call returns lookups from every test, so only a lower bound of three can be
        // asserted.
        Assert.True(api.GetLookups().Items.Count >= 3);
        Assert.Equal(type, api.GetLookup(type, "B").Type);
    }

    [Fact]
    public void LookupListPostedInTheBackground_ArrivesAtTheServer()
    {
        var type = "T" + tag;
        // The call returns before the post completes, so the test polls the lookup for up to ten
        // seconds until the lookup appears.
        api.PostLookupViewListHttpResponseAsync(new List<LookupView> { new LookupView { Type = type, Code = "C" } });
        Assert.True(System.Threading.SpinWait.SpinUntil(() => api.GetLookup(type, "C") != null, TimeSpan.FromSeconds(10)));
    }

    [Fact]
    public void ServiceInfo()
    {
        api.PostServiceInfoViewListHttpResponse(new List<ServiceInfoView>
        {
            new ServiceInfoView { ServiceInfoId = "svc" + tag, DatabaseId = "db" + tag, MinPayrollVer = "5.1", MinServiceVer = "2.0" },
            new ServiceInfoView { ServiceInfoId = "svc2" + tag, DatabaseId = "db" + tag }
        });
        // GetServiceInfos returns a SerInfo struct that carries both minimum versions.
        var info = api.GetServiceInfos("svc" + tag);
        Assert.Equal("5.1", info.MinPayrollVer);
        Assert.Equal("2.0", info.MinServiceVer);
        Assert.Equal(2, api.GetServiceInfosByDb("db" + tag).Count());
        // An unknown service gives an empty string for the version, not null.
        Assert.Equal(string.Empty, api.GetServiceInfos("missing").MinPayrollVer);
    }

    [Fact]
    public void Employees()
    {
        var changed = new DateTime(2026, 6, 1);
        // This call returns an HttpResponseMessage, so success is a property here, while the next
        // list post returns the library wrapper, where success is a method.
        Assert.True(api.PostEmployeeListHttpResponse(new List<EmployeeView>
        {
            new EmployeeView { EmployeeCode = "A" + tag, LastChanged = changed },
            new EmployeeView { EmployeeCode = "B" + tag, LastChanged = changed, TerminationDate = new DateTime(2026, 5, 1) }
        }).IsSuccessStatusCode);
        Assert.True(api.PostWeEmployeeListHttpResponse(new List<EmployeeView> { new EmployeeView { EmployeeCode = "C" + tag, LastChanged = new DateTime(2020, 1, 1) } }).IsSuccessStatusCode());

        Assert.Equal(changed, api.GetEmployeeDetails("A" + tag).LastChanged);
        Assert.Equal("B" + tag, api.GetEmployeeBasic("B" + tag).EmployeeCode);
        Assert.True(api.GetChangedEmployees(1, 100).Items.Count >= 3);
        // The query asks for changes since 2026-06-01 with terminated records excluded. A changed
        // on that date and is kept, B is terminated, and C last changed in 2020, so B and C are
        // both left out.
        var since = api.GetChangedEmployees(changed, false, 1, 100).Items.Select(e => e.EmployeeCode).ToList();
        Assert.Contains("A" + tag, since);
        Assert.DoesNotContain("B" + tag, since);
        Assert.DoesNotContain("C" + tag, since);
        // With the flag set to true, the terminated B is included.
        Assert.Contains(api.GetChangedEmployeesThrowError(changed, true, 1, 100).Items, e => e.EmployeeCode == "B" + tag);
        // B was terminated on 2026-05-01, so a 2026-05-02 cut-off drops it and a 2026-04-01
        // cut-off keeps it.
        Assert.DoesNotContain(api.GetAllEmployees(true, new DateTime(2026, 5, 2), 1, 100).Items, e => e.EmployeeCode == "B" + tag);
        Assert.Contains(api.GetAllEmployees(true, new DateTime(2026, 4, 1), 1, 100).Items, e => e.EmployeeCode == "B" + tag);

        api.PostEmpLeaveBalancesListHttpResponse(new List<EmployeeLeaveForecastView> { new EmployeeLeaveForecastView { EmployeeCode = "A" + tag }, new EmployeeLeaveForecastView { EmployeeCode = "A" + tag } });
        // Both forecasts posted for the same code are kept, not merged.
        Assert.Equal(2, api.GetEmpLeaveBalances("A" + tag).Count);
        Assert.Empty(errors);
    }

    [Fact]
    public void LiveEmployeeDetails_ReadAsTheEmployeesJsonText()
    {
        api.PostEmployeeListHttpResponse(new List<EmployeeView> { new EmployeeView { EmployeeCode = "L" + tag } });
        // The live details come back as raw JSON text inside a task, so the test looks for the
        // quoted code within that text.
        Assert.Contains("\"L" + tag + "\"", api.GetLiveEmployeeDetails("L" + tag).Result);
    }

    [Fact]
    public void Notifications()
    {
        var note = api.AddNotification(new NotificationView()).Content.ReadAsAsync<NotificationView>().Result;
        Assert.Contains(api.GetAllNotifications(), n => n.NotificationId == note.NotificationId);
        Assert.Equal(HttpStatusCode.OK, api.DeleteNotification(note.NotificationId));
        Assert.DoesNotContain(api.GetAllNotifications(), n => n.NotificationId == note.NotificationId);
        // Deleting the same notification again returns NotFound as a status instead of throwing.
        Assert.Equal(HttpStatusCode.NotFound, api.DeleteNotification(note.NotificationId));
    }

    [Fact]
    public void CustomersAndDatabases()
    {
        var customer = api.AddCustomer(new CustomerView()).Content.ReadAsAsync<CustomerView>().Result;
        Assert.Equal(customer.CustomerGuid, api.GetCustomer(customer.CustomerGuid.ToString()).CustomerGuid);
        Assert.True(api.UpdateCustomer(customer).IsSuccessStatusCode);
        Assert.Single(api.GetAllCustomers(), c => c.CustomerGuid == customer.CustomerGuid);
        Assert.Equal(HttpStatusCode.OK, api.DeleteCustomer(customer.CustomerGuid));
        // After the delete, the read returns null.
        Assert.Null(api.GetCustomer(customer.CustomerGuid.ToString()));

        var db = new PayrollDatabaseView { DatabaseGuid = Guid.NewGuid() };
        Assert.True(api.PutDb(db).IsSuccessStatusCode);
        Assert.True(api.PostDatabaseUpdate(db).IsSuccessStatusCode);
        Assert.Equal(db.DatabaseGuid, api.GetDbByGuid(db.DatabaseGuid.ToString()).DatabaseGuid);
    }

    [Fact]
    public void SessionLog_QueryBuiltFromTheFiltersGiven()
    {
        Seed("api/SessionLog/", new SessionLogView { UserName = "u" + tag, PayrollDbToken = "db1", Date = new DateTime(2026, 7, 1) });
        Seed("api/SessionLog/", new SessionLogView { UserName = "u" + tag, PayrollDbToken = "db2", Date = new DateTime(2026, 7, 5), IsError = true });
        Seed("api/SessionLog/", new SessionLogView { UserName = "u" + tag, PayrollDbToken = "db1", Date = new DateTime(2026, 7, 9) });

        Assert.True(api.GetSessionLogResponseMsg().IsSuccessStatusCode);
        // Three logs are seeded: db1 on 1 July, db2 with an error on 5 July, and db1 on 9 July.
        // Filtering by user alone gives 3, and adding db1 gives 2.
        Assert.Equal(3, api.GetSessionLogView("u" + tag, null, null, null, null, null).Items.Count);
        Assert.Equal(2, api.GetSessionLogView("u" + tag, "db1", null, null, null, null).Items.Count);
        // A range from 2 July to 5 July returns only the 5 July log, so the end date is included
        // at midnight.
        Assert.Equal(new[] { "db2" }, api.GetSessionLogView("u" + tag, null, new DateTime(2026, 7, 2), new DateTime(2026, 7, 5), null, null).Items.Select(s => s.PayrollDbToken));
        Assert.Equal(new[] { "db2" }, api.GetSessionLogView("u" + tag, null, null, null, null, null, errorsOnly: true).Items.Select(s => s.PayrollDbToken));
        // Page 2 with a page size of 2 holds only the third log, dated 9 July, so results come
        // back oldest first.
        Assert.Equal(new[] { new DateTime(2026, 7, 9) }, api.GetSessionLogView("u" + tag, null, null, null, 2, 2).Items.Select(s => s.Date));
    }

    [Fact]
    public void Versions()
    {
        var first = Posted<VersionView>(api.AddVersion(new VersionView()));
        var latest = Posted<VersionView>(api.AddVersion(new VersionView()));
        Assert.Equal(first.VersionId, api.GetVersionByGiveId(first.VersionId).VersionId);
        Assert.Contains(api.GetVersions(), v => v.VersionId == first.VersionId);
        // The last version added is the one reported as the latest.
        Assert.Equal(latest.VersionId, api.GetLatestVersion().VersionId);
    }

    [Fact]
    public void PayAdviceAndPaymentSummaryPdfs()
    {
        var end = new DateTime(2026, 7, 14);
        var advice = Posted<PayAdvicePDFView>(api.PostPayAdvicePdfwHttpResponse(new PayAdvicePDFView { EmpCode = "E" + tag, PeriodEndDate = end }));
        Assert.Equal(advice.PayAdvicePDFId, api.GetPayAdvicePDF("E" + tag, end, advice.PayAdvicePDFId).PayAdvicePDFId);
        // A period end date that is one day off finds no advice and returns null.
        Assert.Null(api.GetPayAdvicePDF("E" + tag, end.AddDays(1), advice.PayAdvicePDFId));

        api.PostPaymentSummaryHttpResponse(new PaymentSummaryPDFView { EmpCode = "E" + tag, FinancialYear = 2026, Type = "Original" });
        api.PostPaymentSummaryHttpResponse(new PaymentSummaryPDFView { EmpCode = "E" + tag, FinancialYear = 2025, Type = "Original" });
        // The list call filters by year, so only the 2026 summary comes back.
        Assert.Equal(new[] { 2026 }, api.GetPaymentSummaryListHttp("E" + tag, 2026).Select(p => p.FinancialYear));
        Assert.Equal(2025, api.GetPaymentSummaryPDF("E" + tag, 2025, "Original").FinancialYear);
    }

    [Fact]
    public void LeaveReasonsUserDefinedFieldsPayFrequencies()
    {
        api.PostLeaveReasonViewListHttpResponse(new List<LeaveReasonView> { new LeaveReasonView(), new LeaveReasonView() });
        Assert.True(api.GetLeaveReasons().Items.Count >= 2);
        Assert.NotNull(api.GetTestLeaveReason(10));
        api.PostUserDefinedFieldViewListHttpResponse(new List<UserDefinedFieldView> { new UserDefinedFieldView() });
        Assert.NotEmpty(api.GetUserDefinedFieldList());
        api.PostPayFrequencyViewListHttpResponse(new List<PayFrequencyView> { new PayFrequencyView(), new PayFrequencyView() });
        Assert.True(api.GetPayFrequencyList().Count >= 2);
        Assert.Empty(errors);
    }

    [Fact]
    public void LeaveReasonListPostedInTheBackground_ArrivesAtTheServer()
    {
        // A random id between 1,000,000 and int.MaxValue - 1 makes a clash with other leave
        // reasons on the shared server unlikely.
        var id = new Random().Next(1000000, int.MaxValue);
        api.PostLeaveReasonViewListHttpResponseAsync(new List<LeaveReasonView> { new LeaveReasonView { LeaveReasonId = id } });
        // The post runs in the background, so the test polls for up to ten seconds.
        Assert.True(System.Threading.SpinWait.SpinUntil(() => api.GetLeaveReasons().Items.Any(r => r.LeaveReasonId == id), TimeSpan.FromSeconds(10)));
    }

    [Fact]
    public void TimeoutTest_FailsWhenTheClientGivesUpFirst()
    {
        // The (1, -1) call succeeds, while the (3, 1) call throws rather than returning a failed
        // response.
        Assert.True(api.PostTimeoutTestHttpResponse(1, -1).IsSuccessStatusCode());
        Assert.ThrowsAny<Exception>(() => api.PostTimeoutTestHttpResponse(3, 1));
    }

    [Fact]
    public void PublicHolidaysAndWorkPatterns()
    {
        Assert.True(api.PostEmployeeWorkdaysHttpResponse(new List<PublicHolidayView> { new PublicHolidayView() }).IsSuccessStatusCode);
        Assert.NotEmpty(api.GetPublicHolidays());
        Assert.True(api.PostWorkPatternHttpResponse(new List<WorkPatternView> { new WorkPatternView() }).IsSuccessStatusCode);
        Assert.True(api.PostEmployeeWorkPatternHttpResponse(new List<EmployeeWorkPatternView> { new EmployeeWorkPatternView() }).IsSuccessStatusCode);
    }

    [Fact]
    public void Timesheets()
    {
        var batch = Posted<TimesheetBatchView>(api.PostTimesheetBatchViewHttpResponse(new TimesheetBatchView { ExternalBatchId = "X" + tag, Status = "New" }));
        api.PostTimesheetEmployeeViewHttpResponse(new List<TimesheetEmployeeView> { new TimesheetEmployeeView { BatchId = batch.TimesheetBatchId, ExternalBatchId = "X" + tag }, new TimesheetEmployeeView { BatchId = batch.TimesheetBatchId, ExternalBatchId = "X" + tag } });
        api.PostTimesheetEmployeeViewHttpResponseView(new TimesheetEmployeeView { BatchId = batch.TimesheetBatchId, ExternalBatchId = "X" + tag });
        // Two employees from the list post plus one from the single post make three in the batch.
        Assert.Equal(3, api.GetTimesheetEmployeesByBatch(batch.TimesheetBatchId, "X" + tag, 1, 10).Count);
        // Without a batch id, the external id alone selects the same three records, and page 2
        // with a page size of 2 holds the last one.
        Assert.Single(api.GetTimesheetEmployeesByBatch(null, "X" + tag, 2, 2));
        Assert.True(api.PostTimesheetStatusUpdateViewHttpResponseView(new TimesheetBatchStatusUpdateView { TimesheetBatchId = batch.TimesheetBatchId, Status = "Processed" }).IsSuccessStatusCode());
        Assert.Empty(errors);
    }

    [Fact]
    public void TeamsAndMemberships()
    {
        Assert.True(api.PostTeamsListHttpResponse(new List<TeamView> { new TeamView(), new TeamView() }).IsSuccessStatusCode);
        // The server gives each posted membership its own id, so the two ids returned are
        // different.
        Assert.Equal(2, api.PostEmpMembershipListHttpResponse(new List<MembershipView> { new MembershipView(), new MembershipView() }).Content.ReadAsAsync<List<MembershipView>>().Result.Select(m => m.MembershipId).Distinct().Count());
    }

    [Fact]
    public void AnnualisedSalaryImports()
    {
        var status = "New" + tag;
        // Both headers are seeded in a single post, as an array.
        Seed("api/AnnualisedSalImportHeader/", new[] { new AnnualisedSalImportHeaderView { AnnualisedSalImportHeaderStatus = status }, new AnnualisedSalImportHeaderView { AnnualisedSalImportHeaderStatus = status } });
        var headers = api.GetAnnualisedSalImportHeasderByMaxIdAndChangeStatus(0, status, 1, 10).Items;
        Assert.Equal(2, headers.Count);
        // Moving both headers to Imported empties the query on the old status.
        Assert.True(api.PostAnnualisedSalImportHeaderStatusUpdate(headers.Select(h => new AnnualisedSalImportHeaderStatusUpdateView { AnnualisedSalImportHeaderId = h.AnnualisedSalImportHeaderId, AnnualisedSalImportHeaderStatus = "Imported" })).IsSuccessStatusCode());
        Assert.Empty(api.GetAnnualisedSalImportHeasderByMaxIdAndChangeStatus(0, status, 1, 10).Items);
    }

    [Fact]
    public void ClientConfigPostedToTheAuthDbWithoutCredentials()
    {
        // A client built without credentials can still post the config when the URL is passed to
        // the call.
        Assert.True(new WebApiConnect().PostMCSClientConfigtoAuthDB(new List<ClientServerConnectionView> { new ClientServerConnectionView() }, server.Url).IsSuccessStatusCode());
        // An empty URL makes the call return null and log a fixed message naming the method.
        Assert.Null(api.PostMCSClientConfigtoAuthDB(new List<ClientServerConnectionView>(), string.Empty));
        Assert.Equal(new[] { "PostMCSClientConfigtoAuthDB Unhandled error: apiUrl is Empty" }, errors);
    }

    [Fact]
    public void Errors_LoggedOrThrownAndNullReturned()
    {
        // A missing id gives null and logs one NotFound message when a handler is attached.
        Assert.Null(api.GetChangeEmployeeById(-1));
        Assert.Equal(new[] { "Error: NotFound" }, errors);

        var noHandler = new WebApiConnect(WebApiServerFixture.User, WebApiServerFixture.Password, WebApiServerFixture.ApiKey, server.Url);
        // Without a handler, the same kind of failure throws an Exception whose message wraps the
        // error text.
        Assert.StartsWith("Error Log not attached.  Error found: Error: NotFound", Assert.Throws<Exception>(() => noHandler.GetOnBoarding(-1)).Message);

        var noServer = new WebApiConnect("u", "p", "k", "http://127.0.0.1:1/");
        var logged = new List<string>();
        noServer.OnLogError += logged.Add;
        // With no server, GetUsers returns null and logs once, while GetPublicHolidays throws even
        // though a handler is attached.
        Assert.Null(noServer.GetUsers());
        Assert.Single(logged);
        Assert.Throws<Exception>(() => noServer.GetPublicHolidays());
        // GetChangedEmployeesThrowError throws on a status other than success, and its message
        // names that status, here Unauthorized from a wrong password.
        Assert.StartsWith("Response Not OK False: Unauthorized", Assert.Throws<Exception>(() => server.Connect(logged, "wrong").GetChangedEmployeesThrowError(DateTime.Now, false, 1, 10)).Message);
    }
}
