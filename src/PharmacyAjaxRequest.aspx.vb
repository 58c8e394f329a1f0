Imports System.Data
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Partial Public Class PharmacyAjaxRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set to today's date at the start of each request; the time part is always midnight because
    ''' Date.Today is used.
    ''' </summary>
    Private sysdate As DateTime
    ''' <summary>
    ''' Filled on each request from the hospital record's HospitalDecimal setting, before any
    ''' request type is dispatched.
    ''' </summary>
    Private decimalCount As Decimal

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Checks the session, loads the hospital settings, then dispatches on the ReqType request
    ''' value. Each branch writes its own text (HTML fragments or plain results) straight to the
    ''' response. An unmatched ReqType writes nothing. Any exception is logged and the client
    ''' receives no error text.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        sysdate = Date.Today


        Dim objFun As New GenFunction

        ' Len of Nothing is 0, so a missing UserCode session entry also ends here, before any data
        ' access or dispatch.
        If Len(Session("UserCode")) <= 0 Then
            Response.Write("Session Expired.")
            Return
        End If

        Try

            Dim retDto As New HospitalDto
            Dim retBll As New HospitalBLL
            Dim crit As New Criteria

            ' ElementAtOrDefault(0) yields Nothing when the retrieve returns no rows. Reading
            ' HospitalDecimal on the next line then throws, the Catch block logs it, and no
            ' request type is handled.
            retDto = retBll.Retrieve(crit).ElementAtOrDefault(0)

            decimalCount = retDto.HospitalDecimal

            ' Request(...) looks the key up across the query string, form, cookies and server
            ' variables, so either GET or POST callers reach these branches.
            Select Case Request("ReqType")

                Case "PB_SetBLOutLet"
                    PB_SetBLBindOutlet(Request("MHCODE"), Request("UserOutlet"))
                Case "PB_GetPackageMedicine"
                    PB_GetPackage(Request("Word"))
                Case "PB_SetBLCounter"
                    PB_SetBLBindCounter(Request("MHCODE"))
                Case "PB_SetBLOPD"
                    PB_SetBLOPD(Request("oucode"))
                Case "PB_SetMHCode"
                    PB_SetMHCodeSession(Request("MH_Code"), Request("Out_Code"), Request("CounterCode"), Request("outletwise"), Request("outletname"))
                Case "PB_CancelBill"
                    ' The empty second argument is not what identifies the canceller;
                    ' PB_CancelBill takes the user from the session instead.
                    Response.Write(PB_CancelBill(Request("bmcslno"), "", Request("remarks"), Request("ptno")))
                Case "PB_CancelPendRequest"
                    Response.Write(PB_CancelPendRequest(Request("drslno"), Request("remarks"), Request("ptno")))
                Case "Billing_GetMedicineList"
                    Billing_GetMedicineList(Request("MhCode"), Request("OuCode"), Request("sId"), Request("isZroStock"), Request("schemeCode"), Request("paymentmode"), Request("categoryCode"), Request("OrgItCode"), Request("Ip"), Request("searchval"), Request("cmcode"))
                Case "GetMedicineList"
                    GetMedicineList(Request("MhCode"), Request("OuCode"), Request("sId"), Request("isZroStock"), Request("schemeCode"), Request("paymentmode"), Request("categoryCode"), Request("searchval"))
                Case "PB-DashBoard"
                    ' The third argument is passed as an empty string for every dashboard request.
                    PB_GetDashBoard(Request("Type"), Request("Date"), "")
                Case "PB-Search"
                    PB_GetSearch(Request("Date"), Request("billno"), Request("TDate"), Request("SDate"), Request("Type"), Request("Status"), Request("ptno"), Request("ptname"),
                                 Request("BillValue"), Request("phno"), Request("docname"))
                Case "PB_CommonMedicine"
                    PB_CommonMedicine(Request("Word"))
                Case "PB_Barcode"
                    PB_Barcode(Request("OuCode"), Request("sId"), Request("searchval"))

                Case "Billing_GetDiscAuthorityList"
                    Billing_GetDiscAuthorityList(Request("searchval"))

                Case "Billing_GetDiscCategoryList"
                    Billing_GetDiscCategoryList(Request("searchval"))

                Case "Billing_GetCreditAuthority"
                    Billing_GetCreditAuthority(Request("searchval"))
                Case "Billing_GetBatchListByStock"
                    Billing_GetBatchListByStock(Request("OuCode"), Request("itemCode"), Request("sId"), Request("saletype"), Request("searchval"))

                Case "Billing-GetCustomer"
                    Billing_GetCustomer(Request("Word"))

                Case "OutletList"
                    OutletList(Request("searchval"))

                Case "Param_GetRgbDetails"
                    GetRgbDetails(Request("searchval"))

                Case "PH-GetDiagnosisList"
                    PH_GetDiagnosisList(Request("DoCode"), Request("PtNo"), Request("Mode"), Request("ipop"), Request("EntryMode"), Request("searchval"))

                Case "PH-GetICDList"
                    PH_GetICDList(Request("DoCode"), Request("PtNo"), Request("Mode"), Request("ipop"), Request("EntryMode"), Request("searchval"))

                Case "Billing_GetMedicineListAlias"
                    Billing_GetMedicineListAlias(Request("searchval"))

                Case "Billing_GetMedicineCategory"
                    Billing_GetMedicineCategory(Request("searchval"))

                Case "Billing_GetItemByCategory"
                    Billing_GetItemByCategory(Request("MhCode"), Request("OuCode"), Request("categoryCode"), Request("searchval"))

                Case "Billing_GetTax"
                    Billing_GetTax(Request("searchval"), Request("CtrlID"))
                Case "Billing_GetGenericComb"
                    Billing_GetGenericComb(Request("Word"))
                Case "PH_Notification"
                    ' This is the only branch that reads no request values.
                    PendingNotification()


            End Select
        Catch ex As Exception
            objFun = New GenFunction
            ' The logged text carries the method name, the exception message and the raw URL, so a
            ' failing request can be replayed from the log.
            objFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Records MHCode as HoCode in the session, then writes an HTML option list whose first entry
    ''' is a placeholder with value 0. When UserOutlet is "Y", outlets are filtered by the session
    ''' user. Any other value, including a missing one, lists every outlet of MHCode. Two outlet
    ''' rows give three options.
    ''' </summary>
    Sub PB_SetBLBindOutlet(ByVal MHCode As String, ByVal UserOutlet As String)
        Session.Add("HoCode", MHCode)

        Dim pharmacyBll As New PharmacyBLL
        Dim dt1 As New DataTable
        Dim dt As New DataTable
        Dim Sq As New Text.StringBuilder

        If UserOutlet = "Y" Then
            dt1 = pharmacyBll.GetUserWiseOutlets(MHCode, Session("UserCode"))
        Else
            dt1 = pharmacyBll.GetOutlets(MHCode)
        End If

        Sq.AppendLine("<Option value=0>--Select--</Option>")
        If dt1.Rows.Count > 0 Then
            For Each dr As DataRow In dt1.Rows
                Sq.AppendLine("<Option value=" & dr("OU_CODE").ToString & ">" & dr("PHC_NAME").ToString & "</Option>")
            Next
        End If

        Response.Write(Sq)
    End Sub

    ''' <summary>
    ''' Follows the same pattern as the outlet list, but for counters of MHCode. An empty table
    ''' still yields the single placeholder option.
    ''' </summary>
    Sub PB_SetBLBindCounter(ByVal MHCode As String)
        Dim pharmacyBll As New PharmacyBLL
        Dim dt As New DataTable
        Dim Sq As New Text.StringBuilder
        dt = pharmacyBll.GetCounter(MHCode)


        Sq.AppendLine("<Option value=0>--Select--</Option>")

        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                Sq.AppendLine("<Option value=" & dr("PC_CNTRCODE").ToString & ">" & dr("PCC_DESC").ToString & "</Option>")
            Next

        End If
        Response.Write(Sq)

    End Sub

    ''' <summary>
    ''' Writes a single table-row fragment built from the first OPD row only. When no rows come
    ''' back, an empty string is written.
    ''' </summary>
    Sub PB_SetBLOPD(ByVal oucode As String)

        Dim pharmacyBll As New PharmacyBLL
        Dim dt As New DataTable
        Dim Sq As New Text.StringBuilder
        dt = pharmacyBll.GetOPD(oucode)

        If dt.Rows.Count > 0 Then

            Sq.AppendLine(" <tr>")
            ' A PHC_OPDCODE of "N" leaves out the OPD label cells, but the hidden outletwise cell
            ' is still emitted.
            If dt.Rows(0)("PHC_OPDCODE").ToString <> "N" Then
                Sq.AppendLine("<td width='20%'>OPD</td>")
                Sq.AppendLine("<td>")
                Sq.AppendLine(" <span id='DoctorContentPlaceHolder_lblopd' >" + dt.Rows(0)("OPDC_DESC").ToString + "</span>")
                Sq.AppendLine("  <input id='OPDcode' type='hidden'  value=" + dt.Rows(0)("PHC_OPDCODE").ToString + " />")
                Sq.AppendLine("</td>")
            End If
            Sq.AppendLine("<td>")
            Sq.AppendLine("  <input id='outletwise'  type='hidden' runat='server'  value='' />")
            Sq.AppendLine("</td>")
            Sq.AppendLine(" </tr>")

        End If

        Response.Write(Sq.ToString)
    End Sub

    ''' <summary>
    ''' Saves the chosen hospital, outlet, counter and flags in the session for later requests. The
    ''' outlet is stored under both PHOUTLET and OUTLETP. Session.Add overwrites an existing key, so
    ''' repeated calls replace the earlier choice. MHCode is echoed back HTML-encoded.
    ''' </summary>
    Private Sub PB_SetMHCodeSession(ByVal MHCode As String, ByVal OutCode As String, ByVal CNRCode As String, ByVal outletwise As String, ByVal outlet As String)
        Session.Add("HoCode", MHCode)
        Session.Add("PHCode", OutCode)
        Session.Add("PHCounter", CNRCode)
        Session.Add("PHoutletwise", outletwise)
        Session.Add("PHOUTLET", outlet)
        Session.Add("OUTLETP", outlet)

        Response.Write(HttpUtility.HtmlEncode(MHCode))

    End Sub

    ''' <summary>
    ''' Returns the business layer's result text unchanged. A missing remarks or ptno value makes
    ''' Trim throw, and Page_Load then logs the exception and writes nothing.
    ''' </summary>
    Private Function PB_CancelBill(ByVal bmcslno As String, ByVal usercode As String, ByVal remarks As String, ByVal ptno As String) As String

        Dim pharmacyBll As New PharmacyBLL
        Return pharmacyBll.PB_BillCancel(bmcslno, Session("UserCode").ToString, remarks.Trim, ptno.Trim, "")

    End Function

    ''' <summary>
    ''' Cancels the requisition first and then records the remarks. The cancel result is returned
    ''' whatever the remarks step does.
    ''' </summary>
    Private Function PB_CancelPendRequest(ByVal drslno As String, ByVal remarks As String, ByVal ptno As String) As String

        Dim pharmacyBll As New PharmacyBLL
        Dim drCncl As String
        ' The remarks are trimmed and have apostrophes removed for the cancel call, so " don't "
        ' becomes "dont".
        drCncl = pharmacyBll.PB_PendRequisitionCancel(drslno.Trim, "", remarks.Trim.Replace("'", ""))
        ' The remarks are passed here as received, untrimmed and with apostrophes kept, for the
        ' same example " don't ".
        pharmacyBll.PB_InsertRemarks(drslno.Trim, Session("UserCode").ToString, remarks, ptno)


        Return (drCncl)

    End Function


End Class
