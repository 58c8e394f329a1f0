Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>The pharmacy's queries: outlets, counters, bills, requisitions, items, batches and pick lists.</summary>
    Public Class PharmacyBLL
        ' Case-insensitive "contains" of the search value given as the parameter {1} in column {0}.
        Private Const Match As String = " UPPER({0}) LIKE '%' || UPPER(COALESCE(@p{1}, '')) || '%' "

        Private Shared Function Contains(ByVal column As String, ByVal parameter As Integer) As String
            Return String.Format(Match, column, parameter)
        End Function

#Region "Outlets and counters"
        ''' <summary>
        ''' Returns the hospital's outlets, ordered by name.
        ''' </summary>
        Public Function GetOutlets(ByVal MHCode As String) As DataTable
            Return Db.Query("SELECT OU_CODE, PHC_NAME FROM PHARMACY WHERE MH_CODE = @p0 ORDER BY PHC_NAME", MHCode)
        End Function

        ''' <summary>
        ''' Returns only the outlets that have a USEROUTLET row for the user. An outlet with more
        ''' than one such row for the same user is listed once per row.
        ''' </summary>
        Public Function GetUserWiseOutlets(ByVal MHCode As String, ByVal UserCode As String) As DataTable
            Return Db.Query("SELECT P.OU_CODE, P.PHC_NAME FROM PHARMACY P JOIN USEROUTLET U ON U.OU_CODE = P.OU_CODE WHERE P.MH_CODE = @p0 AND U.US_CODE = @p1 ORDER BY P.PHC_NAME", MHCode, UserCode)
        End Function

        ''' <summary>
        ''' With a Nothing or empty SearchVal, the LIKE matches every outlet that has a name.
        ''' </summary>
        Public Function GetOutletsByName(ByVal SearchVal As String) As DataTable
            Return Db.Query("SELECT OU_CODE, PHC_NAME FROM PHARMACY WHERE" & Contains("PHC_NAME", 0) & "ORDER BY PHC_NAME", SearchVal)
        End Function

        ''' <summary>
        ''' Returns the hospital's pharmacy counters, ordered by description.
        ''' </summary>
        Public Function GetCounter(ByVal MHCode As String) As DataTable
            Return Db.Query("SELECT PC_CNTRCODE, PCC_DESC FROM PHCOUNTER WHERE MH_CODE = @p0 ORDER BY PCC_DESC", MHCode)
        End Function

        ''' <summary>
        ''' The LEFT JOIN keeps the outlet when its OPD code has no OPD row; OPDC_DESC is then NULL.
        ''' An unknown outlet code returns no rows.
        ''' </summary>
        Public Function GetOPD(ByVal OuCode As String) As DataTable
            Return Db.Query("SELECT P.PHC_OPDCODE, O.OPDC_DESC FROM PHARMACY P LEFT JOIN OPD O ON O.OPD_CODE = P.PHC_OPDCODE WHERE P.OU_CODE = @p0", OuCode)
        End Function

        ''' <summary>
        ''' Returns an empty table when no pharmacy has the outlet code.
        ''' </summary>
        Public Function GetPharmacyByOuCode(ByVal OuCode As String) As DataTable
            Return Db.Query("SELECT PH_CODE FROM PHARMACY WHERE OU_CODE = @p0", OuCode)
        End Function
#End Region

#Region "Bills and requisitions"
        ''' <summary>
        ''' The bill headers that match the criteria (a string of " and …" conditions on PBILLMAST,
        ''' PATIENT and DOCTOR). BMC_CANCEL comes back as ' ' for a live bill, else 'Cancelled' or
        ''' 'Bill Not Settled'.
        ''' </summary>
        Public Function PB_DashBoard(ByVal Criteria As String) As DataTable
            ' Criteria is pasted after "WHERE 1 = 1 ", so it must start with " and"; an empty
            ' string returns every bill. The query takes no parameters, so any values in Criteria
            ' must already be SQL literals. The LEFT JOINs keep bills whose patient, salutation or
            ' doctor row is missing, with NULL names. The CASE checks cancellation first, so a
            ' cancelled bill that is also unsettled shows 'Cancelled'.
            Return Db.Query("SELECT PBILLMAST.BMC_SLNO, PBILLMAST.BM_NO, PBILLMAST.BMD_DATE, PBILLMAST.BMC_CACR, PBILLMAST.BMC_IPOP, PBILLMAST.PT_NO, PBILLMAST.DO_CODE, PBILLMAST.BMD_COLLDATE," &
                " PBILLMAST.BMN_NETAMT, PBILLMAST.BMN_CESSCH, PBILLMAST.BMN_SALETAXCH, PBILLMAST.BMN_CESSCR, PBILLMAST.BMN_SALETAXCR, PBILLMAST.BMN_MRETAMT," &
                " CASE WHEN PBILLMAST.BMC_CANCEL = 'Y' THEN 'Cancelled' WHEN PBILLMAST.BMC_SETTLED = 'N' THEN 'Bill Not Settled' ELSE ' ' END AS BMC_CANCEL," &
                " SALUTATION.SAC_ALIAS, PATIENT.PTC_PTNAME AS HOC_PTNAME, PATIENT.PTC_PHOTO AS PATIENTPHOTO, DOCTOR.DOC_NAME" &
                " FROM PBILLMAST LEFT JOIN PATIENT ON PATIENT.PT_NO = PBILLMAST.PT_NO LEFT JOIN SALUTATION ON SALUTATION.SA_CODE = PATIENT.SA_CODE" &
                " LEFT JOIN DOCTOR ON DOCTOR.DO_CODE = PBILLMAST.DO_CODE WHERE 1 = 1 " & Criteria & " ORDER BY PBILLMAST.BMD_DATE, PBILLMAST.BMC_SLNO")
        End Function

        ''' <summary>The bill's detail lines.</summary>
        Public Function PB_BilledDetails(ByVal BmcSlno As String, ByVal IsReturn As Boolean, ByVal IsCancelled As Boolean, ByVal ItCode As String) As DataTable
            ' Returns the bill's lines in OPC_SLNO order; an unknown serial returns an empty
            ' table.
            Return Db.Query("SELECT BMC_SLNO, IT_CODE, OPC_SLNO, BDN_QTY FROM PBILLDETL WHERE BMC_SLNO = @p0 ORDER BY OPC_SLNO", BmcSlno)
        End Function

        ''' <summary>The amount returned on the bill.</summary>
        Public Function GetRefundAmount(ByVal BmcSlno As String) As String
            ' Returns "0" when no bill has the serial. A NULL BMN_MRETAMT comes back as "",
            ' because DBNull converts to an empty string.
            Dim dt As DataTable = Db.Query("SELECT BMN_MRETAMT FROM PBILLMAST WHERE BMC_SLNO = @p0", BmcSlno)
            Return If(dt.Rows.Count > 0, dt.Rows(0)(0).ToString(), "0")
        End Function

        ''' <summary>Marks the bill cancelled by the user with the remarks; returns the count of bills changed.</summary>
        Public Function PB_BillCancel(ByVal BmcSlno As String, ByVal UserCode As String, ByVal Remarks As String, ByVal PtNo As String, ByVal Reason As String) As String
            ' The values map to @p0 = serial, @p1 = user, @p2 = remarks and @p3 = the web server's
            ' current time. The row count is returned as text: "0" when no bill matched. A bill
            ' that is already cancelled is overwritten with the new user, remarks and date.
            Return Db.Execute("UPDATE PBILLMAST SET BMC_CANCEL = 'Y', BMC_CANCUSER = @p1, BMC_CANCREMARKS = @p2, BMD_CANCDATE = @p3 WHERE BMC_SLNO = @p0", BmcSlno, UserCode, Remarks, DateTime.Now).ToString()
        End Function

        ''' <summary>The drug requisitions that match the criteria and are neither cancelled nor billed.</summary>
        Public Function GetPendingRequest(ByVal Criteria As String, ByVal Type As String) As DataTable
            ' Criteria is wrapped in parentheses so that an OR inside it cannot widen the cancel
            ' and billed conditions. It must not be empty, because "WHERE ()" is not valid SQL.
            ' Rows whose DRC_CANCEL or DRC_BILLED is NULL are also left out, since NULL <> 'Y' is
            ' not true.
            Return Db.Query("SELECT DRC_SLNO, DRC_MHCODE, PH_CODE, PT_NO, DRD_DATE FROM PATDRGREQMST WHERE (" & Criteria & ") AND DRC_CANCEL <> 'Y' AND DRC_BILLED <> 'Y' ORDER BY DRD_DATE")
        End Function

        Public Function PB_PendRequisitionCancel(ByVal DrcSlno As String, ByVal UserCode As String, ByVal Remarks As String) As String
            ' Sets only the cancel flag and remarks, and returns the count of requisitions changed
            ' as text.
            Return Db.Execute("UPDATE PATDRGREQMST SET DRC_CANCEL = 'Y', DRC_CANCREMARKS = @p1 WHERE DRC_SLNO = @p0", DrcSlno, Remarks).ToString()
        End Function

        Public Function PB_InsertRemarks(ByVal DrcSlno As String, ByVal UserCode As String, ByVal Remarks As String, ByVal PtNo As String) As String
            ' The values follow the column list, not the argument order: PtNo is @p2 and Remarks
            ' is @p3. The date is the web server's clock. Returns "1" for the inserted row.
            Return Db.Execute("INSERT INTO PATDRGREQREMARKS (DRC_SLNO, US_CODE, PT_NO, RMC_REMARKS, RMD_DATE) VALUES (@p0, @p1, @p2, @p3, @p4)", DrcSlno, UserCode, PtNo, Remarks, DateTime.Now).ToString()
        End Function
#End Region

#Region "Items and batches"
        ''' <summary>
        ''' The hospital's items whose description holds the search, with their stock at the outlet.
        ''' Items without stock only when isZroStock is Y; SC_STATUS is Y for an item on the scheme.
        ''' An empty category or generic code limits nothing.
        ''' </summary>
        Public Function GetMedicineList(ByVal MhCode As String, ByVal OuCode As String, ByVal isZroStock As String, ByVal SchemeCode As String, ByVal CategoryCode As String, ByVal OrgItCode As String, ByVal Ip As String, ByVal SearchVal As String, ByVal CmCode As String, ByVal IsGeneric As String) As DataTable
            ' The values map to @p0 = MhCode, @p1 = OuCode, @p2 = isZroStock, @p3 = SchemeCode,
            ' @p4 = SearchVal, @p5 = CategoryCode and @p6 = CmCode; this differs from the
            ' signature order. STOCK is the item's summed ITEMSTOCK quantity at the outlet, 0 when
            ' it has none. It is computed in the derived table X so the outer WHERE can filter on
            ' it. For example, stock 0 with isZroStock "N" drops the item, while "Y" keeps it. The
            ' scheme test sits in the LEFT JOIN's ON, so items off the scheme still appear with
            ' SC_STATUS 'N'. An item listed twice in the scheme appears twice. The inner join
            ' drops items whose MC_CODE has no MEDCATEGORY row.
            Return Db.Query("SELECT * FROM (SELECT I.IT_CODE, I.ITC_DESC, I.MC_CODE, C.MCC_ALIAS, C.MCC_BATCHRQD, C.MCC_STOCKABLE, I.ITC_DEFSALETYPE, I.ITC_BREAKABLE, I.ITN_BREAKQTY," &
                " I.ITN_GENDISPER, I.ITN_MRP, I.ITN_ORIGINALMRP, I.ITN_SGSTPER, I.ITN_CGSTPER, I.ITC_DRGCODE, I.ITN_PACK, I.ITN_STRIP, I.ITN_REMINLVL, I.ITC_HIGHRISK, I.ITC_HIGHVALUE," &
                " I.ITC_HAZARDOUS, I.ITC_CONTROLLEDDRUG, U.UNC_ALIAS, T.TX_CODE, T.TXC_DESC, T.TXN_SALPER, T.TXN_CESSPER, G.CMC_DESC," &
                " CASE WHEN S.IT_CODE IS NULL THEN 'N' ELSE 'Y' END AS SC_STATUS, COALESCE(S.INS_APPROVALREQ, 'N') AS INS_APPROVALREQ," &
                " COALESCE((SELECT SUM(B.ITN_QTY) FROM ITEMSTOCK B WHERE B.IT_CODE = I.IT_CODE AND B.OU_CODE = @p1), 0) AS STOCK" &
                " FROM ITEM I JOIN MEDCATEGORY C ON C.MC_CODE = I.MC_CODE LEFT JOIN UNIT U ON U.UN_CODE = I.UN_CODE LEFT JOIN TAX T ON T.TX_CODE = I.TX_CODE" &
                " LEFT JOIN GENERICCOMB G ON G.CM_CODE = I.CM_CODE LEFT JOIN SCHEMEITEM S ON S.IT_CODE = I.IT_CODE AND S.SC_CODE = @p3" &
                " WHERE I.MH_CODE = @p0 AND" & Contains("I.ITC_DESC", 4) & "AND (COALESCE(@p5, '') = '' OR I.MC_CODE = @p5) AND (COALESCE(@p6, '') = '' OR I.CM_CODE = @p6)) X" &
                " WHERE X.STOCK > 0 OR @p2 = 'Y' ORDER BY X.ITC_DESC", MhCode, OuCode, isZroStock, SchemeCode, SearchVal, CategoryCode, CmCode)
        End Function

        Public Function GetMedicineListAlias(ByVal SearchVal As String) As DataTable
            ' @p0 is used in both conditions, so one value searches alias and description
            ' together.
            Return Db.Query("SELECT MC_CODE, MCC_ALIAS, MCC_DESC FROM MEDCATEGORY WHERE" & Contains("MCC_ALIAS", 0) & "OR" & Contains("MCC_DESC", 0) & "ORDER BY MCC_ALIAS", SearchVal)
        End Function

        Public Function GetItemByCategory(ByVal MhCode As String, ByVal OuCode As String, ByVal Category As String, ByVal SearchVal As String) As DataTable
            ' The values map to @p0 = MhCode, @p1 = Category and @p2 = SearchVal.
            Return Db.Query("SELECT IT_CODE, ITC_DESC, MC_CODE FROM ITEM WHERE MH_CODE = @p0 AND MC_CODE = @p1 AND" & Contains("ITC_DESC", 2) & "ORDER BY ITC_DESC", MhCode, Category, SearchVal)
        End Function

        ''' <summary>The outlet's batches whose barcode holds the search and which have not expired on the date (dd/MM/yyyy).</summary>
        Public Function PB_Barcode(ByVal OuCode As String, ByVal SearchVal As String, ByVal OnDate As String) As DataTable
            ' OnDate must be exactly dd/MM/yyyy; any other layout makes ParseExact throw before
            ' the query runs. The parsed date is midnight, so with >= a batch expiring on that day
            ' is still listed. The aliases rename columns for the page.
            Return Db.Query("SELECT B.PDN_BARCODE, B.ITC_BATCHNO, B.IT_CODE, I.ITC_DESC, U.UNC_ALIAS, B.ITD_EXPDATE, B.ITN_MRP, B.ITN_STRIP AS Strip, B.ITD_DOCDT AS docdt, B.SU_CODE AS Sucode," &
                " B.ITC_MRPTYPE AS mrptype, B.ITN_PACK AS Pack, T.TX_CODE AS txcode, T.TXN_SALPER AS Salesperc, B.ITC_DOCNO AS docno, B.ITC_DOCTYPE AS doctype, B.ITC_SLNO AS itcslno," &
                " B.ITN_PRATE AS Rate, B.ITC_PURTYPE AS purtype, B.ITN_ORIGINALMRP AS Originalmrp, I.ITC_BREAKABLE AS Breakable, I.ITN_BREAKQTY AS BreakQty, C.MCC_STOCKABLE AS Stockable," &
                " C.MCC_BATCHRQD AS BatchReqrd, T.TXN_CESSPER AS Cessperc FROM ITEMSTOCK B JOIN ITEM I ON I.IT_CODE = B.IT_CODE LEFT JOIN UNIT U ON U.UN_CODE = I.UN_CODE" &
                " LEFT JOIN TAX T ON T.TX_CODE = I.TX_CODE LEFT JOIN MEDCATEGORY C ON C.MC_CODE = I.MC_CODE" &
                " WHERE B.OU_CODE = @p0 AND" & Contains("B.PDN_BARCODE", 1) & "AND B.ITD_EXPDATE >= @p2 ORDER BY B.PDN_BARCODE",
                OuCode, SearchVal, DateTime.ParseExact(OnDate, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
        End Function

        ''' <summary>The item's batches at the outlet that hold stock and whose batch number holds the search. The further arguments the page passes are all empty and select nothing.</summary>
        Public Function GetMedicineByBatch(ByVal OuCode As String, ByVal ItCode As String, ByVal SearchVal As String, ByVal ParamArray Others() As String) As DataTable
            ' Returns only batches with quantity above zero, earliest expiry first. For example,
            ' batches expiring in January and March list January first.
            Return Db.Query("SELECT B.ITC_BATCHNO, B.ITC_SLNO, B.ITC_DOCNO, B.ITC_DOCTYPE, B.ITN_MRP, B.ITN_QTY AS qty, B.ITD_EXPDATE, B.ITN_PRATE, B.ITD_DOCDT, B.ITN_STRIP, B.SU_CODE," &
                " B.ITN_PACK, T.TX_CODE, B.ITC_PURTYPE, B.ITC_MRPTYPE, B.ITN_ORIGINALMRP, B.PDN_BARCODE, T.TXN_SALPER, B.IT_CODE FROM ITEMSTOCK B JOIN ITEM I ON I.IT_CODE = B.IT_CODE" &
                " LEFT JOIN TAX T ON T.TX_CODE = I.TX_CODE WHERE B.OU_CODE = @p0 AND B.IT_CODE = @p1 AND B.ITN_QTY > 0 AND" & Contains("B.ITC_BATCHNO", 2) & "ORDER BY B.ITD_EXPDATE",
                OuCode, ItCode, SearchVal)
        End Function

        ''' <summary>
        ''' Returns tax codes whose description holds Filter.
        ''' </summary>
        Public Function GetTax(ByVal Filter As String) As DataTable
            Return Db.Query("SELECT TX_CODE, TXC_DESC, TXN_SALPER, TXN_CESSPER FROM TAX WHERE" & Contains("TXC_DESC", 0) & "ORDER BY TXC_DESC", Filter)
        End Function

        ''' <summary>
        ''' Returns generic combinations whose description holds sWord.
        ''' </summary>
        Public Function GetGenericCombDetails(ByVal sWord As String) As DataTable
            Return Db.Query("SELECT CM_CODE, CMC_DESC FROM GENERICCOMB WHERE" & Contains("CMC_DESC", 0) & "ORDER BY CMC_DESC", sWord)
        End Function
#End Region

#Region "Pick lists"
        Public Function PB_CommonMedicine(ByVal Word As String, ByVal UserCode As String) As DataTable
            ' Word goes in as @p0 and UserCode as @p1, so the value order is the reverse of their
            ' order in the SQL text. Only the user's own sets are returned.
            Return Db.Query("SELECT CO_CODE, COC_DESC FROM COMMONMEDICINEMAST WHERE US_CODE = @p1 AND" & Contains("COC_DESC", 0) & "ORDER BY COC_DESC", Word, UserCode)
        End Function

        ''' <summary>The packages (common-medicine sets) that match the criteria.</summary>
        Public Function GetPackageMedicine(ByVal Criteria As String) As DataTable
            ' Criteria is the whole WHERE condition, with no leading "and"; it must not be empty,
            ' or the SQL is invalid. COC_DESC is returned under the name Item.
            Return Db.Query("SELECT COC_DESC AS Item, CO_CODE FROM COMMONMEDICINEMAST WHERE " & Criteria & " ORDER BY COC_DESC")
        End Function

        Public Function GetDatatableForCustomer(ByVal Criteria As String) As DataTable
            ' Criteria follows the same rule as GetPackageMedicine.
            Return Db.Query("SELECT CU_CODE, CUC_NAME, CUC_GSTIN FROM CUSTOMER WHERE " & Criteria & " ORDER BY CUC_NAME")
        End Function

        Public Function GetCreditAuthority(ByVal SearchVal As String, ByVal CaCode As String) As DataTable
            ' Matches CAC_DESC with SearchVal as @p0.
            Return Db.Query("SELECT CA_CODE, CAC_DESC FROM CREDITAUTHORITY WHERE" & Contains("CAC_DESC", 0) & "ORDER BY CAC_DESC", SearchVal)
        End Function

        ''' <summary>The ICD diagnoses whose code or description holds the filter, at most Limit rows.</summary>
        Public Function GetItems(ByVal DoCode As String, ByVal PtNo As String, ByVal Mode As String, ByVal OPIP As String, ByVal EntryMode As String, ByVal Filter As String, ByVal Limit As String) As DataTable
            ' CInt(Limit) throws on non-numeric text before the query runs. It goes in as an
            ' integer so LIMIT accepts it, and "0" returns no rows. @p0 is used in both
            ' conditions, so the filter matches either the code or the description.
            Return Db.Query("SELECT IC_CODE, ICC_DESC, ICC_VERSION, IT_CODE FROM ICD WHERE" & Contains("IC_CODE", 0) & "OR" & Contains("ICC_DESC", 0) & "ORDER BY IC_CODE LIMIT @p1", Filter, CInt(Limit))
        End Function

        Public Function GetRgbDetails(ByVal SearchVal As String) As DataTable
            ' Returns RGB entries whose description holds the search, with their value.
            Return Db.Query("SELECT RG_CODE, RGC_DESC, RGC_VALUE FROM RGBMAST WHERE" & Contains("RGC_DESC", 0) & "ORDER BY RGC_DESC", SearchVal)
        End Function
#End Region
    End Class
End Namespace
