Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The dashboard, the bill search, bill and requisition cancelling and the pending-request card.</summary>
Public Class BillTests
    ''' <summary>
    ''' Today's date in the same dd/MM/yyyy form, with invariant culture, that the pages parse from
    ''' their Date arguments.
    ''' </summary>
    Private Shared ReadOnly Today As String = DateTime.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)

    ''' <summary>
    ''' Each bill gets bill number "N" plus its serial, the current time, counter C1, doctor D1 and
    ''' IP/OP "OP". It also gets one detail line with item IT1 and OPC serial "OPC" plus its serial.
    ''' The default cancel value of a single space marks the bill as live.
    ''' </summary>
    Private Shared Sub Bill(ByVal slno As String, ByVal user As String, ByVal outlet As String, ByVal type As String, ByVal net As Decimal, Optional ByVal ptNo As Object = Nothing, Optional ByVal cancel As String = " ", Optional ByVal settled As String = "Y")
        Site.Add("PBILLMAST (BMC_SLNO, BM_NO, BMD_DATE, OU_CODE, PC_CNTRCODE, US_CODE, PT_NO, DO_CODE, BMC_CACR, BMC_IPOP, BMC_CANCEL, BMC_SETTLED, BMN_NETAMT)",
                 slno, "N" & slno, DateTime.Now, outlet, "C1", user, ptNo, "D1", type, "OP", cancel, settled, net)
        Site.Add("PBILLDETL (BMC_SLNO, IT_CODE, OPC_SLNO)", slno, "IT1", "OPC" & slno)
    End Sub

    ''' <summary>The dashboard's row for the bill type: its count and its total.</summary>
    Private Shared Function TypeRow(ByVal label As String, ByVal count As Integer, ByVal total As String) As String
        ' Builds a regex for one dashboard row: the label cell, a spacer, the count cell, a
        ' spacer, then the total cell. The total is escaped so that its dot matches only a literal
        ' dot.
        Return "&nbsp;" & label & "</td>\s*<td[^>]*></td>\s*<td[^>]*>" & count & "</td>\s*<td[^>]*></td>\s*<td[^>]*>" & Regex.Escape(total) & "</td>"
    End Function

    <Fact>
    Public Sub DashBoardCountsAndTotalsTheUsersLiveBillsOfTheDayAtTheOutlet()
        ' Only B411 is a live cash bill of user U41 at outlet O41. B412 is cancelled, B413 belongs
        ' to another user and B415 to another outlet, so Cash Bill expects a count of 1 and a
        ' total of 100.00.
        Bill("B411", "U41", "O41", "C", 100D)
        Bill("B412", "U41", "O41", "C", 50D, cancel:="Y")
        Bill("B413", "U42", "O41", "R", 30D)
        Bill("B415", "U41", "O42", "C", 70D)
        Bill("B414", "U41", "O41", "O", 20D)
        Bill("B416", "U41", "O41", Nothing, 60D)
        ' For OP credit bill B414, the assertion expects 19.00, which equals the net of 20 plus
        ' cess 1 and tax 2, minus 4.
        Site.Sql("UPDATE PBILLMAST SET BMN_CESSCH = 1, BMN_SALETAXCH = 2, BMN_MRETAMT = 4 WHERE BMC_SLNO = 'B414'")
        Dim answer = Site.SignedIn("U41", "H1", "O41", "C1").Page("PB-DashBoard", "Date", Today)
        Assert.Matches(TypeRow("Cash Bill", 1, "100.00"), answer)
        Assert.Matches(TypeRow("OP Credit", 1, "19.00"), answer)
        Assert.Matches(TypeRow("Credit Bill", 0, "0.00"), answer)
        ' The expected total of 2 covers B411 and B414. B416, which has no bill type, is not among
        ' them.
        Assert.Matches("'SummaryCount'>2</div>\s*<div class='SummaryNote'><b class='DocName'>Total Bills", answer)
    End Sub

    <Fact>
    Public Sub SearchListsTheOutletsBillsAndFiltersThem()
        Site.Add("SALUTATION (SA_CODE, SAC_ALIAS)", "S1", "Mrs.")
        Site.Add("PATIENT (PT_NO, SA_CODE, PTC_PTNAME, PTC_MOBILE)", "P431", "S1", "ANITA ROY", "9800011111")
        Site.Add("DOCTOR (DO_CODE, DOC_NAME)", "D1", "Dr Rao")
        ' B431 is the only bill with a patient. B432 is unsettled, and B433 is at outlet O44,
        ' which the signed-in outlet O43 must not see.
        Bill("B431", "U43", "O43", "C", 10.5D, "P431")
        Bill("B432", "U43", "O43", "R", 7D, settled:="N")
        Bill("B433", "U43", "O44", "C", 9D)
        Dim s = Site.SignedIn("U43", "H1", "O43", "C1")
        Dim all = s.Page("PB-Search", "Date", Today, "TDate", Today)
        Assert.Contains("NB431", all)
        Assert.Contains("Mrs. ANITA ROY</td>", all)
        Assert.Contains("<td> Cash Bill </td>", all)
        Assert.Contains("<td> OP </td>", all)
        Assert.Contains(">10.50</td>", all)
        Assert.Contains("Dr Rao", all)
        Assert.Contains("<div class='Consulted RowLegend'>Billed</div>", all)
        Assert.Contains("<div class='Cancelled RowLegend'>Not Settled</div>", all)
        Assert.DoesNotContain("NB433", all)
        ' A lower-case "anita" still matches because the search upper-cases both sides. B432,
        ' which has no patient name, drops out.
        Dim byName = s.Page("PB-Search", "Date", Today, "ptname", "anita")
        Assert.Contains("NB431", byName)
        Assert.DoesNotContain("NB432", byName)
        Dim byNumber = s.Page("PB-Search", "Date", Today, "billno", "NB432")
        Assert.Contains("NB432", byNumber)
        Assert.DoesNotContain("NB431", byNumber)
        ' An unknown patient number leaves the list empty, so the page shows the "No Bills !" row.
        Assert.Contains("No Bills !", s.Page("PB-Search", "Date", Today, "ptno", "p999"))
    End Sub

    <Fact>
    Public Sub SearchRefusesAFromDateAfterTheToDate()
        ' Assert.Equal checks that nothing but the message is written when the From date is after
        ' the To date.
        Assert.Equal("From Date Cannot be Greater than To Date", Site.SignedIn("U49", "H1", "O49", "C1").Page("PB-Search", "Date", "02/01/2026", "TDate", "01/01/2026"))
    End Sub

    <Fact>
    Public Sub SearchShowsViewAndRemoveOnlyByTheUsersMenuRights()
        Bill("B441", "U44", "O44", "C", 5D)
        ' These two menu rows give user U44 both rights under hospital code M44.
        Site.Add("USERMENU (MH_CODE, US_CODE, CMENU_MODULE, CMENU_UNIQUEID)", "M44", "U44", "PB", "ALLOW_VIEW_BILL")
        Site.Add("USERMENU (MH_CODE, US_CODE, CMENU_MODULE, CMENU_UNIQUEID)", "M44", "U44", "PB", "ALLOW_BILL_CANCEL")
        Dim allowed = Site.SignedIn("U44", "M44", "O44", "C1").Page("PB-Search", "Date", Today)
        Assert.Contains("id='btnView'", allowed)
        Assert.Contains("id='btnremove'", allowed)
        ' U40 has no menu rows but still sees U44's bill, because the search is limited to the
        ' outlet and not to the user. It gets no buttons.
        Dim plain = Site.SignedIn("U40", "M44", "O44", "C1").Page("PB-Search", "Date", Today)
        Assert.Contains("NB441", plain)
        Assert.DoesNotContain("btnView", plain)
        Assert.DoesNotContain("btnremove", plain)
    End Sub

    <Fact>
    Public Sub CancelBillCancelsItForTheSearchAndTheDashBoard()
        Bill("B451", "U45", "O45", "C", 12D)
        Dim s = Site.SignedIn("U45", "H1", "O45", "C1")
        ' The cancel call returns "1" for an existing serial and "0" for an unknown one. The
        ' stored remarks are trimmed, as the check against "U45:wrong patient" shows.
        Assert.Equal("1", s.Page("PB_CancelBill", "bmcslno", "B451", "remarks", " wrong patient ", "ptno", ""))
        Assert.Equal("0", s.Page("PB_CancelBill", "bmcslno", "B459", "remarks", "no such bill", "ptno", ""))
        Assert.Equal("U45:wrong patient", Site.Sql("SELECT BMC_CANCUSER || ':' || BMC_CANCREMARKS FROM PBILLMAST WHERE BMC_SLNO = 'B451'"))
        Assert.Contains("<div class='Cancelled RowLegend'>Cancelled</div>", s.Page("PB-Search", "Date", Today))
        ' Once cancelled, the bill drops out of the dashboard's live Cash Bill count.
        Assert.Matches(TypeRow("Cash Bill", 0, "0.00"), s.Page("PB-DashBoard", "Date", Today))
    End Sub

    <Fact>
    Public Sub NotificationCountsTodaysPendingRequisitionsOfTheHospitalAndPharmacy()
        Site.Add("PHARMACY (OU_CODE, PH_CODE, MH_CODE, PHC_NAME)", "O47", "PH47", "M47", "Pharmacy 47")
        For Each r In {"R471", "R472", "R473", "R474", "R475", "R476"}
            Site.Add("PATDRGREQMST (DRC_SLNO, DRC_MHCODE, PH_CODE, DRD_DATE)", r, "M47", "PH47", DateTime.Now)
        Next
        ' Of the six requisitions, four are excluded by these updates: R473 is cancelled, R474 is
        ' billed, R475 belongs to another pharmacy and R476 is from the day before. That leaves a
        ' count of 2.
        Site.Sql("UPDATE PATDRGREQMST SET DRC_CANCEL = 'Y' WHERE DRC_SLNO = 'R473'")
        Site.Sql("UPDATE PATDRGREQMST SET DRC_BILLED = 'Y' WHERE DRC_SLNO = 'R474'")
        Site.Sql("UPDATE PATDRGREQMST SET PH_CODE = 'PH48' WHERE DRC_SLNO = 'R475'")
        Site.Sql("UPDATE PATDRGREQMST SET DRD_DATE = DRD_DATE - interval '1 day' WHERE DRC_SLNO = 'R476'")
        Dim answer = Site.SignedIn("U47", "M47", "O47", "C1").Page("PH_Notification")
        Assert.Contains("data-count='2'", answer)
        Assert.Contains("<span class='NotifyBubbleLeft'>2</span> Pending Request", answer)
        ' Under another hospital code no requisition matches, and the notification answer is an
        ' empty string.
        Assert.Equal("", Site.SignedIn("U47", "M48", "O47", "C1").Page("PH_Notification"))
    End Sub

    <Fact>
    Public Sub CancelPendRequestCancelsTheRequisitionAndKeepsTheRemarks()
        Site.Add("PHARMACY (OU_CODE, PH_CODE, MH_CODE, PHC_NAME)", "O46", "PH46", "M46", "Pharmacy 46")
        Site.Add("PATDRGREQMST (DRC_SLNO, DRC_MHCODE, PH_CODE, PT_NO, DRD_DATE)", "R461", "M46", "PH46", "P461", DateTime.Now)
        Dim s = Site.SignedIn("U46", "M46", "O46", "C1")
        Assert.Contains("data-count='1'", s.Page("PH_Notification"))
        ' After cancelling, the flag is set, the remarks row keeps the user, patient and text, and
        ' the notification goes empty.
        Assert.Equal("1", s.Page("PB_CancelPendRequest", "drslno", "R461", "remarks", "not needed", "ptno", "P461"))
        Assert.Equal("Y", Site.Sql("SELECT DRC_CANCEL FROM PATDRGREQMST WHERE DRC_SLNO = 'R461'"))
        Assert.Equal("U46 P461 not needed", Site.Sql("SELECT US_CODE || ' ' || PT_NO || ' ' || RMC_REMARKS FROM PATDRGREQREMARKS WHERE DRC_SLNO = 'R461'"))
        Assert.Equal("", s.Page("PH_Notification"))
    End Sub
End Class
