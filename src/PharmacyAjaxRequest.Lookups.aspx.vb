' Lookup handlers that answer search requests by writing an HTML unordered list straight to the
' response. Each item is an anchor whose onclick passes row values to a client-side Insert
' function. Each handler creates a business-layer object and fetches a DataTable filtered by the
' search text. It emits one item per row, or a single red "not found" item, and writes the list in
' one Response.Write. JsArg encodes every value placed inside the onclick script. HighlightMatch
' HTML-encodes the visible label and wraps case-insensitive matches of the search text in red
' spans.
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Data
Imports System.Reflection
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Partial Public Class PharmacyAjaxRequest
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' SearchVal both filters the query and drives the highlighting of each label. An empty
    ''' SearchVal still reaches HighlightMatch, which then inserts empty red spans between
    ''' characters; the visible text is unchanged.
    ''' </summary>
    Private Sub Billing_GetDiscAuthorityList(Optional ByVal SearchVal As String = "")
        Dim _BillBll As New BillingBLL
        Dim _DT As New DataTable
        Dim _HTML As New StringBuilder
        Try
            _DT = _BillBll.GetDiscAuthorityList(SearchVal)
            ' An empty result still produces a well-formed list holding one red, non-clickable
            ' item, so the client always receives a list to display.
            If _DT.Rows.Count > 0 Then
                _HTML.AppendLine("<Ul>")
                For Each dr As DataRow In _DT.Rows
                    ' The value shown (DAC_DESC) is passed first and the code (DA_CODE) second;
                    ' InsertDiscountAuthorityList relies on this positional order.
                    _HTML.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDiscountAuthorityList('" & JsArg(dr("DAC_DESC")) & "','" & JsArg(dr("DA_CODE")) & "');"">" & HighlightMatch(dr("DAC_DESC").ToString(), SearchVal) & "</a></li>")
                Next
                _HTML.AppendLine("</Ul>")
            Else
                _HTML.AppendLine("<Ul>")
                _HTML.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                _HTML.AppendLine("</Ul>")
            End If
            ' The whole list is built before it is written, so an exception while reading a row
            ' means nothing at all is sent, not a half-finished list.
            Response.Write(_HTML.ToString)
        Catch ex As Exception
            ' On failure, the method name, exception message and raw request URL are logged and
            ' the response body stays empty.
            Dim objUtils As New GenFunction
            objUtils.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    Private Sub Billing_GetDiscCategoryList(Optional ByVal SearchVal As String = "")
        Dim _BillBll As New BillingBLL
        Dim _DT As New DataTable
        Dim _HTML As New StringBuilder
        Try
            _DT = _BillBll.GetDiscCategoryList(SearchVal, "")
            If _DT.Rows.Count > 0 Then
                _HTML.AppendLine("<Ul>")
                For Each dr As DataRow In _DT.Rows
                    _HTML.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDiscountCategoryList('" & JsArg(dr("DCC_DESC")) & "','" & JsArg(dr("DC_CODE")) & "');"">" & HighlightMatch(dr("DCC_DESC").ToString(), SearchVal) & "</a></li>")
                Next
                _HTML.AppendLine("</Ul>")
            Else
                _HTML.AppendLine("<Ul>")
                _HTML.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                _HTML.AppendLine("</Ul>")
            End If
            Response.Write(_HTML.ToString)
        Catch ex As Exception
            Dim objUtils As New GenFunction
            objUtils.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the neighbouring handlers, this one checks SearchVal for Nothing before using it.
    ''' </summary>
    Private Sub Billing_GetCreditAuthority(Optional ByVal SearchVal As String = "")
        Dim _PharBll As New PharmacyBLL
        Dim _DT As New DataTable
        Dim _HTML As New StringBuilder
        Try
            ' HighlightMatch passes SearchVal to Regex.Escape, which throws on Nothing, so the
            ' value is normalized before both the query and the highlighting. In VB, an empty
            ' string also compares equal to Nothing here.
            If SearchVal = Nothing Then
                SearchVal = ""
            End If
            _DT = _PharBll.GetCreditAuthority(SearchVal, "")
            If _DT.Rows.Count > 0 Then
                _HTML.AppendLine("<Ul>")
                For Each dr As DataRow In _DT.Rows
                    _HTML.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertAuthority('" & JsArg(dr("CAC_DESC")) & "','" & JsArg(dr("CA_CODE")) & "');"">" & HighlightMatch(dr("CAC_DESC").ToString(), SearchVal) & "</a></li>")
                Next
                _HTML.AppendLine("</Ul>")
            Else
                _HTML.AppendLine("<Ul>")
                _HTML.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                _HTML.AppendLine("</Ul>")
            End If
            Response.Write(_HTML.ToString)
        Catch ex As Exception
            Dim objUtils As New GenFunction
            objUtils.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    Private Sub OutletList(Optional ByVal SearchVal As String = "")
        Dim _PharBll As New PharmacyBLL
        Dim _DT As New DataTable
        Dim _HTML As New StringBuilder
        Try
            _DT = _PharBll.GetOutletsByName(SearchVal)
            If _DT.Rows.Count > 0 Then
                _HTML.AppendLine("<Ul>")
                For Each dr As DataRow In _DT.Rows
                    _HTML.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertOutlet('" & JsArg(dr("PHC_NAME")) & "','" & JsArg(dr("OU_CODE")) & "');"">" & HighlightMatch(dr("PHC_NAME").ToString(), SearchVal) & "</a></li>")
                Next
                _HTML.AppendLine("</Ul>")
            Else
                _HTML.AppendLine("<Ul>")
                _HTML.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                _HTML.AppendLine("</Ul>")
            End If
            Response.Write(_HTML.ToString)
        Catch ex As Exception
            Dim objUtils As New GenFunction
            objUtils.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    Private Sub GetRgbDetails(Optional ByVal SearchVal As String = "")
        Dim _PharBll As New PharmacyBLL
        Dim _DT As New DataTable
        Dim _HTML As New StringBuilder
        Try
            _DT = _PharBll.GetRgbDetails(SearchVal)
            If _DT.Rows.Count > 0 Then
                _HTML.AppendLine("<Ul>")
                For Each dr As DataRow In _DT.Rows
                    ' Argument order differs from the other lists: code first, then description,
                    ' then value, matching InsertRgbDetails.
                    _HTML.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertRgbDetails('" & JsArg(dr("RG_CODE")) & "','" & JsArg(dr("RGC_DESC")) & "','" & JsArg(dr("RGC_VALUE")) & "');"">" & HighlightMatch(dr("RGC_DESC").ToString(), SearchVal) & "</a></li>")
                Next
                _HTML.AppendLine("</Ul>")
            Else
                _HTML.AppendLine("<Ul>")
                _HTML.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                _HTML.AppendLine("</Ul>")
            End If
            Response.Write(_HTML.ToString)
        Catch ex As Exception
            Dim objUtils As New GenFunction
            objUtils.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Only oucode, code and SearchVal reach the batch query. sId is not used for lookup; it is
    ''' echoed back to the client as the twentieth InsertBatch argument.
    ''' </summary>
    Private Sub Billing_GetBatchListByStock(ByVal oucode As String, ByVal code As String, ByVal sId As String, ByVal saletype As String, Optional ByVal SearchVal As String = "")
        Dim _PharBll As New PharmacyBLL
        Dim _DT As New DataTable
        Dim _HTML As New StringBuilder
        Try
            _DT = _PharBll.GetMedicineByBatch(oucode, code, SearchVal, "", "", "", "", "", "")
            If _DT.Rows.Count > 0 Then
                _HTML.AppendLine("<Ul>")
                For Each dr As DataRow In _DT.Rows
                    ' InsertBatch takes 21 positional arguments, so adding or reordering columns
                    ' here must be mirrored on the client. ITN_PRATE is sent twice, as the 8th and
                    ' 19th arguments. Dates and numbers go through CStr in JsArg, so their text
                    ' follows the server's current culture.
                    _HTML.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertBatch('" & JsArg(dr("ITC_BATCHNO")) & "','" & JsArg(dr("ITC_SLNO")) & "','" & JsArg(dr("ITC_DOCNO")) & "','" & JsArg(dr("ITC_DOCTYPE")) & "','" & JsArg(dr("ITN_MRP")) & "','" & JsArg(dr("qty")) & "','" & JsArg(dr("ITD_EXPDATE")) & "','" & JsArg(dr("ITN_PRATE")) & "','" & JsArg(dr("ITD_DOCDT")) & "','" & JsArg(dr("ITN_STRIP")) & "','" & JsArg(dr("SU_CODE")) & "','" & JsArg(dr("ITN_PACK")) & "','" & JsArg(dr("TX_CODE")) & "','" & JsArg(dr("ITC_PURTYPE")) & "','" & JsArg(dr("ITC_MRPTYPE")) & "','" & JsArg(dr("ITN_ORIGINALMRP")) & "','" & JsArg(dr("pdn_barcode")) & "','" & JsArg(dr("TXN_SALPER")) & "','" & JsArg(dr("ITN_PRATE")) & "','" & JsArg(sId) & "','" & JsArg(dr("IT_CODE")) & "');"">" & HighlightMatch(dr("ITC_BATCHNO").ToString(), SearchVal) & "</a></li>")
                Next
                _HTML.AppendLine("</Ul>")
            Else
                _HTML.AppendLine("<Ul>")
                ' The batch lookup uses its own "Batch Not Found" label instead of the generic
                ' one.
                _HTML.AppendLine("<li><a><span style='color:red'>Batch Not Found</span></a></li>")
                _HTML.AppendLine("</Ul>")
            End If
            Response.Write(_HTML.ToString)
        Catch ex As Exception
            Dim objUtils As New GenFunction
            objUtils.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    Private Shared Function JsArg(ByVal value As Object) As String
        ' Nothing and DBNull both become an empty string, so null columns reach the client as ''.
        Dim text As String = If(value Is Nothing OrElse value Is DBNull.Value, "", CStr(value))
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(text))
    End Function
    ''' <summary>
    ''' The output is the label with every case-insensitive occurrence of searchVal wrapped in a red
    ''' span, all text HTML-encoded. For example, text "Paracetamol" with search "par" yields
    ''' "&lt;span style='color:red'&gt;Par&lt;/span&gt;acetamol". The original casing of the match
    ''' is kept.
    ''' </summary>
    Private Shared Function HighlightMatch(ByVal text As String, ByVal searchVal As String) As String
        Dim sb As New StringBuilder
        Dim pos As Integer = 0
        ' Regex.Escape makes characters such as '.' or '(' in the user's input match literally.
        ' Matches come back in left-to-right order without overlap, so pos only moves forward.
        For Each m As Match In Regex.Matches(text, Regex.Escape(searchVal), RegexOptions.IgnoreCase)
            ' Appends the unmatched stretch between the end of the previous match and the start of
            ' this one.
            sb.Append(HttpUtility.HtmlEncode(text.Substring(pos, m.Index - pos)))
            sb.Append("<span style='color:red'>").Append(HttpUtility.HtmlEncode(m.Value)).Append("</span>")
            pos = m.Index + m.Length
        Next
        ' Appends whatever follows the last match. With no matches, pos is still 0 and the whole
        ' text is returned, encoded.
        sb.Append(HttpUtility.HtmlEncode(text.Substring(pos)))
        Return sb.ToString()
    End Function
End Class
