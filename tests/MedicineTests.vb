Imports Xunit

''' <summary>The medicine, category, batch, barcode, tax and generic lists, on one set of items of hospital M5.</summary>
Public Class MedicineTests
    ''' <summary>
    ''' Runs once before the first test of the class and seeds every row the tests read. The first
    ''' Site.Add also runs Site's shared constructor, which empties all tables beforehand. IT51's
    ''' batches add up to 5 + 3 + 0 = 8, which the billing list shows as 8.00.
    ''' </summary>
    Shared Sub New()
        Site.Add("MEDCATEGORY (MC_CODE, MCC_ALIAS, MCC_DESC)", "MC1", "TAB", "TABLETS")
        Site.Add("MEDCATEGORY (MC_CODE, MCC_ALIAS, MCC_DESC)", "MC2", "SYR", "SYRUPS")
        Site.Add("UNIT (UN_CODE, UNC_ALIAS)", "UN1", "NOS")
        Site.Add("TAX (TX_CODE, TXC_DESC, TXN_SALPER, TXN_CESSPER)", "TX1", "GST 12", 12D, 1D)
        Site.Add("GENERICCOMB (CM_CODE, CMC_DESC)", "CM1", "PARACETAMOL")
        Site.Add("ITEM (IT_CODE, MH_CODE, ITC_DESC, MC_CODE, UN_CODE, TX_CODE, CM_CODE, ITN_REMINLVL, ITC_HIGHRISK)", "IT51", "M5", "DOLO 650", "MC1", "UN1", "TX1", "CM1", 10D, "Y")
        Site.Add("ITEM (IT_CODE, MH_CODE, ITC_DESC, MC_CODE, UN_CODE, TX_CODE)", "IT52", "M5", "DOLOMITE", "MC1", "UN1", "TX1")
        Site.Add("ITEM (IT_CODE, MH_CODE, ITC_DESC, MC_CODE, UN_CODE, TX_CODE)", "IT53", "M5", "DOLO SYRUP", "MC2", "UN1", "TX1")
        ' IT54 belongs to hospital M6, so no list asked for M5 may show it.
        Site.Add("ITEM (IT_CODE, MH_CODE, ITC_DESC, MC_CODE)", "IT54", "M6", "DOLO ELSEWHERE", "MC1")
        Site.Add("ITEM (IT_CODE, MH_CODE, ITC_DESC, MC_CODE, ITN_REMINLVL)", "IT55", "M5", "DOLO'S GEL", "MC1", Nothing)
        Dim stock = "ITEMSTOCK (OU_CODE, IT_CODE, ITC_BATCHNO, ITN_QTY, ITD_EXPDATE, PDN_BARCODE)"
        Site.Add(stock, "O51", "IT51", "BT1", 5D, DateTime.Today.AddYears(1), "890111")
        ' This batch expired yesterday. The barcode list drops it, while the stock total and the
        ' batch list still count it.
        Site.Add(stock, "O51", "IT51", "BT0", 3D, DateTime.Today.AddDays(-1), "890100")
        ' The batch list by stock leaves out this zero-quantity batch.
        Site.Add(stock, "O51", "IT51", "BT2", 0D, DateTime.Today.AddYears(1), "890122")
        Site.Add(stock, "O51", "IT53", "BT3", 20D, DateTime.Today.AddYears(1), "890133")
        Site.Add(stock, "O51", "IT55", "BT5", 2D, DateTime.Today.AddYears(1), "770155")
        ' Scheme SC1 requires approval for IT51 but not for IT53, and the scheme test tells them
        ' apart by row colour.
        Site.Add("SCHEMEITEM (SC_CODE, IT_CODE, INS_APPROVALREQ)", "SC1", "IT51", "Y")
        Site.Add("SCHEMEITEM (SC_CODE, IT_CODE, INS_APPROVALREQ)", "SC1", "IT53", "N")
    End Sub

    ''' <summary>
    ''' Each call signs in anew as U5 with hospital M5, outlet O51 and counter C1, so every request
    ''' runs in a fresh session.
    ''' </summary>
    Private Shared Function List(ByVal reqType As String, ByVal ParamArray args() As String) As String
        Return Site.SignedIn("U5", "M5", "O51", "C1").Page(reqType, args)
    End Function

    <Fact>
    Public Sub BillingMedicineListShowsStockGenericAndMarks()
        ' The search is lower case, yet the red span shows the name's own upper-case letters, so
        ' matching ignores case. With isZroStock N, DOLOMITE, which has no stock rows, is left
        ' out, and IT54 is left out by hospital.
        Dim answer = List("Billing_GetMedicineList", "MhCode", "M5", "OuCode", "O51", "sId", "row1", "isZroStock", "N", "searchval", "dolo", "GenericDisp", "Y")
        Assert.Contains("<span style='color:red'>DOLO</span> 650 <span class='spnGenericPB'>( Generic: PARACETAMOL )</span> <span style='color:gray'>( Stock: 8.00 )</span>", answer)
        Assert.Contains("#660099", answer)
        Assert.Contains("#cc00cc", answer)
        Assert.Contains("InsertMedicineList('DOLO 650','IT51','MC1','TAB','','N','N','NOS','N','1.00','Y','Y','0.00','0.00','0.00','GST 12','TX1','12.00','0.00','0.00','','RL','row1','1.00');", answer)
        Assert.Contains("( Stock: 20.00 )", answer)
        Assert.Contains("InsertMedicineList('DOLO\u0027S GEL','IT55',", answer)
        Assert.DoesNotContain("DOLOMITE", answer)
        Assert.DoesNotContain("ELSEWHERE", answer)
    End Sub

    <Fact>
    Public Sub MedicineListsItemsWithoutStockOnlyWithIsZroStock()
        ' DOLOMITE, absent when isZroStock is N, appears here with the (No Stock) tag.
        Dim answer = List("Billing_GetMedicineList", "MhCode", "M5", "OuCode", "O51", "sId", "row1", "isZroStock", "Y", "searchval", "dolomite", "categoryCode", "MC1")
        Assert.Contains("<span style='color:red'>DOLOMITE</span> <span style='color:rgba(240, 138, 9, 1);font-size: 10px;'>(No Stock)</span>", answer)
    End Sub

    <Fact>
    Public Sub MedicineListColoursTheSchemesItemsByApproval()
        ' Under SC1, an item needing approval and one not needing it get different backgrounds. An
        ' item outside the scheme gets a plain entry, and isZroStock Y keeps DOLOMITE in the list.
        Dim answer = List("Billing_GetMedicineList", "MhCode", "M5", "OuCode", "O51", "sId", "r", "isZroStock", "Y", "schemeCode", "SC1", "paymentmode", "C", "searchval", "dolo")
        Assert.Contains("<li style ='background-color :rgb(193,171,255) ;'><a href='javascript:void(0)' onclick=""javascript:InsertMedicineList('DOLO 650'", answer)
        Assert.Contains("<li  style ='background-color :rgb(255,193,171) ;'><a href='javascript:void(0)' onclick=""javascript:InsertMedicineList('DOLO SYRUP'", answer)
        Assert.Contains("<li><a href='javascript:void(0)' onclick=""javascript:InsertMedicineList('DOLOMITE'", answer)
    End Sub

    <Fact>
    Public Sub GetMedicineListWritesTheShortList()
        ' The short list orders its InsertMedicineList arguments differently from the billing
        ' list. Category MC2 narrows the dolo matches to the syrup.
        Dim answer = List("GetMedicineList", "MhCode", "M5", "OuCode", "O51", "sId", "row2", "isZroStock", "N", "categoryCode", "MC2", "searchval", "dolo")
        Assert.Contains("InsertMedicineList('DOLO SYRUP','IT53','NOS','N','1.00','Y','Y','row2','0.00','0.00','SYR','N','N','','1.00','1.00');"">" &
                        "<span style='color:red'>DOLO</span> SYRUP</a></li>", answer)
        Assert.DoesNotContain("DOLO 650", answer)
    End Sub

    <Fact>
    Public Sub MedicineListAliasAndCategoryShowTheMatchingCategories()
        ' The alias list matches and highlights the alias, so ta finds TAB only.
        Dim aliases = List("Billing_GetMedicineListAlias", "searchval", "ta")
        Assert.Contains("InsertMedicineListAlias('TAB','TABLETS','MC1');"">" & "<span style='color:red'>TA</span>B</a>", aliases)
        Assert.DoesNotContain("SYR", aliases)
        ' The category list matches and highlights the description, so syr finds SYRUPS.
        Dim category = List("Billing_GetMedicineCategory", "searchval", "syr")
        Assert.Contains("InsertMedicineListAlias('SYR','SYRUPS','MC2');"">" & "<span style='color:red'>SYR</span>UPS</a>", category)
    End Sub

    <Fact>
    Public Sub ItemByCategoryListsTheCategorysItems()
        ' Items are listed by category without regard to stock: IT52 shows though it has no stock,
        ' and IT53 is left out as an MC2 item.
        Dim answer = List("Billing_GetItemByCategory", "MhCode", "M5", "OuCode", "O51", "categoryCode", "MC1", "searchval", "dolo")
        Assert.Contains("InsertMedList('IT51','DOLO 650','MC1');", answer)
        Assert.Contains("InsertMedList('IT52','DOLOMITE','MC1');", answer)
        Assert.DoesNotContain("IT53", answer)
    End Sub

    <Fact>
    Public Sub BarcodeListsTheOutletsUnexpiredBatchesThatMatch()
        ' BT0's barcode also matches 8901, but the batch has expired, so it is missing.
        Dim answer = List("PB_Barcode", "OuCode", "O51", "sId", "row3", "searchval", "8901")
        Assert.Contains("InsertBarcode('890111','BT1','IT51','DOLO 650','NOS',", answer)
        Assert.Contains(">" & "<span style='color:red'>8901</span>11</a>", answer)
        Assert.DoesNotContain("BT0", answer)
        Assert.Contains("InsertBarcode('770155','BT5','IT55','DOLO\u0027S GEL',", List("PB_Barcode", "OuCode", "O51", "sId", "row3", "searchval", "7701"))
        ' All stock rows belong to O51, so O52 finds nothing.
        Assert.Contains("No Data Found", List("PB_Barcode", "OuCode", "O52", "sId", "row3", "searchval", "8901"))
    End Sub

    <Fact>
    Public Sub BatchListByStockListsTheItemsBatchesInStock()
        ' The expired BT0 is offered here, but the zero-quantity BT2 is not. IT52 has no stock
        ' rows, which gives Batch Not Found.
        Dim answer = List("Billing_GetBatchListByStock", "OuCode", "O51", "itemCode", "IT51", "sId", "row4", "saletype", "S", "searchval", "bt")
        Assert.Contains("InsertBatch('BT1',", answer)
        Assert.Contains("InsertBatch('BT0',", answer)
        Assert.DoesNotContain("BT2", answer)
        Assert.Contains("'row4','IT51');"">" & "<span style='color:red'>BT</span>1</a>", answer)
        Assert.Contains("Batch Not Found", List("Billing_GetBatchListByStock", "OuCode", "O51", "itemCode", "IT52", "sId", "row4", "saletype", "S", "searchval", "bt"))
    End Sub

    <Fact>
    Public Sub TaxListsTheMatchingTaxes()
        ' The rates 12 and 1 come back as 12.00 and 1.00, and CtrlID is passed on as an InsertTax
        ' argument.
        Assert.Contains("InsertTax('GST 12','TX1','12.00','ctl1','1.00');"">GST 12</a>", List("Billing_GetTax", "searchval", "gst", "CtrlID", "ctl1"))
    End Sub

    <Fact>
    Public Sub GenericCombListsTheMatchingGenerics()
        ' The generic search reads its text from Word rather than searchval.
        Assert.Contains("InsertGenericComb('PARACETAMOL','CM1');"">" & "<span style='color:red'>PARA</span>CETAMOL</a>", List("Billing_GetGenericComb", "Word", "para"))
    End Sub
End Class
