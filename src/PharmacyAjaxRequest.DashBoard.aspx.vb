' Builds the pharmacy billing dashboard as an HTML fragment and writes it straight to the page
' response. PB_GetDashBoard turns optional dd/MM/yyyy date strings into a single day or an
' inclusive range. It then builds an Oracle WHERE fragment from session values (user, outlet and,
' for ranges, counter) and hands it to PharmacyBLL.PB_DashBoard. The returned bill rows are summed
' and counted per bill type into a table, then recounted with DataTable.Select for a summary panel
' with a grand total. Session must already hold UserCode and PHCode, plus PHCounter for ranges.
' Any exception is logged, and nothing from this method is written.
Imports System.Data.SqlClient

Imports System.Text
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports CylazaFx40.Mediware.CAS.Core
Imports System.Data.OracleClient


Partial Public Class PharmacyAjaxRequest
    Inherits System.Web.UI.Page

#Region " Dash Board BL "
    ''' <summary>
    ''' FromDate picks the day to report. A non-empty ToDate turns the query into an inclusive range
    ''' from FromDate to ToDate and also restricts it to the session's counter.
    ''' </summary>
    Private Sub PB_GetDashBoard(ByVal Type As String, ByVal FromDate As String, Optional ByVal ToDate As String = "")
        Dim objGen As GenFunction
        Dim objPBLL As New PharmacyBLL
        Dim sb As New StringBuilder
        Dim Crit As String
        Dim opwaitcount As Integer = 0
        Dim Billed As Integer = 0
        Dim OPTotal As Integer = 0
        Dim Ipwaitcount As Integer = 0
        Dim Billingcount As Integer = 0
        Dim BilledCount As Integer = 0
        Dim BillingTotal As Integer = 0
        Dim Criteria As String = ""
        Dim Criteria1 As String = ""
        Dim OPTodayCount As Integer = 0
        Dim CSHTodayCount As Integer = 0
        Dim CRDTTodayCount As Integer = 0
        Dim COMPLMTTodayCount As Integer = 0
        Dim INPTDSHTodayCount As Integer = 0
        Dim OPAmt As Double = 0
        Dim CSHAmt As Double = 0
        Dim CRDTAmt As Double = 0
        Dim COMPLMTAmt As Double = 0
        Dim INPTDSHAmt As Double = 0
        Dim SearchDate As Date
        Dim SearchDate1 As Date
        Dim inpatientcount As Int32 = 0
        Dim cashpatientcount As Int32 = 0
        Dim OPBillCount As Int32
        Dim IPBillCount As Int32
        Dim BillTypeCount As Int32
        Dim TotalBillCount As Int32 = 0
        objGen = New GenFunction

        Try
            Dim dt As New DataTable

            ' An empty FromDate falls back to today. So does one ConvertToDate rejects: its return
            ' value decides whether the parsed SearchDate is kept or replaced by today.
            If (FromDate = "") Then
                SearchDate = DateTime.Today
            Else
                If (objGen.ConvertToDate(FromDate, SearchDate, "dd/MM/yyyy")) Then
                Else
                    SearchDate = DateTime.Today
                End If
            End If

            ' Without a ToDate the range collapses to the single FromDate day, so the later
            ' pending-request query covers one day. An unparsable ToDate falls back to SearchDate,
            ' not to today.
            If (ToDate = "") Then
                SearchDate1 = SearchDate
            Else
                If (objGen.ConvertToDate(ToDate, SearchDate1, "dd/MM/yyyy")) Then
                Else
                    SearchDate1 = SearchDate
                End If
            End If

            ' Crit collects extra conditions, each starting with " and", so the fragment reads as
            ' a continuation of a condition rather than a full WHERE clause.
            Crit = ""
            If (ToDate = "") Then
                ' Single-day mode matches the logged-in user's bills whose date, formatted as
                ' dd/mm/yyyy, equals the search day, so the time of day is ignored and no counter
                ' filter applies. Single quotes in session values are doubled so the value stays
                ' inside its SQL string literal.
                Crit = Crit & " and  PBILLMAST.US_CODE ='" & Replace(CStr(Session("UserCode")), "'", "''") & "' and  to_char(pbillmast.bmd_date,'dd/mm/yyyy') ='" & SearchDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Else
                ' Range mode adds the counter from Session("PHCounter") and compares
                ' TRUNC(bmd_date) between both days inclusive. Dates are formatted with the
                ' invariant culture, so the text always fits the dd/MM/yyyy mask passed to TO_DATE
                ' whatever the server culture.
                Crit = Crit & " and PBILLMAST.PC_CNTRCODE ='" & Replace(CStr(Session("PHCounter")), "'", "''") & "'  and PBILLMAST.US_CODE ='" & Replace(CStr(Session("UserCode")), "'", "''") & "' and TRUNC (pbillmast.bmd_date) BETWEEN TO_DATE ('" & SearchDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & " 'dd/MM/yyyy')  And TO_DATE ('" & SearchDate1.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & " 'dd/MM/yyyy')  "
            End If

            ' Both modes are limited to the outlet in Session("PHCode").
            Crit = Crit & " and PBILLMAST.OU_CODE='" & Replace(CStr(Session("PHCode")), "'", "''") & "' "
            ' Each returned row is one bill. The loop below reads BMC_CACR, BMC_CANCEL and the
            ' amount columns from it.
            dt = objPBLL.PB_DashBoard(Crit)
            OPAmt = 0
            CSHAmt = 0
            CRDTAmt = 0
            COMPLMTAmt = 0
            INPTDSHAmt = 0

            sb.AppendLine("<div id='DivDashBoardBL'>")

            sb.AppendLine("   <h1>Todays Bills Summary</h1>")
            sb.AppendLine("   	<div id='DivBilledDetails' style='Height:100%;' >")

            sb.AppendLine("    <table width='70%' border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblOpWaiting'>")
            sb.AppendLine("    <thead>")
            sb.AppendLine("      <tr style='background-color :#870C0C;'>")
            sb.AppendLine("        <th>&nbsp;&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>Bill Type</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th  style='text-align:right;padding-right:3%;'> Count</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th style='text-align:right;padding-right:3%;'>Total </th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>&nbsp;</th>")
            sb.AppendLine("      </tr>")
            sb.AppendLine("     </thead>")
            sb.AppendLine("     <tbody >")


            OPTodayCount = 0
            CSHTodayCount = 0
            CRDTTodayCount = 0
            COMPLMTTodayCount = 0
            INPTDSHTodayCount = 0
            Dim ds As New DataTable


            Dim row As DataRow
            Dim strBMC_CACR As String

            ' A row is used only when BMC_CANCEL is exactly a single space. The code letter picks
            ' the bucket: O is OP Credit, C Cash, R Credit, M Complimentary and I Inpatient
            ' Credit, and any other code is ignored.
            For Each row In dt.Rows
                If (Not IsDBNull(row("BMC_CACR"))) And (row("BMC_CANCEL") = " ") Then
                    strBMC_CACR = row("BMC_CACR").ToString
                    If strBMC_CACR = "O" Then
                        ' Bill value is the net amount plus the four cess and sales-tax columns,
                        ' minus the return amount. For example, net 100, BMN_CESSCH 2,
                        ' BMN_SALETAXCH 5, both credit columns 0 and return 10 adds 97. A DBNull
                        ' in any of these columns makes the conversion throw, which ends the whole
                        ' method in the Catch.
                        OPAmt += ((row("BMN_NETAMT")) + (Convert.ToDecimal(row("BMN_CESSCH"))) + (Convert.ToDecimal(row("BMN_SALETAXCH"))) + (Convert.ToDecimal(row("BMN_CESSCR"))) + (Convert.ToDecimal(row("BMN_SALETAXCR"))) - (row("BMN_MRETAMT")))
                    ElseIf strBMC_CACR = "C" Then
                        CSHAmt += ((row("BMN_NETAMT")) + (Convert.ToDecimal(row("BMN_CESSCH"))) + (Convert.ToDecimal(row("BMN_SALETAXCH"))) + (Convert.ToDecimal(row("BMN_CESSCR"))) + (Convert.ToDecimal(row("BMN_SALETAXCR"))) - (row("BMN_MRETAMT")))
                    ElseIf strBMC_CACR = "R" Then
                        CRDTAmt += ((row("BMN_NETAMT")) + (Convert.ToDecimal(row("BMN_CESSCH"))) + (Convert.ToDecimal(row("BMN_SALETAXCH"))) + (Convert.ToDecimal(row("BMN_CESSCR"))) + (Convert.ToDecimal(row("BMN_SALETAXCR"))) - (row("BMN_MRETAMT")))
                    ElseIf strBMC_CACR = "M" Then
                        ' Complimentary bills add only net minus return, leaving out the cess and
                        ' tax columns, so the same example row would add 90.
                        COMPLMTAmt += (row("BMN_NETAMT") - row("BMN_MRETAMT"))
                    ElseIf strBMC_CACR = "I" Then
                        INPTDSHAmt += ((row("BMN_NETAMT")) + (Convert.ToDecimal(row("BMN_CESSCH"))) + (Convert.ToDecimal(row("BMN_SALETAXCH"))) + (Convert.ToDecimal(row("BMN_CESSCR"))) + (Convert.ToDecimal(row("BMN_SALETAXCR"))) - (row("BMN_MRETAMT")))
                    End If
                End If
                ' Counting runs separately from summing and does not repeat the DBNull test. A
                ' null BMC_CACR becomes an empty string through ToString, matches none of the
                ' codes and is not counted.
                If (row("BMC_CACR").ToString = "O") And (row("BMC_CANCEL") = " ") Then
                    OPTodayCount = OPTodayCount + 1
                ElseIf (row("BMC_CACR").ToString = "C") And (row("BMC_CANCEL") = " ") Then
                    CSHTodayCount = CSHTodayCount + 1
                ElseIf (row("BMC_CACR").ToString = "R") And (row("BMC_CANCEL") = " ") Then
                    CRDTTodayCount = CRDTTodayCount + 1
                ElseIf (row("BMC_CACR").ToString = "M") And (row("BMC_CANCEL") = " ") Then
                    COMPLMTTodayCount = COMPLMTTodayCount + 1
                ElseIf (row("BMC_CACR").ToString = "I") And (row("BMC_CANCEL") = " ") Then
                    INPTDSHTodayCount = INPTDSHTodayCount + 1
                End If
            Next

            ' All five type rows are always emitted, showing 0 and 0.00 when no bills matched.
            ' Amounts use ToString("0.00"), so they are rounded to two decimals with the current
            ' culture's decimal separator.
            sb.AppendLine("<tr>")
            sb.AppendLine("<td style='width:2%'></td>")
            sb.AppendLine("<td align ='left'  style='width:30%'>&nbsp;OP Credit</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td align ='right' style='width:20%;padding-right:3%;'>" & OPTodayCount & "</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td align ='right' style='padding-right:3%;'>" & OPAmt.ToString("0.00") & "</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("</tr>")


            sb.AppendLine("<tr>")
            sb.AppendLine("<td style='width:2%'></td>")
            sb.AppendLine("<td align ='left'  style='width:30%'>&nbsp;Cash Bill</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td align ='right' style='width:20%;padding-right:3%;'>" & CSHTodayCount & "</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td align ='right' style='padding-right:3%;'>" & CSHAmt.ToString("0.00") & "</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("</tr>")


            sb.AppendLine("<tr>")
            sb.AppendLine("<td style='width:2%'></td>")
            sb.AppendLine("<td align ='left'  style='width:30%'>&nbsp;Credit Bill</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td align ='right' style='width:20%;padding-right:3%;'>" & CRDTTodayCount & "</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td align ='right' style='padding-right:3%;'>" & CRDTAmt.ToString("0.00") & "</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("</tr>")

            sb.AppendLine("<tr>")
            sb.AppendLine("<td style='width:2%'></td>")
            sb.AppendLine("<td align ='left'  style='width:30%'>&nbsp;Complimentary Bill</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td align ='right' style='width:20%;padding-right:3%;'>" & COMPLMTTodayCount & "</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td align ='right' style='padding-right:3%;'>" & COMPLMTAmt.ToString("0.00") & "</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("</tr>")

            sb.AppendLine("<tr>")
            sb.AppendLine("<td style='width:2%'></td>")
            sb.AppendLine("<td align ='left'  style='width:30%'>&nbsp;Inpatient Credit</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td align ='right' style='width:20%;padding-right:3%;'>" & INPTDSHTodayCount & "</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td align ='right' style='padding-right:3%;'>" & INPTDSHAmt.ToString("0.00") & "</td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("<td style='width:5px'></td>")
            sb.AppendLine("</tr>")
            sb.AppendLine("        </tbody></table>")

            sb.AppendLine(" </div> ")
            sb.AppendLine(" </div> ")

            ' TotalBillCount is rebuilt from zero out of the per-type Select counts below, not
            ' from the loop counters.
            TotalBillCount = 0
            Criteria1 = ""
            ds = New DataTable


            ' The pending-request query has its own filter: the head-office code from session, or
            ' an empty string when it is not set, plus the same inclusive day range. It uses none
            ' of the user, counter or outlet conditions applied to the bills.
            Criteria = Criteria & "PATDRGREQMST.DRC_MHCODE  ='" & Replace(CStr(IIf(Session("HoCode") <> Nothing, Session("HoCode"), "")), "'", "''") & "'"
            Criteria = Criteria & " and TRUNC (PATDRGREQMST.DRD_DATE) BETWEEN TO_DATE ('" & SearchDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & " 'dd/MM/yyyy')  And TO_DATE ('" & SearchDate1.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & " 'dd/MM/yyyy')  "
            ds = objPBLL.GetPendingRequest(Criteria, "all")
            ' Second panel: one SummaryMain block per bill type with its count, followed by a
            ' block with the grand total.
            sb.AppendLine("         <div id='DivRightSummary' class='LGShadow'  style='height: 464px;'>                  ")
            sb.AppendLine(" 	<h1 style='margin-top: 0px;'>Summary Information</h1>             ")
            sb.AppendLine("      <!-- Summary Values and Notes -->                               ")
            sb.AppendLine("     <div class='SummaryMain'>                                        ")


            ' DataTable.Select applies the same type and cancel filter as the loop, so each
            ' summary count equals the matching count in the table above. OP and IP keep their own
            ' variables, while the other three types share BillTypeCount.
            OPBillCount = dt.Select("[BMC_CACR]='O' And [BMC_CANCEL]=' '").Count
            ' The total covers only the five known codes with a blank cancel flag. For example, 3
            ' OP, 1 IP, 2 Credit, 4 Cash and 0 Complimentary give 10.
            TotalBillCount = TotalBillCount + OPBillCount
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & OPBillCount & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>OP Bills</div>        ")
            sb.AppendLine("     </div>")

            IPBillCount = dt.Select("[BMC_CACR]='I' And [BMC_CANCEL]=' '").Count
            TotalBillCount = TotalBillCount + IPBillCount
            sb.AppendLine("      <div class='SummaryMain'>                                       ")
            sb.AppendLine("     	<div class='SummaryCount'>" & IPBillCount & "</div> ")
            sb.AppendLine("         <div class='SummaryNote'>IP Bills</div>        ")
            sb.AppendLine("     </div>  ")

            BillTypeCount = dt.Select("[BMC_CACR]='R' And [BMC_CANCEL]=' '").Count
            TotalBillCount = TotalBillCount + BillTypeCount
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & BillTypeCount & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Credit Bills</div>              ")
            sb.AppendLine("     </div>")

            ' BillTypeCount is reused for each type, so every count must be appended before the
            ' next Select overwrites it.
            BillTypeCount = dt.Select("[BMC_CACR]='C' And [BMC_CANCEL]=' '").Count
            TotalBillCount = TotalBillCount + BillTypeCount
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & BillTypeCount & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Cash Bills</div>           ")
            sb.AppendLine("     </div> ")

            BillTypeCount = dt.Select("[BMC_CACR]='M' And [BMC_CANCEL]=' '").Count
            TotalBillCount = TotalBillCount + BillTypeCount
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & BillTypeCount & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Complimentary Bills</div>  ")
            sb.AppendLine("     </div>")


            ' Grand total block, shown in bold through the DocName class so it stands apart from
            ' the per-type counts.
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & TotalBillCount & "</div>")
            sb.AppendLine("         <div class='SummaryNote'><b class='DocName'>Total Bills</b></div>  ")
            sb.AppendLine("     </div>")

            sb.AppendLine(" </div> ")
            ' The fragment is written in a single call only after every part is built, so an
            ' exception anywhere above leaves no partial HTML from this method in the response.
            Response.Write(sb.ToString)
        Catch ex As Exception
            objGen = New GenFunction
            ' The error is logged with the method name, message and raw request URL and is not
            ' rethrown, so the caller gets no HTML from this method and no error raised from here.
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region

End Class
