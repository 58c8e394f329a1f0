Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.Web.UI
Imports System.Text
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Globalization

Partial Public Class PharmacyAjaxRequest
    Inherits System.Web.UI.Page

#Region "Order Entry"
    ''' <summary>
    ''' Writes an HTML list of common medicines that match sWord for the current session user; each
    ''' entry calls InsertCommonMedicine with its description and code. When nothing matches, an
    ''' empty string is written.
    ''' </summary>
    Private Sub PB_CommonMedicine(ByVal sWord As String)
        Dim objPharBLL As New PharmacyBLL
        Dim dtResult As New DataTable
        Dim Fset As New StringBuilder

        Try
            Dim strWord As String

            ' The data-layer term is upper-cased and has its single quotes doubled, so "o'neil"
            ' becomes "O''NEIL". Highlighting still uses the original sWord, and HighlightText
            ' ignores case, so "o'neil" is still marked in the stored description.
            strWord = sWord.ToUpper.Replace("'", "''")
            dtResult = objPharBLL.PB_CommonMedicine(strWord, Session("UserCode"))
            If dtResult.Rows.Count > 0 Then
                Fset.AppendLine("<Ul>")
            End If

            For Each row As DataRow In dtResult.Rows
                ' A single quote in the description is backslash-escaped so that it stays inside
                ' the quoted first argument of InsertCommonMedicine.
                Fset.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertCommonMedicine('" & row("coc_desc").ToString().Replace("'", "\'") & "','" & row("co_code") & "');"">" & HighlightText(row("coc_desc").ToString(), sWord) & "</a></li>")
            Next

            If dtResult.Rows.Count > 0 Then
                Fset.AppendLine("</Ul>")
            End If
            ' Nothing is written until the list is complete, so a failure inside the loop leaves
            ' the response empty rather than partial.
            Response.Write(Fset.ToString())
        Catch ex As Exception

            ' The error is logged with the method name and raw request URL and is not rethrown.
            Dim Gen As New GenFunction
            Gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                     , ex, "", "")

        End Try
    End Sub
#End Region

#Region "Generate Barcode"
    ''' <summary>
    ''' Looks up barcode rows for the unit, the search value and today's date. Unlike the other
    ''' lists, an empty result still produces a list, holding a single "No Data Found" entry.
    ''' </summary>
    Private Sub PB_Barcode(ByVal OuCode As String, ByVal sId As String, Optional ByVal SearchVal As String = "")
        Dim dtCurDT As Date = Date.Today
        Dim objPharBLL As New PharmacyBLL
        Dim DtBarcode As New DataTable
        Dim Fset As New StringBuilder

        Try

            ' The invariant culture and the fixed "dd/MM/yyyy" pattern give two-digit day and
            ' month fields separated by slashes, whatever the server culture is.
            DtBarcode = objPharBLL.PB_Barcode(OuCode, SearchVal, dtCurDT.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            If DtBarcode.Rows.Count > 0 Then
                Fset.AppendLine("<Ul>")
                For Each row As DataRow In DtBarcode.Rows
                    ' InsertBarcode takes 26 positional arguments, so adding, removing or
                    ' reordering one here must be matched in the client function. sId is the 25th
                    ' argument, just before Cessperc. Only the barcode text is highlighted.
                    Fset.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertBarcode('" & row("PDN_BARCODE") & "','" & row("ITC_BATCHNO") & "'," & "'" & row("IT_CODE") & "','" & JsStringArg(row("ITC_DESC").ToString()) & "','" & row("UNC_ALIAS") & "','" & row("ITD_EXPDATE") & "','" & row("ITN_MRP") & "'," & "'" & row("Strip") & "','" & row("docdt") & "','" & row("Sucode") & "','" & row("mrptype") & "','" & row("Pack") & "','" & row("txcode") & "'," & "'" & row("Salesperc") & "','" & row("docno") & "','" & row("doctype") & "','" & row("itcslno") & "','" & row("Rate") & "'," & "'" & row("purtype") & "','" & row("Originalmrp") & "','" & row("Breakable") & "','" & row("BreakQty") & "'," & "'" & row("Stockable") & "','" & row("BatchReqrd") & "','" & JsStringArg(sId) & "','" & row("Cessperc") & "');"">" & HighlightText(row("PDN_BARCODE").ToString(), SearchVal) & "</a></li>")
                Next
                Fset.AppendLine("</Ul>")
            Else
                Fset.AppendLine("<Ul>")
                ' This entry has no onclick, so clicking it inserts nothing.
                Fset.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                Fset.AppendLine("</Ul>")
            End If
            Response.Write(Fset.ToString())


        Catch ex As Exception

            Dim Gen As New GenFunction
            Gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                     , ex, "", "")

        End Try

    End Sub

#End Region

#Region "Get PacakgeCode2"
    ''' <summary>
    ''' Lists package medicines whose description contains the word, optionally narrowed to the
    ''' package code in the PacCode request item.
    ''' </summary>
    Private Sub PB_GetPackage(ByVal sWord As String)
        Dim objPharBLL As New PharmacyBLL
        Dim dtResult As New DataTable
        Dim Fset As New StringBuilder

        Try
            Dim strQuery As String
            If Request.Item("PacCode") <> "" Then
                ' The word is upper-cased and wrapped in % for a contains match, and single quotes
                ' are doubled in both values. With PacCode set, only rows for that one code can
                ' come back.
                strQuery = " COMMONMEDICINEMAST.COC_DESC like '%" & sWord.ToUpper().Replace("'", "''") & "%' AND CO_CODE='" & Request.Item("PacCode").Trim().Replace("'", "''") & "'"
            Else
                strQuery = " COMMONMEDICINEMAST.COC_DESC like '%" & sWord.ToUpper().Replace("'", "''") & "%'"
            End If
            dtResult = objPharBLL.GetPackageMedicine(strQuery)

            If dtResult.Rows.Count > 0 Then
                Fset.AppendLine("<Ul>")
            End If


            ' When ctrlId is supplied, it is passed as the second argument, so InsertPackage
            ' receives three values. Otherwise it receives two (item, code), and the client
            ' function has to handle both shapes.
            If Request.Item("ctrlId") <> "" Then
                For Each row As DataRow In dtResult.Rows
                    Fset.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertPackage('" & row("Item").ToString().Replace("'", "\'") & "','" & JsStringArg(Request.Item("ctrlId")) & "','" & row("CO_CODE") & "');"">" & HighlightText(row("Item").ToString(), sWord) & "</a></li>")
                Next
            Else
                For Each row As DataRow In dtResult.Rows
                    Fset.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertPackage('" & row("Item").ToString().Replace("'", "\'") & "','" & row("CO_CODE") & "');"">" & HighlightText(row("Item").ToString(), sWord) & "</a></li>")
                Next
            End If

            If dtResult.Rows.Count > 0 Then
                Fset.AppendLine("</Ul>")
            End If
            Response.Write(Fset.ToString())
        Catch ex As Exception

            Dim Gen As New GenFunction
            Gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                     , ex, "", "")

        End Try
    End Sub
#End Region

#Region "Billing - Get Customer"

    ''' <summary>
    ''' Lists customers whose name contains the word, optionally narrowed to the customer code in
    ''' the CustCode request item. It follows the same pattern as PB_GetPackage.
    ''' </summary>
    Private Sub Billing_GetCustomer(ByVal sWord As String)
        Dim objpharBLL As New PharmacyBLL
        Dim dtData As New DataTable
        Dim FSet As New StringBuilder

        Try
            Dim strQuery As String
            If Request.Item("CustCode") <> "" Then
                strQuery = " CUC_NAME like '%" & sWord.ToUpper().Replace("'", "''") & "%' AND CU_CODE='" & Request.Item("CustCode").Trim().Replace("'", "''") & "'"
            Else
                strQuery = " CUC_NAME like '%" & sWord.ToUpper().Replace("'", "''") & "%'"
            End If

            dtData = objpharBLL.GetDatatableForCustomer(strQuery)

            If dtData.Rows.Count > 0 Then
                FSet.AppendLine("<Ul>")
            End If
            ' With ctrlId, InsertCustomer gets name, ctrlId, code and GSTIN. Without it, the call
            ' has three arguments, and the code moves to second position.
            If Request.Item("ctrlId") <> "" Then

                For Each row As DataRow In dtData.Rows
                    FSet.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertCustomer('" & row("CUC_NAME").ToString().Replace("'", "\'") & "','" & JsStringArg(Request.Item("ctrlId")) & "','" & row("CU_CODE") & "','" & row("CUC_GSTIN") & "');"">" & HighlightText(row("CUC_NAME").ToString(), sWord) & "</a></li>")
                Next
            Else
                For Each row As DataRow In dtData.Rows
                    FSet.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertCustomer('" & row("CUC_NAME").ToString().Replace("'", "\'") & "','" & row("CU_CODE") & "','" & row("CUC_GSTIN") & "');"">" & HighlightText(row("CUC_NAME").ToString(), sWord) & "</a></li>")
                Next
            End If
            If dtData.Rows.Count > 0 Then
                FSet.AppendLine("</Ul>")
            End If
            Response.Write(FSet.ToString())

        Catch ex As Exception

            Dim Gen As New GenFunction
            Gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                    , ex, "", "")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Wraps each case-insensitive match of word in a red span, keeping the stored casing. Only the
    ''' matched text is HTML-encoded. Regex.Escape makes characters such as "." or "(" match
    ''' literally. For example, text "Paracetamol" with word "CET" gives "Para&lt;span
    ''' style='color:red'&gt;cet&lt;/span&gt;amol". An empty word matches at every position, so an
    ''' empty span is inserted between characters.
    ''' </summary>
    Private Shared Function HighlightText(ByVal text As String, ByVal word As String) As String
        Return Regex.Replace(text, Regex.Escape(word), New MatchEvaluator(Function(m As Match) "<span style='color:red'>" & HttpUtility.HtmlEncode(m.Value) & "</span>"), RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' This applies the same two-step encoding as ScriptArgument, for string input: JavaScript
    ''' escaping first, then attribute encoding, because the attribute is decoded before the script
    ''' runs.
    ''' </summary>
    Private Shared Function JsStringArg(ByVal value As String) As String
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(value))
    End Function

End Class
