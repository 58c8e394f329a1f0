Imports Xunit

''' <summary>The remaining pick lists: packages, common medicines, customers, discount and credit authorities, diagnoses, ICD codes and colours.</summary>
Public Class LookupTests
    ''' <summary>
    ''' The shared constructor seeds the lookup data once for the class. All tests here read the
    ''' same rows and none of them changes those rows.
    ''' </summary>
    Shared Sub New()
        Site.Add("COMMONMEDICINEMAST (CO_CODE, COC_DESC, US_CODE)", "CO61", "FEVER KIT", "U61")
        Site.Add("COMMONMEDICINEMAST (CO_CODE, COC_DESC, US_CODE)", "CO62", "FEVER PACK", "U62")
        Site.Add("CUSTOMER (CU_CODE, CUC_NAME, CUC_GSTIN)", "CU61", "RAMESH STORES", "GST61")
        Site.Add("CUSTOMER (CU_CODE, CUC_NAME, CUC_GSTIN)", "CU62", "RAMESH TRADERS", "GST62")
        Site.Add("DISCAUTHORITY (DA_CODE, DAC_DESC)", "DA1", "Medical Superintendent")
        Site.Add("DISCCATEGORY (DC_CODE, DCC_DESC)", "DC1", "Staff Discount")
        Site.Add("CREDITAUTHORITY (CA_CODE, CAC_DESC)", "CA1", "Insurance Desk")
        Site.Add("ICD (IC_CODE, ICC_DESC, ICC_VERSION, IT_CODE)", "A09", "Acute gastroenteritis", "10", "ICD1")
        Site.Add("ICD (IC_CODE, ICC_DESC, ICC_VERSION, IT_CODE)", "B01", "Varicella", "10", "ICD2")
        Site.Add("RGBMAST (RG_CODE, RGC_DESC, RGC_VALUE)", "RG1", "Light Blue", "173,216,230")
    End Sub

    ''' <summary>
    ''' Every lookup is requested as user U61 at outlet O61, which owns common medicine CO61 and not
    ''' CO62.
    ''' </summary>
    Private Shared Function List(ByVal reqType As String, ByVal ParamArray args() As String) As String
        Return Site.SignedIn("U61", "H1", "O61", "C1").Page(reqType, args)
    End Function

    <Fact>
    Public Sub PackageMedicineListsTheMatchingPackages()
        Dim answer = List("PB_GetPackageMedicine", "Word", "fever", "ctrlId", "ctl1")
        ' The matched word is wrapped in a red span, keeping its stored case. When ctrlId is
        ' given, it becomes the second argument of InsertPackage.
        Assert.Contains("InsertPackage('FEVER KIT','ctl1','CO61');"">" & "<span style='color:red'>FEVER</span> KIT</a>", answer)
        Assert.Contains("InsertPackage('FEVER PACK','ctl1','CO62');", answer)
    End Sub

    <Fact>
    Public Sub PackageWithAPacCodeAndCustomerWithACustCodeListOnlyThatOne()
        ' With PacCode given, only that package is listed. Without ctrlId, the InsertPackage call
        ' has only the description and the code.
        Dim package = List("PB_GetPackageMedicine", "Word", "fever", "CustCode", "CU61", "PacCode", "CO62")
        Assert.Contains("InsertPackage('FEVER PACK','CO62');", package)
        Assert.DoesNotContain("CO61", package)
        Assert.DoesNotContain("CO61", List("PB_GetPackageMedicine", "Word", "fever", "PacCode", "CO62"))
        ' With only CustCode given, the package list is not narrowed: CO61 still appears.
        Assert.Contains("InsertPackage('FEVER KIT','CO61');", List("PB_GetPackageMedicine", "Word", "fever", "CustCode", "CU61"))
        Dim customer = List("Billing-GetCustomer", "Word", "ramesh", "CustCode", "CU62")
        Assert.Contains("InsertCustomer('RAMESH TRADERS','CU62','GST62');", customer)
        Assert.DoesNotContain("CU61", customer)
    End Sub

    <Fact>
    Public Sub CommonMedicineListsTheUsersOwn()
        ' Only U61's own common medicine is listed, so CO62, which belongs to U62, is absent.
        Dim answer = List("PB_CommonMedicine", "Word", "fever")
        Assert.Contains("InsertCommonMedicine('FEVER KIT','CO61');", answer)
        Assert.DoesNotContain("CO62", answer)
    End Sub

    <Fact>
    Public Sub CustomerListsTheMatchingCustomers()
        Dim answer = List("Billing-GetCustomer", "Word", "ramesh", "ctrlId", "ctl2")
        Assert.Contains("InsertCustomer('RAMESH STORES','ctl2','CU61','GST61');"">" & "<span style='color:red'>RAMESH</span> STORES</a>", answer)
        Assert.Contains("InsertCustomer('RAMESH TRADERS','ctl2','CU62','GST62');", answer)
    End Sub

    <Fact>
    Public Sub DiscAuthorityListsTheMatchesOrNoDataFound()
        ' The highlight can fall in the middle of a word: "super" marks "Super" inside
        ' "Superintendent". A search with no match returns "No Data Found".
        Assert.Contains("InsertDiscountAuthorityList('Medical Superintendent','DA1');"">Medical <span style='color:red'>Super</span>intendent</a>", List("Billing_GetDiscAuthorityList", "searchval", "super"))
        Assert.Contains("No Data Found", List("Billing_GetDiscAuthorityList", "searchval", "nobody"))
    End Sub

    <Fact>
    Public Sub DiscCategoryListsTheMatches()
        Assert.Contains("InsertDiscountCategoryList('Staff Discount','DC1');", List("Billing_GetDiscCategoryList", "searchval", "staff"))
    End Sub

    <Fact>
    Public Sub CreditAuthorityListsTheMatches()
        Assert.Contains("InsertAuthority('Insurance Desk','CA1');", List("Billing_GetCreditAuthority", "searchval", "desk"))
    End Sub

    <Fact>
    Public Sub DiagnosisListShowsEachMatchOnceHighlighted()
        Dim answer = List("PH-GetDiagnosisList", "DoCode", "D1", "PtNo", "P1", "Mode", "M", "ipop", "O", "searchval", "acute")
        ' Each InsertDiagnosis call passes the ICD code, the description, the version, the mode
        ' and the item code, in that order.
        Assert.Contains("InsertDiagnosis('A09','Acute gastroenteritis','10','M','ICD1');"">" & "<span style='color:red'>Acute</span> gastroenteritis</a></li>", answer)
        Assert.DoesNotContain("Varicella", answer)
    End Sub

    <Fact>
    Public Sub ICDListShowsCodesUpToTheLimit()
        ' Both A09 and B01 hold a "1" in their item or ICD code, yet only A09 is expected in the
        ' list.
        Dim answer = List("PH-GetICDList", "DoCode", "D1", "PtNo", "P1", "Mode", "M", "ipop", "O", "searchval", "1")
        Assert.Contains("InsertICD('A09','Acute gastroenteritis','10','M','ICD1');"">A09          Acute gastroenteritis</a>", answer)
        Assert.DoesNotContain("B01", answer)
    End Sub

    <Fact>
    Public Sub RgbDetailsListsTheMatchingColours()
        ' The colour value is passed as the third InsertRgbDetails argument exactly as stored, for
        ' example "173,216,230".
        Assert.Contains("InsertRgbDetails('RG1','Light Blue','173,216,230');"">Light <span style='color:red'>Blue</span></a>", List("Param_GetRgbDetails", "searchval", "blue"))
        Assert.Contains("No Data Found", List("Param_GetRgbDetails", "searchval", "purple"))
    End Sub
End Class
