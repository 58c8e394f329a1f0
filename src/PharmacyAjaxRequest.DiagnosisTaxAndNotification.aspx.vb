' Serves AJAX lookups for the pharmacy page by reading rows from PharmacyBLL, turning them into an
' HTML fragment and writing it straight to Response. Each list item calls a client-side function
' (InsertDiagnosis, InsertICD, InsertTax or InsertGenericComb) with row values passed through
' JsArg. Visible link text goes through HighlightWords, which HTML-encodes it and wraps any
' search-word matches in red spans. PendingNotification instead builds a notification card from a
' date-bounded query that uses Session values. If something fails, a routine logs through
' GenFunction and returns before its Response.Write.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.Web
Imports System.Globalization
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core

Partial Public Class PharmacyAjaxRequest
    Inherits System.Web.UI.Page

#Region "Functions"
    ''' <summary>
    ''' Lists diagnoses whose rows come from GetItems with the filter as search text and "50" in the
    ''' argument that PH_GetICDList fills with its limit.
    ''' </summary>
    Private Sub PH_GetDiagnosisList(ByVal DoCode As String, ByVal PtNo As String, ByVal sMode As String, ByVal OPIP As String, Optional ByVal EntryMode As String = "", Optional ByVal filter As String = "")
        Dim objGenFun As New GenFunction
        Dim objPhBLL As New Cylaza.Mediware.CAS.Domain.PharmacyBLL
        Dim objDataTable As New DataTable
        Dim objstrBuilder As New StringBuilder
        Dim strname As String = ""


        Try

            objDataTable = objPhBLL.GetItems(DoCode, PtNo, sMode, OPIP, EntryMode, filter, "50")
            ' The Ul wrapper is emitted only when there are rows, so an empty result writes an
            ' empty string.
            If objDataTable.Rows.Count > 0 Then
                objstrBuilder.AppendLine("<Ul>")
            End If
            For Each objRow As DataRow In objDataTable.Rows
                Dim strSplit() As String = filter.Split(Chr(32))
                ' Splitting on single spaces turns "acute fever" into {"acute", "fever"}; runs of
                ' spaces give empty entries, which HighlightWords skips.
                Dim arrWords() As String = filter.Split(Chr(32))

                strname = HighlightWords(objRow("ICC_DESC").ToString, arrWords)

                ' Apostrophes are removed from the description before JsArg escapes it for the
                ' JavaScript call and then for the HTML attribute; strname is already encoded by
                ' HighlightWords.
                objstrBuilder.AppendLine("<li><a href=""javascript:InsertDiagnosis('" & JsArg(objRow("IC_CODE").ToString.Trim) & "','" + JsArg(objRow("ICC_DESC").ToString.Trim.Replace("'", "")) + "','" & JsArg(objRow("ICC_VERSION").ToString.Trim) & "','" & JsArg(sMode) & "','" & JsArg(objRow("IT_CODE").ToString.Trim) & "');"">" & strname & "</a></li>")
            Next

            If objDataTable.Rows.Count > 0 Then
                objstrBuilder.AppendLine("</Ul>")
            End If
            Response.Write(objstrBuilder.ToString)

        Catch ex As Exception
            ' On any error the error is only logged, so the caller gets an empty response.
            objGenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Exit Sub
        Finally
            ' Finally disposes the table on the Exit Sub path as well.
            objDataTable.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' The incoming filter argument is used as the row limit for GetItems, not as search text.
    ''' </summary>
    Private Sub PH_GetICDList(ByVal DoCode As String, ByVal PtNo As String, ByVal sMode As String, ByVal OPIP As String, Optional ByVal EntryMode As String = "", Optional ByVal filter As String = "")
        Dim objGenFun As New GenFunction
        Dim objPhBLL As New Cylaza.Mediware.CAS.Domain.PharmacyBLL
        Dim objDataTable As New DataTable
        Dim objstrBuilder As New StringBuilder
        Dim strname As String = ""
        Dim strlimit As String

        Try
            strlimit = filter
            ' Clearing filter means GetItems gets no search text and arrWords becomes {""}, so
            ' HighlightWords only encodes the text.
            filter = ""
            objDataTable = objPhBLL.GetItems(DoCode, PtNo, sMode, OPIP, EntryMode, filter, strlimit)
            If objDataTable.Rows.Count > 0 Then
                objstrBuilder.AppendLine("<Ul>")
            End If
            For Each objRow As DataRow In objDataTable.Rows
                Dim arrWords() As String = filter.Split(Chr(32))
                ' PadRight aligns codes to 12 characters before the description, so "A09" gets
                ' nine trailing spaces plus one separator; longer codes are not cut.
                strname = HighlightWords(objRow("IC_CODE").ToString.PadRight(12, Chr(32)) + " " + objRow("ICC_DESC").ToString, arrWords)


                objstrBuilder.AppendLine("<li><a href=""javascript:InsertICD('" & JsArg(objRow("IC_CODE").ToString.Trim) & "','" + JsArg(objRow("ICC_DESC").ToString.Trim.Replace("'", "")) + "','" & JsArg(objRow("ICC_VERSION").ToString.Trim) & "','" & JsArg(sMode) & "','" & JsArg(objRow("IT_CODE").ToString.Trim) & "');"">" & strname & "</a></li>")
            Next

            If objDataTable.Rows.Count > 0 Then
                objstrBuilder.AppendLine("</Ul>")
            End If
            Response.Write(objstrBuilder.ToString)

        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Exit Sub
        Finally
            objDataTable.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' CtrlID is echoed back to InsertTax so the client knows which control the chosen tax belongs
    ''' to.
    ''' </summary>
    Private Sub Billing_GetTax(Optional ByVal filter As String = "", Optional ByVal CtrlID As String = "")
        Dim objGenFun As New GenFunction
        Dim objbll As New Cylaza.Mediware.CAS.Domain.PharmacyBLL
        Dim objtbl As New DataTable
        Dim objstrbuilder As New StringBuilder
        Dim strname As String = ""
        Dim split() As String
        Try
            objtbl = objbll.GetTax(filter)

            If objtbl.Rows.Count > 0 Then
                objstrbuilder.AppendLine("<Ul>")
            End If
            For Each row As DataRow In objtbl.Rows
                ' Split cannot run on Nothing, so the filter is set to an empty string first.
                If filter = Nothing Then filter = ""

                Dim splitWords() As String = filter.Split(Chr(32))
                If filter.Length > 0 Then
                    split = filter.Split(Chr(32))
                End If

                strname = HighlightWords(row("TXC_DESC").ToString, splitWords)

                ' The link text is the encoded plain description, and the sales and cess
                ' percentages are passed to InsertTax as text.
                objstrbuilder.AppendLine("<li><a href=""javascript:InsertTax('" & JsArg(row("TXC_DESC").ToString.Trim) & "','" + JsArg(row("TX_CODE").ToString.Trim.Replace("'", "")) + "','" & JsArg(row("TXN_SALPER").ToString.Trim) & "','" & JsArg(CtrlID) & "','" & JsArg(row("TXN_CESSPER").ToString.Trim) & "');"">" & HttpUtility.HtmlEncode(row("TXC_DESC").ToString.Trim) & "</a></li>")

            Next

            If objtbl.Rows.Count > 0 Then
                objstrbuilder.AppendLine("</Ul>")
            End If
            Response.Write(objstrbuilder.ToString)

        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Exit Sub
        Finally
            objtbl.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Lists generic combinations matching sWord, which is highlighted as one whole phrase rather
    ''' than split into words.
    ''' </summary>
    Private Sub Billing_GetGenericComb(ByVal sWord As String)
        Dim objbll As New Cylaza.Mediware.CAS.Domain.PharmacyBLL
        Dim objtbl As New DataTable
        Dim objstrbuilder As New StringBuilder
        Try
            objtbl = objbll.GetGenericCombDetails(sWord)

            If objtbl.Rows.Count > 0 Then
                objstrbuilder.AppendLine("<Ul>")
            End If
            For Each row As DataRow In objtbl.Rows
                ' href is void(0), so only the onclick handler acts on a click.
                objstrbuilder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertGenericComb('" & JsArg(row("Cmc_Desc").ToString) + "','" & JsArg(row("Cm_Code").ToString) & "');"">" & HighlightWords(row("Cmc_Desc").ToString, New String() {sWord}) & "</a></li>")
            Next

            If objtbl.Rows.Count > 0 Then
                objstrbuilder.AppendLine("</Ul>")
            End If
            Response.Write(objstrbuilder.ToString)
        Catch ex As Exception
            Dim objGenFn As New GenFunction
            objGenFn.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Counts today's drug requests for the session's HoCode and, when found, its pharmacy, and
    ''' writes one card if any exist.
    ''' </summary>
    Private Sub PendingNotification()
        Dim objBLLPharmacy As New PharmacyBLL
        Dim objTbl As New DataTable
        Dim objStrbuilder As New StringBuilder
        Dim objTblPharmacy As New DataTable
        Dim strCond As String

        Dim pcode As String = ""
        Dim plant As String = ""
        Dim dcode As String = ""


        Dim objGenFun As GenFunction
        Try

            objTblPharmacy = objBLLPharmacy.GetPharmacyByOuCode(Session("PHCode").ToString)
            ' Single quotes are doubled so the value stays inside the SQL string literal; without
            ' a HoCode the condition compares against an empty string.
            strCond = " PATDRGREQMST.DRC_MHCODE  ='" & IIf(Session("HoCode") <> Nothing, Session("HoCode"), "").ToString.Replace("'", "''") & "'"
            If objTblPharmacy.Rows.Count > 0 Then
                ' The pharmacy condition is added only when the lookup by PHCode returns a row,
                ' and it takes PH_CODE from the first row.
                strCond += " and PATDRGREQMST.PH_CODE  ='" & IIf(objTblPharmacy.Rows(0)("PH_CODE") <> Nothing, objTblPharmacy.Rows(0)("PH_CODE").ToString, "").ToString.Replace("'", "''") & "' "
            End If
            ' Both bounds use today's date in dd/MM/yyyy with invariant culture so the TO_DATE
            ' mask always matches, and the range runs from 00:00:00 to 23:59:59.
            strCond += " and  PATDRGREQMST.DRD_DATE BETWEEN TO_DATE ('" & Date.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')  And TO_DATE ('" & Date.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            objTbl = objBLLPharmacy.GetPendingRequest(strCond, "all")
            If objTbl.Rows.Count > 0 Then
                ' Type 0 and an empty URL are passed; the card shows the row count.
                objStrbuilder.AppendLine(MakeNotificationCard("divPendingReq", "Pending Request", 0, objTbl.Rows.Count, "", False))
            End If




            Response.Write(objStrbuilder.ToString)
        Catch ex As Exception
            objGenFun = New GenFunction
            objGenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Values are placed into the markup as given, so callers pass fixed ids and captions; the
    ''' Boolean is written as True or False.
    ''' </summary>
    Private Function MakeNotificationCard(ByVal NotifyId As String, ByVal DisplayCaption As String, ByVal NotificationType As Integer, ByVal NotificationCount As Integer, ByVal RedirectUrl As String, Optional ByVal RequireTitleOnPopup As Boolean = False) As String
        Return "<div id ='" & NotifyId & "' class='NotificationCard' title='" & DisplayCaption & "' data-showtitle='" & RequireTitleOnPopup & "' data-notifytype='" & NotificationType & "' data-count='" & NotificationCount & "' data-url='" & RedirectUrl & "' >" _
                  & "<span><span class='NotifyBubbleLeft'>" & NotificationCount & "</span> " & DisplayCaption & "</span></div>"
    End Function

    Private Shared Function JsArg(ByVal value As String) As String
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(value).Replace("%", "\u0025"))
    End Function

    ''' <summary>
    ''' Returns the text HTML-encoded, with every case-insensitive match of any given word wrapped
    ''' in a red span.
    ''' </summary>
    Private Shared Function HighlightWords(ByVal text As String, ByVal words() As String) As String
        If text Is Nothing Then text = ""
        Dim parts As New List(Of String)
        If words IsNot Nothing Then
            For Each w As String In words
                ' Regex.Escape makes each word match literally, so input like "a+b" is not read as
                ' a pattern.
                If Not String.IsNullOrEmpty(w) Then parts.Add(Regex.Escape(w))
            Next
        End If
        ' With no usable words, the text is only encoded.
        If parts.Count = 0 Then Return HttpUtility.HtmlEncode(text)
        Dim result As New StringBuilder
        Dim last As Integer = 0
        ' Matches are found left to right without overlap; for "Acute Fever" and {"fever"} the
        ' result is "Acute " followed by a span holding "Fever", keeping the original case.
        For Each m As Match In Regex.Matches(text, String.Join("|", parts.ToArray()), RegexOptions.IgnoreCase)
            If m.Length = 0 Then Continue For
            ' Text between matches is encoded separately, so markup is added only by the spans.
            result.Append(HttpUtility.HtmlEncode(text.Substring(last, m.Index - last)))
            result.Append("<span style='color:red'>").Append(HttpUtility.HtmlEncode(m.Value)).Append("</span>")
            last = m.Index + m.Length
        Next
        ' Appends the encoded tail after the last match, or the whole text when nothing matched.
        result.Append(HttpUtility.HtmlEncode(text.Substring(last)))
        Return result.ToString
    End Function
#End Region

End Class
