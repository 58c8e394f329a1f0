Imports System.Text
Imports System.Web
Imports System.Web.Services
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Partial Class PharmacyAjaxRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the pharmacy bill search panel as one HTML fragment and writes it to the response.
    ''' The fragment has a list of the outlet's bills that match the filters, followed by a summary
    ''' card for the signed-in user's counter on the day SDate. The Type and Status arguments are
    ''' not read here, and the doctor-code and item-code filters come from the request rather than
    ''' from parameters. On any exception the fragment is dropped and the error is logged.
    ''' </summary>
    Private Sub PB_GetSearch(ByVal FromDate As String, ByVal billno As String, ByVal ToDate As String, ByVal SDate As String, Optional ByVal Type As String = "I", Optional ByVal Status As String = "All", Optional ByVal ptno As String = "", Optional ByVal ptname As String = "", Optional ByVal billvalue As String = "", Optional ByVal phno As String = "", Optional ByVal docname As String = "")
        Dim GnFun As New GenFunction
        Dim hicom As New Cylaza.Mediware.CAS.Domain.PharmacyBLL()
        Dim dttold As DateTime, dttnew As DateTime, dtt As DateTime


        Dim tdate As DateTime = DateTime.Today

        ' These flags become "yes" when the user's menu grants the right. They decide whether each
        ' row gets a View or Remove button, and they default to "" (no button).
        Dim allowbillcancel As String = ""
        Dim allowbillview As String = ""
        Dim sb As New StringBuilder
        Dim reqcondt As String = ""
        Dim id As Integer = 0
        Dim wcondt As String = ""
        Dim objSettings As New SettingsBLL
        Dim objHos As New HospitalSettingsDto
        Try

            'Get User menu Info
            Dim objMenuBll As New MenuBLL
            Dim dttMenu As New DataTable
            Dim sbMenu As New StringBuilder
            Dim strmenu As String = ""

            ' Fetches the user's menu entries for module "PB" using the session's hospital code,
            ' user code and name. A right counts as granted if any returned row carries its unique
            ' ID, so duplicate rows are harmless.
            dttMenu = objMenuBll.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "PB", "S", "")
            If dttMenu.Rows.Count > 0 Then
                For i = 0 To dttMenu.Rows.Count - 1
                    If dttMenu.Rows(i)("CMENU_UNIQUEID").ToString = "ALLOW_BILL_CANCEL" Then
                        allowbillcancel = "yes"
                    End If
                    If dttMenu.Rows(i)("CMENU_UNIQUEID").ToString = "ALLOW_VIEW_BILL" Then
                        allowbillview = "yes"
                    End If

                Next
            End If

            Dim dtBills As New DataTable
            ' Dates are parsed as dd/MM/yyyy. A blank or unparsable FromDate falls back to today.
            ' A blank or unparsable ToDate falls back to the resolved FromDate. SDate, which
            ' drives only the summary card, falls back to today.
            If FromDate = "" Then
                dttold = DateTime.Today
            ElseIf GnFun.ConvertToDate(FromDate, dttold, "dd/MM/yyyy") = False Then
                dttold = DateTime.Today
            End If
            If ToDate = "" Then
                dttnew = dttold
            ElseIf GnFun.ConvertToDate(ToDate, dttnew, "dd/MM/yyyy") = False Then
                dttnew = dttold
            End If
            If SDate = "" Then
                dtt = DateTime.Today
            ElseIf GnFun.ConvertToDate(SDate, dtt, "dd/MM/yyyy") = False Then
                dtt = DateTime.Today
            End If

            ''---------------- validate date--------------------------
            If dttold > dttnew Then
                ' This is reached only when ToDate parses to a day before FromDate. The message is
                ' written on its own and Return skips the table and summary, so the caller gets
                ' just this text.
                Response.Write("From Date Cannot be Greater than To Date")
                Return
            End If


            ''----------Refine patient no----------
            If IsNothing(ptno) = False Then
                If ptno.Trim().Length > 0 Then
                    Dim obj As New PatientBLL
                    ' The patient number is normalised before the PT_NO filter below is built.
                    ' Because the filter uses the converted value, a typed number matches the
                    ' stored form only as this conversion defines it.
                    ptno = obj.PatientNumberConvert(ptno.Trim())
                End If

            End If
            ' Every condition piece starts with " and" so that PB_DashBoard can append it to its
            ' own WHERE clause. The range covers whole days: from 00:00:00 on the first day to
            ' 23:59:59 on the last. With no ToDate, both ends use the FromDate day.
            If ToDate = "" Then
                wcondt = wcondt & " and  pbillmast.bmd_date BETWEEN TO_DATE ('" & dttold.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')  And TO_DATE ('" & dttold.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            Else
                wcondt = wcondt & " and  pbillmast.bmd_date BETWEEN TO_DATE ('" & dttold.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')  And TO_DATE ('" & dttnew.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            End If

            If IsNothing(billno) = False Then
                ' A bill number of "0" is treated the same as a blank one, so no bill-number
                ' filter is added. Otherwise the match is exact, with single quotes removed from
                ' the value.
                If billno.Trim().Length > 0 And billno <> "0" Then
                    wcondt = wcondt & " and PBILLMAST.BM_NO ='" & billno.Replace("'", "") & "'  "

                End If
            End If
            If IsNothing(ptno) = False Then
                If ptno.Trim().Length > 0 And ptno <> "" Then
                    wcondt = wcondt & " and PBILLMAST.PT_NO ='" & ptno.Replace("'", "") & "'  "

                End If
            End If
            If IsNothing(ptname) = False Then
                If ptname.Trim().Length > 0 And ptname <> "" Then
                    ' Underscores become spaces and both sides are upper-cased, so the match
                    ' ignores case. For example, "anita_roy" becomes LIKE '%ANITA ROY%' and
                    ' matches "ANITA ROY".
                    ptname = ptname.Replace("_", " ")
                    wcondt = wcondt & " and upper(PTC_PTNAME) LIKE '%" & ptname.ToUpper().Replace("'", "") & "%' "

                End If
            End If
            If IsNothing(phno) = False Then
                If phno.Trim().Length > 0 And phno <> "" Then
                    ' This is a substring match on the mobile number. The value is trimmed but not
                    ' upper-cased, which makes no difference for digits.
                    wcondt = wcondt & " and upper(PATIENT.PTC_MOBILE) LIKE '%" & phno.Trim().Replace("'", "") & "%' "

                End If
            End If

            If billvalue <> Nothing Then
                If billvalue.Trim().Length > 0 Then
                    If billvalue <> "" Then
                        ' "ALL" in any case means no bill-type filter. Any other value must equal
                        ' BMC_CACR exactly, for example "C" for cash bills.
                        If billvalue.ToUpper() = "ALL" Then

                        Else
                            wcondt = wcondt & " and PBILLMAST.BMC_CACR ='" & billvalue.Replace("'", "") & "'  "

                        End If
                    End If
                End If
            End If
            ' A non-blank docode from the request filters on the exact doctor code and makes the
            ' docname argument be ignored. docname is used only when docode is missing or blank.
            If IsNothing(Request("docode")) = False Then
                Dim docode As String = Request("docode")
                If docode.Trim().Length > 0 Then
                    wcondt = wcondt & " and PBILLMAST.do_code ='" & docode.ToUpper().Replace("'", "") & "'  "

                Else
                    If IsNothing(docname) = False Then
                        If docname.Trim().Length > 0 And docname <> "" Then
                            docname = docname.Replace("_", " ")

                            wcondt = wcondt & " and upper(doctor.doc_name) LIKE '%" & docname.ToUpper().Replace("'", "") & "%' "

                        End If
                    End If
                End If

            Else
                If IsNothing(docname) = False Then
                    If docname.Trim().Length > 0 And docname <> "" Then
                        docname = docname.Replace("_", " ")

                        ' This name match works like the patient-name one: underscores become
                        ' spaces, and the comparison is upper-case and substring-based.
                        wcondt = wcondt & " and upper(doctor.doc_name) LIKE '%" & docname.ToUpper().Replace("'", "") & "%' "

                    End If
                End If
            End If

            'ItCode
            If IsNothing(Request("itcode")) = False Then
                Dim itcode As String = Request("itcode")
                If itcode.Trim().Length > 0 Then
                    ' Keeps only the bills that have at least one detail line with the requested
                    ' item code. DISTINCT in the subquery stops a bill with several matching lines
                    ' from counting more than once.
                    wcondt = wcondt & "  AND  pbillmast.bmc_slno IN (SELECT DISTINCT BMC_SLNO FROM PBILLDETL WHERE PBILLDETL.IT_CODE='" & itcode.ToUpper().Replace("'", "") & "')  "
                End If
            End If

            ' The outlet restriction from the session is always appended last. Every search is
            ' therefore limited to the signed-in outlet, whatever other filters are given.
            wcondt = wcondt & " and PBILLMAST.OU_CODE='" & Session("PHCode") & "' "
            dtBills = hicom.PB_DashBoard(wcondt)

            objHos = objSettings.GetHospitalSettings()
            ' The heading reads "Todays Bills" even when the filter covers a range of several
            ' days.
            sb.AppendLine("<div id='DivDashBoardIP' style='height:441px;' class='LGShadow' >")
            sb.AppendLine("   <h1>Todays Bills</h1>")
            sb.AppendLine("   	<div id='DivInPatListPending' style='padding-top: 1%;' >")

            ' The header has 20 th cells, counting the spacer columns. The no-bills row below
            ' spans the same 20 columns.
            sb.AppendLine("    <table width='100%' border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblOpWaiting'>")
            sb.AppendLine("    <thead>")
            sb.AppendLine("      <tr>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th align='center'>Sl#</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>Bill Date</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>Bill#</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>Bill Type </th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>Patient ID</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>Patient Name</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>IP/OP </th>")
            sb.AppendLine("        <th style='text-align: right;padding-right:2%;'>Net Amount</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>Doctor</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("      </tr>")
            sb.AppendLine("     </thead>")

            id = 0
            sb.AppendLine("<tbody>")
            ' Each listed bill costs two extra calls, one for its detail lines and one for its
            ' refund amount. Rows are numbered from 1 in the order PB_DashBoard returns them.
            For Each dRow As DataRow In dtBills.Rows
                Dim dtB As DataTable
                dtB = hicom.PB_BilledDetails(dRow("BMC_SLNO"), False, False, "")
                ' The OPC serial is taken from the first detail row, with "BLANK" standing in for
                ' DBNull. If a bill has no detail rows, Rows(0) throws, and the catch block logs
                ' the error without writing anything.
                Dim opcslno As String = IIf(IsDBNull(dtB.Rows(0)("opc_slno")), "BLANK", dtB.Rows(0)("opc_slno").ToString())
                ' "hh" together with "tt" gives a 12-hour clock with an AM/PM marker.
                Dim billdate As String = Convert.ToDateTime(dRow("BMD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt")
                Dim strrefund As String = hicom.GetRefundAmount(dRow("BMC_SLNO"))
                id = id + 1
                sb.AppendLine("<tr>")

                sb.AppendLine("<td style='width:5px'></td>")
                sb.AppendLine("<td>" & id & "</td>")
                sb.AppendLine("<td style='width:5px'></td>")
                ' Hidden inputs carry per-row values in HTML-encoded data- attributes for the
                ' page's client script: cancel status, serial numbers, collection date and refund
                ' amount.
                sb.AppendLine("<td>" & billdate & " <input id='cancel' type='hidden'  data-cancel='" & HttpUtility.HtmlEncode(Convert.ToString(dRow("BMC_CANCEL"))) & "' class ='noclass' />   </td>")
                sb.AppendLine("<td style='width:5px'></td>")
                sb.AppendLine("<td>" & HttpUtility.HtmlEncode(Convert.ToString(dRow("BM_NO"))) & " <input id='slno' type='hidden'  data-slno='" & HttpUtility.HtmlEncode(Convert.ToString(dRow("BMC_SLNO"))) & "' class ='noclass' />   <input id='opcslno' type='hidden'  data-opcslno='" & HttpUtility.HtmlEncode(opcslno) & "' class ='noclass' /></td>")
                sb.AppendLine("<td style='width:5px'></td>")
                ' Maps the one-letter bill type to a label. A null or unlisted code writes no cell
                ' at all for this column.
                If Not IsDBNull(dRow("BMC_CACR")) Then
                    Select Case dRow("BMC_CACR").ToString()
                        Case "O"
                            sb.AppendLine("<td> OP Credit </td>")
                        Case "C"
                            sb.AppendLine("<td> Cash Bill </td>")
                        Case "R"
                            sb.AppendLine("<td> Credit Bill </td>")
                        Case "M"
                            sb.AppendLine("<td> Complimentary </td>")
                        Case "I"
                            sb.AppendLine("<td> Inpatient Credit </td>")
                    End Select
                End If
                sb.AppendLine("<td style='width:5px'></td>")
                sb.AppendLine("<td>" & HttpUtility.HtmlEncode(Convert.ToString(dRow("PT_NO"))) & " <input id='colldate' type='hidden'  data-colldate='" & HttpUtility.HtmlEncode(Convert.ToString(dRow("BMD_COLLDATE"))) & "' class ='noclass' />   </td>")
                sb.AppendLine("<td style='width:5px'></td>")
                sb.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='PInfoTd' valign='middle'>")

                ' With no stored photo the row shows a placeholder image. Otherwise the encoded
                ' file name is joined to the hospital's WebImagePath under /PatientPhoto/.
                If IsDBNull(dRow("PATIENTPHOTO")) Then
                    sb.AppendLine("<img src='../img/nophoto.png' style='width:20px;' id='imgPatient' class='PLink' data-ptno='" & HttpUtility.HtmlEncode(Convert.ToString(dRow("PT_NO"))) & "'  data-docode='" & HttpUtility.HtmlEncode(Convert.ToString(dRow("DO_CODE"))) & "'  />")
                Else

                    sb.AppendLine("<img src='" & objHos.WebImagePath & "/PatientPhoto/" & HttpUtility.HtmlEncode(Convert.ToString(dRow("PATIENTPHOTO"))) & "' style='width:20px;vertical-align: bottom;' id='imgPatient' class='PLink' data-ptno='" & HttpUtility.HtmlEncode(Convert.ToString(dRow("PT_NO"))) & "' data-docode='" & HttpUtility.HtmlEncode(Convert.ToString(dRow("DO_CODE"))) & "'/>")
                End If


                ' Dots are stripped from the salutation alias and a single ". " is added after it.
                ' For example, "Mrs." and "ANITA ROY" give "Mrs. ANITA ROY".
                sb.AppendLine(HttpUtility.HtmlEncode(dRow("SAC_ALIAS").ToString().Replace(".", "")) & ". " & HttpUtility.HtmlEncode(Convert.ToString(dRow("HOC_PTNAME"))) & "</td>")
                sb.AppendLine("<td style='width:5px'></td>")

                If Not IsDBNull(dRow("BMC_IPOP")) Then
                    ' Both the space-padded one-letter form ("O ", "I ") and the two-letter form
                    ' ("OP", "IP") map to the same label. Any other value writes no cell.
                    Select Case dRow("BMC_IPOP").ToString()

                        Case "O "
                            sb.AppendLine("<td> OP </td>")
                        Case "OP"
                            sb.AppendLine("<td> OP </td>")
                        Case "I "
                            sb.AppendLine("<td> IP </td>")
                        Case "IP"
                            sb.AppendLine("<td> IP </td>")
                    End Select
                End If
                ' The amount shown is the net amount plus cess and sales tax on both the cash and
                ' credit sides, formatted to decimalCount digits. For example, a net of 10.5 with
                ' zero taxes gives "10.50" when decimalCount is 2.
                sb.AppendLine("<td style='text-align: right;padding-right:2%;'>" & FormatNumber((Convert.ToDecimal(dRow("BMN_NETAMT")) + Convert.ToDecimal(dRow("BMN_CESSCH")) + Convert.ToDecimal(dRow("BMN_SALETAXCH")) + Convert.ToDecimal(dRow("BMN_CESSCR")) + Convert.ToDecimal(dRow("BMN_SALETAXCR"))), decimalCount) & "</td>")
                sb.AppendLine("<td style='width:5px'></td>")
                sb.AppendLine("<td>" & HttpUtility.HtmlEncode(Convert.ToString(dRow("DOC_NAME"))) & " <input id='refundamt' type='hidden'  data-refundamt='" & HttpUtility.HtmlEncode(strrefund) & "' class ='noclass' />   </td>")
                ' "Cancelled" and "Bill Not Settled" both get the Cancelled legend style, the
                ' second labelled "Not Settled". Any other status shows as Billed.
                If dRow("BMC_CANCEL") = "Cancelled" Then
                    sb.AppendLine("<td><div class='Cancelled RowLegend'>Cancelled</div></td>")
                ElseIf dRow("BMC_CANCEL") = "Bill Not Settled" Then
                    sb.AppendLine("<td><div class='Cancelled RowLegend'>Not Settled</div></td>")
                Else
                    sb.AppendLine("<td><div class='Consulted RowLegend'>Billed</div></td>")

                End If
                ' Without the right, an empty cell is still written, so every row keeps the same
                ' number of columns as the header.
                If allowbillview = "yes" Then
                    sb.AppendLine("<td  class ='btnclass'>  <img id='btnView' src='../img/ViewRecord.png' CssClass ='btnclass'  alt='' title='View' /></td>")
                Else
                    sb.AppendLine("<td  class ='btnclass'>  </td>")
                End If
                If allowbillcancel = "yes" Then
                    sb.AppendLine("<td  class ='btnclass'>  <img id='btnremove' src='../Img/Clear.png' CssClass ='btnclass'  alt='' title='Remove' /></td>")
                Else
                    sb.AppendLine("<td  class ='btnclass'>  </td>")
                End If

                sb.AppendLine("</tr>")
            Next
            ' id counts the rows written. When it is zero, one placeholder row is written instead
            ' of an empty tbody.
            If id = 0 Then
                sb.AppendLine("<tr>")
                sb.AppendLine("<td colspan='20' style='text-align:center'>No Bills !</td>")
                sb.AppendLine("</tr>")
            End If
            sb.AppendLine("</tbody></table>")

            sb.AppendLine("    </div>")
            sb.AppendLine("    </div>")
            '---------------------------------------------------------------------------------------------------------------------
            ' End of listing.Start Code for summary Detais 
            '-----------------------------------------------------------------------------------------------------------------------

            wcondt = ""
            ' The summary ignores all the search filters above. It counts only bills from the
            ' session's counter, user and outlet on the SDate day, compared as a dd/mm/yyyy
            ' string.
            wcondt = wcondt & " and PBILLMAST.PC_CNTRCODE ='" & Session("PHCounter") & "'  and  PBILLMAST.US_CODE ='" & Session("UserCode") & "' and  to_char(pbillmast.bmd_date,'dd/mm/yyyy') ='" & dtt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            wcondt = wcondt & " and PBILLMAST.OU_CODE='" & Session("PHCode") & "' "
            dtBills = hicom.PB_DashBoard(wcondt)
            Dim billsum As Integer = 0
            Dim billcount As Integer = 0
            Dim refundamt As String = ""
            Dim dtReq As New DataTable
            ' Pending requests are limited to the session hospital code, or to "" when that is
            ' missing, and to the SDate day. TRUNC drops the time part so that the whole day
            ' matches.
            reqcondt = reqcondt & "PATDRGREQMST.DRC_MHCODE  ='" & IIf(Session("HoCode") <> Nothing, Session("HoCode"), "") & "'"
            reqcondt = reqcondt & " and TRUNC (PATDRGREQMST.DRD_DATE) = TO_DATE ('" & dtt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy')  "
            dtReq = hicom.GetPendingRequest(reqcondt, "all")
            sb.AppendLine("         <div id='DivRightSummary' class='LGShadow'  style='height: 464px;'>                  ")
            sb.AppendLine(" 	<h1 style='margin-top: 0px;'>Summary Information</h1>             ")
            sb.AppendLine("      <!-- Summary Values and Notes -->                               ")

            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            ' A live bill is one whose BMC_CANCEL is a single space. This first card counts every
            ' live bill of the day. The cards after it split the same rows by BMC_CACR.
            billsum = dtBills.Select("[BMC_CANCEL]=' '").Count()
            billcount = billcount + billsum
            sb.AppendLine("     	<div class='SummaryCount'>" & billsum & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Today's Bills</div>          ")
            sb.AppendLine("     </div>")

            billsum = dtBills.Select("[BMC_CACR]='O' And [BMC_CANCEL]=' '").Count()
            billcount = billcount + billsum
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & billsum & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>OP Bills</div>        ")
            sb.AppendLine("     </div>")

            billsum = dtBills.Select("[BMC_CACR]='I' And [BMC_CANCEL]=' '").Count()
            billcount = billcount + billsum
            sb.AppendLine("      <div class='SummaryMain'>                                       ")
            sb.AppendLine("     	<div class='SummaryCount'>" & billsum & "</div> ")
            sb.AppendLine("         <div class='SummaryNote'>IP Bills</div>        ")
            sb.AppendLine("     </div>  ")

            billsum = dtBills.Select("[BMC_CACR]='R' And [BMC_CANCEL]=' '").Count()
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & billsum & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Credit Bills</div>              ")
            sb.AppendLine("     </div>")
            billsum = dtBills.Select("[BMC_CACR]='C' And [BMC_CANCEL]=' '").Count()
            billcount = billcount + billsum
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & billsum & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Cash Bills</div>           ")
            sb.AppendLine("     </div> ")

            '-------------------------pending request------------------------

            billsum = dtReq.Rows.Count
            ' The pending-request card shows the number of rows returned by GetPendingRequest, not
            ' a count of bills.
            billcount = billcount + billsum
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & billsum & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Pending Request</div>           ")
            sb.AppendLine("     </div> ")

            billsum = dtBills.Select("[BMC_CACR]='M' And [BMC_CANCEL]=' '").Count()
            billcount = billcount + billsum
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & billsum & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Complimentary Bills</div>  ")
            sb.AppendLine("     </div>")


            sb.AppendLine(" </div> ")



            ' The whole fragment is sent in one write at the end, so a failure while it is being
            ' built leaves the response without any partial table.
            Response.Write(sb.ToString())
        Catch ex As Exception
            Dim objGen As New GenFunction
            ' The log entry records the method name, the exception message and the raw request
            ' URL.
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
