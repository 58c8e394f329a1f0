' Builds HTML fragments for the pharmacy search-as-you-type lists and writes them straight to the
' response. Each list method gets a DataTable from PharmacyBLL and HTML-encodes one display column
' per row. It wraps each space-separated search word in temporary << >> marks through
' MarkSearchTerm, then turns the marks into red spans. Every row becomes an li whose link calls a
' client-side script function, with each argument passed through ScriptArgument. The output is
' collected in a StringBuilder and written once at the end, so an exception, which is only logged,
' leaves the response with no list.
Imports System.Web.Script.Serialization
Imports System.Drawing.Printing
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.PropertyEntities
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Partial Public Class PharmacyAjaxRequest
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Lists items for MhCode and OuCode, passing isZroStock, schemecode, categoryCode and
    ''' SearchVal to PharmacyBLL.GetMedicineList with the other filters empty. sId takes no part in
    ''' the query; it is only copied into each row's InsertMedicineList call. paymentmode and
    ''' schemecode also decide how each row is coloured.
    ''' </summary>
    Private Sub GetMedicineList(ByVal MhCode As String, ByVal OuCode As String, ByVal sId As String, ByVal isZroStock As String, Optional ByVal schemecode As String = "", Optional ByVal paymentmode As String = "", Optional ByVal categoryCode As String = "", Optional ByVal SearchVal As String = "")
        Dim objServ As New PharmacyBLL
        Dim dt As New DataTable
        Dim stb As New System.Text.StringBuilder
        Dim gf As New GenFunction
        Dim i As Integer
        Dim Search_ As String()
        Dim IsOldActive As String = ""
        Dim displayText As String = ""

        Try


            dt.Clear()
            dt = objServ.GetMedicineList(MhCode, OuCode, isZroStock, schemecode, categoryCode, "", "", SearchVal, "", "")
            ' The list tags are written only when rows exist, so an empty result writes nothing at
            ' all rather than an empty list.
            If dt.Rows.Count > 0 Then
                stb.AppendLine("<Ul>")
            End If
            If dt.Rows.Count > 0 Then

                For Each dr As DataRow In dt.Rows
                    ' Splitting on a single space turns repeated spaces into empty words, which
                    ' the Length check below skips. For example, "para  500" gives "para", "" and
                    ' "500", and only two of those are marked.
                    Search_ = SearchVal.Split(" ")
                    ' HTML-encoding comes before marking, so the encoded text holds no raw angle
                    ' brackets and any "<<" or ">>" in displayText can only come from
                    ' MarkSearchTerm.
                    displayText = HttpUtility.HtmlEncode(dr.Item("ITC_DESC").ToString)
                    For i = 0 To Search_.Count - 1
                        If Search_(i).Length > 0 Then displayText = MarkSearchTerm(displayText, Search_(i), "<<", ">>")
                    Next
                    ' The marks become span tags only after every word is processed, so a later
                    ' word such as "red" or "span" cannot match inside markup added for an earlier
                    ' word. For example, "Paracetamol 500mg" with "para 500" becomes
                    ' "<<Para>>cetamol <<500>>mg" and then gets two red spans.
                    displayText = displayText.Replace("<<", "<span style='color:red'>")
                    displayText = displayText.Replace(">>", "</span>")
                    ' A row gets no background colour when paymentmode is "M" or no scheme is
                    ' given. Otherwise the colour comes from SC_STATUS and INS_APPROVALREQ.
                    If paymentmode = "M" Or schemecode = "" Then
                        ' IT_CODE is URL-encoded before script-encoding, so the script receives it
                        ' in URL form, for example with a space as "+". The sixteen arguments are
                        ' positional, so any change to their order or count must also be made in
                        ' the script function.
                        stb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertMedicineList('" & ScriptArgument(dr.Item("ITC_DESC")) & "','" & ScriptArgument(Server.UrlEncode(dr.Item("IT_CODE"))) & "','" & ScriptArgument(dr.Item("UNC_ALIAS")) & "','" & ScriptArgument(dr.Item("ITC_BREAKABLE")) & "','" & ScriptArgument(dr.Item("ITN_BREAKQTY")) & "','" & ScriptArgument(dr.Item("MCC_BATCHRQD")) & "','" & ScriptArgument(dr.Item("MCC_STOCKABLE")) & "','" & ScriptArgument(sId) & "','" & ScriptArgument(dr.Item("ITN_MRP")) & "','" & ScriptArgument(dr.Item("ITN_GENDISPER")) & "','" & ScriptArgument(dr.Item("MCC_ALIAS")) & "','" & ScriptArgument(dr.Item("INS_APPROVALREQ")) & "','" & ScriptArgument(dr.Item("SC_STATUS")) & "','" & ScriptArgument(dr.Item("ITC_DEFSALETYPE")) & "','" & ScriptArgument(dr.Item("ITN_PACK")) & "','" & ScriptArgument(dr.Item("ITN_STRIP")) & "');"">" & displayText & "</a></li>")
                    Else
                        ' Rows whose SC_STATUS is anything other than "Y" fall through to the
                        ' plain row below.
                        If dr.Item("SC_STATUS") = "Y" Then
                            'Color code added if approval is required 
                            If dr.Item("INS_APPROVALREQ") = "Y" Then
                                stb.AppendLine("<li style ='" & "background-color :rgb(193,171,255) ;" & "'><a href='javascript:void(0)' onclick=""javascript:InsertMedicineList('" & ScriptArgument(dr.Item("ITC_DESC")) & "','" & ScriptArgument(Server.UrlEncode(dr.Item("IT_CODE"))) & "','" & ScriptArgument(dr.Item("UNC_ALIAS")) & "','" & ScriptArgument(dr.Item("ITC_BREAKABLE")) & "','" & ScriptArgument(dr.Item("ITN_BREAKQTY")) & "','" & ScriptArgument(dr.Item("MCC_BATCHRQD")) & "','" & ScriptArgument(dr.Item("MCC_STOCKABLE")) & "','" & ScriptArgument(sId) & "','" & ScriptArgument(dr.Item("ITN_MRP")) & "','" & ScriptArgument(dr.Item("ITN_GENDISPER")) & "','" & ScriptArgument(dr.Item("MCC_ALIAS")) & "','" & ScriptArgument(dr.Item("INS_APPROVALREQ")) & "','" & ScriptArgument(dr.Item("SC_STATUS")) & "','" & ScriptArgument(dr.Item("ITC_DEFSALETYPE")) & "','" & ScriptArgument(dr.Item("ITN_PACK")) & "','" & ScriptArgument(dr.Item("ITN_STRIP")) & "');"">" & displayText & "</a></li>")
                            Else
                                ' This colour marks a row with SC_STATUS "Y" whose INS_APPROVALREQ
                                ' is not "Y".
                                stb.AppendLine("<li " & " style ='" & "background-color :rgb(255,193,171) ;" & "'><a href='javascript:void(0)' onclick=""javascript:InsertMedicineList('" & ScriptArgument(dr.Item("ITC_DESC")) & "','" & ScriptArgument(Server.UrlEncode(dr.Item("IT_CODE"))) & "','" & ScriptArgument(dr.Item("UNC_ALIAS")) & "','" & ScriptArgument(dr.Item("ITC_BREAKABLE")) & "','" & ScriptArgument(dr.Item("ITN_BREAKQTY")) & "','" & ScriptArgument(dr.Item("MCC_BATCHRQD")) & "','" & ScriptArgument(dr.Item("MCC_STOCKABLE")) & "','" & ScriptArgument(sId) & "','" & ScriptArgument(dr.Item("ITN_MRP")) & "','" & ScriptArgument(dr.Item("ITN_GENDISPER")) & "','" & ScriptArgument(dr.Item("MCC_ALIAS")) & "','" & ScriptArgument(dr.Item("INS_APPROVALREQ")) & "','" & ScriptArgument(dr.Item("SC_STATUS")) & "','" & ScriptArgument(dr.Item("ITC_DEFSALETYPE")) & "','" & ScriptArgument(dr.Item("ITN_PACK")) & "','" & ScriptArgument(dr.Item("ITN_STRIP")) & "');"">" & displayText & "</a></li>")
                            End If
                        Else
                            stb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertMedicineList('" & ScriptArgument(dr.Item("ITC_DESC")) & "','" & ScriptArgument(Server.UrlEncode(dr.Item("IT_CODE"))) & "','" & ScriptArgument(dr.Item("UNC_ALIAS")) & "','" & ScriptArgument(dr.Item("ITC_BREAKABLE")) & "','" & ScriptArgument(dr.Item("ITN_BREAKQTY")) & "','" & ScriptArgument(dr.Item("MCC_BATCHRQD")) & "','" & ScriptArgument(dr.Item("MCC_STOCKABLE")) & "','" & ScriptArgument(sId) & "','" & ScriptArgument(dr.Item("ITN_MRP")) & "','" & ScriptArgument(dr.Item("ITN_GENDISPER")) & "','" & ScriptArgument(dr.Item("MCC_ALIAS")) & "','" & ScriptArgument(dr.Item("INS_APPROVALREQ")) & "','" & ScriptArgument(dr.Item("SC_STATUS")) & "','" & ScriptArgument(dr.Item("ITC_DEFSALETYPE")) & "','" & ScriptArgument(dr.Item("ITN_PACK")) & "','" & ScriptArgument(dr.Item("ITN_STRIP")) & "');"">" & displayText & "</a></li>")
                        End If
                    End If

                Next
                If dt.Rows.Count > 0 Then
                    stb.AppendLine("</Ul>")
                End If
                ' The whole list goes out in one write, so a failure part-way through the loop
                ' sends nothing rather than a broken list.
                Response.Write(stb.ToString)

            End If

        Catch ex As Exception
            ' The exception is logged with the method name and raw URL and is not rethrown, so the
            ' request ends normally with an empty response.
            gf.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Lists matches from GetMedicineListAlias, showing and marking MCC_ALIAS. Each link passes
    ''' alias, description and code, in that order, to InsertMedicineListAlias.
    ''' </summary>
    Private Sub Billing_GetMedicineListAlias(Optional ByVal SearchVal As String = "")
        Dim objServ As New PharmacyBLL
        Dim dt As New DataTable
        Dim stb As New System.Text.StringBuilder
        Dim gf As New GenFunction
        Dim i As Integer
        Dim Search_ As String()
        Dim IsOldActive As String = ""
        Dim displayText As String = ""

        Try
            dt.Clear()
            dt = objServ.GetMedicineListAlias(SearchVal)
            If dt.Rows.Count > 0 Then
                stb.AppendLine("<Ul>")
            End If
            If dt.Rows.Count > 0 Then

                For Each dr As DataRow In dt.Rows
                    ' As in GetMedicineList, empty words from repeated spaces are skipped.
                    Search_ = SearchVal.Split(" ")
                    displayText = HttpUtility.HtmlEncode(dr.Item("MCC_ALIAS").ToString)
                    For i = 0 To Search_.Count - 1
                        If Search_(i).Length > 0 Then displayText = MarkSearchTerm(displayText, Search_(i), "<<", ">>")
                    Next
                    displayText = displayText.Replace("<<", "<span style='color:red'>")
                    displayText = displayText.Replace(">>", "</span>")
                    stb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertMedicineListAlias('" & ScriptArgument(dr.Item("MCC_ALIAS")) & "','" & ScriptArgument(dr.Item("MCC_DESC")) & "','" & ScriptArgument(dr.Item("MC_CODE")) & "');"">" & displayText & "</a></li>")
                Next
                If dt.Rows.Count > 0 Then
                    stb.AppendLine("</Ul>")
                End If
                Response.Write(stb.ToString)
            End If

        Catch ex As Exception
            gf.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same GetMedicineListAlias data and the same InsertMedicineListAlias call as the
    ''' alias list. It differs only in showing and marking MCC_DESC, so the search highlights the
    ''' description instead of the alias.
    ''' </summary>
    Private Sub Billing_GetMedicineCategory(Optional ByVal SearchVal As String = "")
        Dim objServ As New PharmacyBLL
        Dim dt As New DataTable
        Dim stb As New System.Text.StringBuilder
        Dim gf As New GenFunction
        Dim i As Integer
        Dim Search_ As String()
        Dim IsOldActive As String = ""
        Dim displayText As String = ""

        Try
            dt.Clear()
            dt = objServ.GetMedicineListAlias(SearchVal)
            If dt.Rows.Count > 0 Then
                stb.AppendLine("<Ul>")
            End If
            If dt.Rows.Count > 0 Then

                For Each dr As DataRow In dt.Rows
                    Search_ = SearchVal.Split(" ")
                    displayText = HttpUtility.HtmlEncode(dr.Item("MCC_DESC").ToString)
                    For i = 0 To Search_.Count - 1
                        If Search_(i).Length > 0 Then displayText = MarkSearchTerm(displayText, Search_(i), "<<", ">>")
                    Next

                    displayText = displayText.Replace("<<", "<span style='color:red'>")
                    displayText = displayText.Replace(">>", "</span>")
                    stb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertMedicineListAlias('" & ScriptArgument(dr.Item("MCC_ALIAS")) & "','" & ScriptArgument(dr.Item("MCC_DESC")) & "','" & ScriptArgument(dr.Item("MC_CODE")) & "');"">" & displayText & "</a></li>")
                Next
                If dt.Rows.Count > 0 Then
                    stb.AppendLine("</Ul>")
                End If
                Response.Write(stb.ToString)
            End If

        Catch ex As Exception
            gf.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Lists items of one category through GetItemByCategory and calls InsertMedList with item
    ''' code, description and category code. Unlike GetMedicineList, IT_CODE is passed here without
    ''' URL-encoding.
    ''' </summary>
    Private Sub Billing_GetItemByCategory(Optional ByVal mhcode As String = "", Optional ByVal ouCode As String = "", Optional ByVal category As String = "", Optional ByVal SearchVal As String = "")
        Dim objServ As New PharmacyBLL
        Dim dt As New DataTable
        Dim stb As New System.Text.StringBuilder
        Dim gf As New GenFunction
        Dim i As Integer
        Dim Search_ As String()
        Dim IsOldActive As String = ""

        Dim displayText As String = ""
        Try

            dt.Clear()

            ' All four parameters are optional and default to empty strings, which are passed to
            ' the query unchanged.
            dt = objServ.GetItemByCategory(mhcode, ouCode, category, SearchVal)
            If dt.Rows.Count > 0 Then
                stb.AppendLine("<Ul>")
            End If
            If dt.Rows.Count > 0 Then

                For Each dr As DataRow In dt.Rows
                    Search_ = SearchVal.Split(" ")
                    displayText = HttpUtility.HtmlEncode(dr.Item("ITC_DESC").ToString)
                    For i = 0 To Search_.Count - 1
                        If Search_(i).Length > 0 Then displayText = MarkSearchTerm(displayText, Search_(i), "<<", ">>")
                    Next

                    displayText = displayText.Replace("<<", "<span style='color:red'>")
                    displayText = displayText.Replace(">>", "</span>")

                    ' Only three values reach the script here, so stock, price and approval data
                    ' are not carried by this list.
                    stb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertMedList('" & ScriptArgument(dr.Item("IT_CODE")) & "','" & ScriptArgument(dr.Item("ITC_DESC")) & "','" & ScriptArgument(dr.Item("MC_CODE")) & "');"">" & displayText & "</a></li>")

                Next
                If dt.Rows.Count > 0 Then
                    stb.AppendLine("</Ul>")
                End If
                Response.Write(stb.ToString)
            End If

        Catch ex As Exception
            gf.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Makes a value safe to place inside a single-quoted script string that itself sits in a
    ''' double-quoted onclick attribute. The script encoding must come first, because the browser
    ''' HTML-decodes the attribute before the script is parsed. For example, a double quote becomes
    ''' \" and then \&amp;quot;, which the browser turns back into \" for the script to read as a
    ''' quote. Convert.ToString turns Nothing and DBNull into an empty string.
    ''' </summary>
    Private Shared Function ScriptArgument(ByVal value As Object) As String
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(Convert.ToString(value)))
    End Function

    ''' <summary>
    ''' Marks every case-insensitive match of one search term in text that is already HTML-encoded.
    ''' The match keeps the stored casing of the text.
    ''' </summary>
    Private Shared Function MarkSearchTerm(ByVal encodedText As String, ByVal term As String, ByVal openMark As String, ByVal closeMark As String) As String
        ' The term is encoded the same way as the text so that a term containing an ampersand or
        ' angle bracket can still match the encoded text. For example, "a&b" is searched as
        ' "a&amp;b".
        Dim encodedTerm As String = HttpUtility.HtmlEncode(term)
        ' Regex.Escape makes characters such as "." or "(" in the word match literally. A match
        ' evaluator is used instead of a replacement pattern, so the matched text is inserted as
        ' found and nothing is read as a $ substitution. For example, "para" in "Paracetamol"
        ' yields "<<Para>>cetamol".
        Return Regex.Replace(encodedText, Regex.Escape(encodedTerm), Function(m As Match) openMark & m.Value & closeMark, RegexOptions.IgnoreCase)
    End Function
End Class
