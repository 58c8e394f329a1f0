Imports System.Data.SqlClient
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Text
Imports System.Web

Partial Public Class PharmacyAjaxRequest
    Inherits System.Web.UI.Page

#Region "Billing PB"


    ''' <summary>
    ''' Writes a &lt;ul&gt; of matching medicines straight to the response. Each &lt;li&gt; runs
    ''' InsertMedicineList on click with the row's fields. Only paymentmode and sId are used outside
    ''' the query, to shape the HTML and script arguments.
    ''' </summary>
    Private Sub Billing_GetMedicineList(ByVal MhCode As String, ByVal OuCode As String, ByVal sId As String, ByVal isZroStock As String, Optional schemecode As String = "", Optional paymentmode As String = "", Optional categoryCode As String = "", Optional OrgItCode As String = "", Optional ip As String = "", Optional SearchVal As String = "", Optional cmCode As String = "")
        Dim obj As New PharmacyBLL
        Dim dt As New DataTable

        Dim ListHtml As StringBuilder = New StringBuilder
        Dim CodeType As String
        Dim fn As New GenFunction

        Dim Amount As String

        Dim MedName As String
        Dim reminlvl As Decimal
        Dim lowStock As String
        Dim breaksplit() As String
        Dim Stock As Decimal
        MedName = ""
        Amount = ""
        Dim Isgen As String = "N"
        Try
            dt.Clear()
            ' A non-empty GenericDisp request value replaces the default "N". It is passed to
            ' GetMedicineList, and "Y" appends the generic name to each entry.
            If Len(Request("GenericDisp")) > 0 Then
                Isgen = Request("GenericDisp")
            End If
            dt = obj.GetMedicineList(MhCode, OuCode, isZroStock, schemecode, categoryCode, OrgItCode, ip, SearchVal, cmCode, Isgen)
            If dt.Rows.Count > 0 Then
                ListHtml.AppendLine("<Ul>")
            End If
            If dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    CodeType = ""
                    ' The "Stock" and "Itn_Reminlvl" lookups find STOCK and ITN_REMINLVL because
                    ' DataRow name lookup falls back to a case-insensitive match. A NULL is
                    ' treated as 0.
                    Stock = If(IsDBNull(row("Stock")), 0, row("Stock"))
                    reminlvl = If(IsDBNull(row("Itn_Reminlvl")), 0, row("Itn_Reminlvl"))      'ITN_REMINLVL
                    ' Flags low stock only when stock is strictly below the reminder level. For
                    ' example, stock 5 with level 10 gives "Y", and stock 10 with level 10 gives
                    ' "N".
                    If Stock < reminlvl Then
                        lowStock = "Y"
                    Else
                        lowStock = "N"
                    End If
                    breaksplit = SearchVal.Split(" "c)

                    MedName = row("ITC_DESC").ToString()
                    ' Highlighting runs on the bare description before any other spans are added,
                    ' so the search words are only matched inside the item's name. An empty style
                    ' makes the highlight red.
                    MedName = GenFunction.HighlightWord(MedName, SearchVal, "")
                    If Isgen = "Y" Then
                        MedName = MedName & " <span class='spnGenericPB'>( Generic: " & row("cmc_desc").ToString() & " )</span>"
                    End If

                    If Not IsDBNull(row("stock")) Then
                        ' Shows the stock count when it is positive, otherwise "(No Stock)". "(No
                        ' Stock)" only appears for items kept because isZroStock was "Y".
                        If Val(row("stock")) > 0 Then
                            MedName = MedName & " <span style='color:gray'>( Stock: " & row("stock") & " )</span>"
                        Else
                            MedName = MedName & " <span style='color:rgba(240, 138, 9, 1);font-size: 10px;'>(No Stock)</span>"
                        End If
                    Else
                        MedName = MedName & " <span style='color:rgba(240, 138, 9, 1);font-size: 10px;'>(No Stock)</span>"
                    End If

                    ' Each flag that is "Y" adds a coloured marker and a letter to CodeType,
                    ' always in the order R, V, H, C, L. For example, a high-risk, controlled item
                    ' with low stock gets "RCL". A NULL flag adds nothing, and any other value
                    ' adds an empty span.
                    If Not IsDBNull(row("ITC_HIGHRISK")) Then
                        If row("ITC_HIGHRISK").ToString().Trim() = "Y" Then
                            CodeType = "R"
                            MedName = MedName & "&nbsp<span style='border-left:thick solid #660099;float:none;width: 0px;background-color: #660099; !important;height:4px !important;'></span>"
                        Else
                            MedName = MedName & "<span></span>"
                        End If
                    End If

                    If Not IsDBNull(row("ITC_HIGHVALUE")) Then
                        If row("ITC_HIGHVALUE").ToString().Trim() = "Y" Then
                            CodeType = CodeType & "V"
                            MedName = MedName & "&nbsp<span style='border-left:thick solid #1589FF;float:none;width: 0px;background-color: #1589FF; !important;height:4px !important;'></span>"
                        Else
                            MedName = MedName & "<span></span>"
                        End If
                    End If

                    If Not IsDBNull(row("ITC_HAZARDOUS")) Then
                        If row("ITC_HAZARDOUS").ToString().Trim() = "Y" Then
                            CodeType = CodeType & "H"
                            MedName = MedName & "&nbsp<span style='border-left:thick solid red;float:none;width: 0px;background-color: red; !important;height:4px !important;'></span>"
                        Else
                            MedName = MedName & "<span></span>"
                        End If
                    End If

                    If Not IsDBNull(row("ITC_CONTROLLEDDRUG")) Then
                        If row("ITC_CONTROLLEDDRUG").ToString().Trim() = "Y" Then
                            CodeType = CodeType & "C"
                            MedName = MedName & "&nbsp<span style='border-left:thick solid #26A65B;float:none;width: 0px;background-color: #26A65B; !important;height:4px !important;'></span>"
                        Else
                            MedName = MedName & "<span></span>"
                        End If
                    End If

                    ' Low stock is always decided, so this step always adds either a marker or an
                    ' empty span.
                    If lowStock = "Y" Then
                        CodeType = CodeType & "L"
                        MedName = MedName & "&nbsp<span style='border-left:thick solid #cc00cc;float:none;width: 0px;background-color: #26A65B; !important;height:4px !important;'></span>"
                    Else
                        MedName = MedName & "<span></span>"
                    End If
                    ' Without a scheme, or with payment mode "M", every item is listed plain.
                    ' Otherwise, scheme items are shaded by whether they need approval, and
                    ' non-scheme items stay plain.
                    If paymentmode = "M" Or schemecode = "" Then

                        ' The order of the quoted arguments must match InsertMedicineList's
                        ' parameters: CodeType is 22nd, sId 23rd and TXN_CESSPER last. IT_CODE is
                        ' URL-encoded before it is placed in the script.
                        ListHtml.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertMedicineList('" & ScriptArgument(row("ITC_DESC")) & "','" & Server.UrlEncode(row("IT_CODE")) & "','" & row("MC_CODE") & "','" & row("MCC_ALIAS") & "','" & row("ITC_DEFSALETYPE") & "','" & row("INS_APPROVALREQ") & "','" & row("SC_STATUS") & "','" & row("UNC_ALIAS") & "','" & row("ITC_BREAKABLE") & "','" & row("ITN_BREAKQTY") & "','" & row("MCC_BATCHRQD") & "','" & row("MCC_STOCKABLE") & "','" & row("ITN_GENDISPER") & "','" & row("ITN_MRP") & "','" & row("ITN_ORIGINALMRP") & "','" & row("TXC_DESC") & "','" & row("TX_CODE") & "','" & row("TXN_SALPER") & "','" & row("Itn_Sgstper") & "','" & row("Itn_Cgstper") & "','" & row("Itc_Drgcode") & "','" & CodeType & "','" & sId & "','" & row("TXN_CESSPER") & "');"">" & MedName & "</a></li>")
                    ElseIf row("SC_STATUS") = "Y" Then
                        ' INS_APPROVALREQ is COALESCEd to 'N' in the query, so this comparison
                        ' never meets NULL.
                        If row("INS_APPROVALREQ") = "Y" Then
                            ' Items that need approval are shaded purple. The onclick arguments
                            ' are the same as in the plain list item.
                            ListHtml.AppendLine("<li style ='background-color :rgb(193,171,255) ;'><a href='javascript:void(0)' onclick=""javascript:InsertMedicineList('" & ScriptArgument(row("ITC_DESC")) & "','" & Server.UrlEncode(row("IT_CODE")) & "','" & row("MC_CODE") & "','" & row("MCC_ALIAS") & "','" & row("ITC_DEFSALETYPE") & "','" & row("INS_APPROVALREQ") & "','" & row("SC_STATUS") & "','" & row("UNC_ALIAS") & "','" & row("ITC_BREAKABLE") & "','" & row("ITN_BREAKQTY") & "','" & row("MCC_BATCHRQD") & "','" & row("MCC_STOCKABLE") & "','" & row("ITN_GENDISPER") & "','" & row("ITN_MRP") & "','" & row("ITN_ORIGINALMRP") & "','" & row("TXC_DESC") & "','" & row("TX_CODE") & "','" & row("TXN_SALPER") & "','" & row("Itn_Sgstper") & "','" & row("Itn_Cgstper") & "','" & row("Itc_Drgcode") & "','" & CodeType & "','" & sId & "','" & row("TXN_CESSPER") & "');"">" & MedName & "</a></li>")
                        Else
                            ' Scheme items that need no approval are shaded orange.
                            ListHtml.AppendLine("<li  style ='background-color :rgb(255,193,171) ;'><a href='javascript:void(0)' onclick=""javascript:InsertMedicineList('" & ScriptArgument(row("ITC_DESC")) & "','" & Server.UrlEncode(row("IT_CODE")) & "','" & row("MC_CODE") & "','" & row("MCC_ALIAS") & "','" & row("ITC_DEFSALETYPE") & "','" & row("INS_APPROVALREQ") & "','" & row("SC_STATUS") & "','" & row("UNC_ALIAS") & "','" & row("ITC_BREAKABLE") & "','" & row("ITN_BREAKQTY") & "','" & row("MCC_BATCHRQD") & "','" & row("MCC_STOCKABLE") & "','" & row("ITN_GENDISPER") & "','" & row("ITN_MRP") & "','" & row("ITN_ORIGINALMRP") & "','" & row("TXC_DESC") & "','" & row("TX_CODE") & "','" & row("TXN_SALPER") & "','" & row("Itn_Sgstper") & "','" & row("Itn_Cgstper") & "','" & row("Itc_Drgcode") & "','" & CodeType & "','" & sId & "','" & row("TXN_CESSPER") & "');"">" & MedName & "</a></li>")
                        End If
                    Else
                        ListHtml.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertMedicineList('" & ScriptArgument(row("ITC_DESC")) & "','" & Server.UrlEncode(row("IT_CODE")) & "','" & row("MC_CODE") & "','" & row("MCC_ALIAS") & "','" & row("ITC_DEFSALETYPE") & "','" & row("INS_APPROVALREQ") & "','" & row("SC_STATUS") & "','" & row("UNC_ALIAS") & "','" & row("ITC_BREAKABLE") & "','" & row("ITN_BREAKQTY") & "','" & row("MCC_BATCHRQD") & "','" & row("MCC_STOCKABLE") & "','" & row("ITN_GENDISPER") & "','" & row("ITN_MRP") & "','" & row("ITN_ORIGINALMRP") & "','" & row("TXC_DESC") & "','" & row("TX_CODE") & "','" & row("TXN_SALPER") & "','" & row("Itn_Sgstper") & "','" & row("Itn_Cgstper") & "','" & row("Itc_Drgcode") & "','" & CodeType & "','" & sId & "','" & row("TXN_CESSPER") & "');"">" & MedName & "</a></li>")
                    End If

                Next

                If dt.Rows.Count > 0 Then
                    ListHtml.AppendLine("</Ul>")
                End If
                ' The write happens only inside the rows branch, so an empty result leaves the
                ' response empty. A failure while building also writes nothing, because the HTML
                ' is sent only once it is complete.
                Response.Write(ListHtml.ToString)
            End If
        Catch ex As Exception
            ' The error is logged with the method name and the raw request URL, and no error text
            ' is returned to the caller.
            fn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

End Class
