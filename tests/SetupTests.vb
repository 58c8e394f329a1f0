Imports Xunit

''' <summary>The session check, PB_SetMHCode and the outlet, counter and OPD set-up.</summary>
Public Class SetupTests
    <Fact>
    Public Sub WithoutSignInThePageAnswersSessionExpired()
        ' A Site that never went through SignIn.aspx has no session, so the page answers Session
        ' Expired. instead of an outlet list.
        Assert.Equal("Session Expired.", New Site().Page("PB_SetBLOutLet", "MHCODE", "H1"))
    End Sub

    <Fact>
    Public Sub SetMHCodeAnswersTheMHCode()
        Assert.Equal("H7", Site.SignedIn("U7").Page("PB_SetMHCode", "MH_Code", "H7", "Out_Code", "O7", "CounterCode", "C7"))
        ' The echoed code is HTML-encoded, so < comes back as &lt;.
        Assert.Equal("H&lt;7", Site.SignedIn("U7").Page("PB_SetMHCode", "MH_Code", "H<7", "Out_Code", "O7", "CounterCode", "C7"))
    End Sub

    <Fact>
    Public Sub SetBLOutLetListsTheHospitalsOutletsAndOnlyTheUsersWithUserOutlet()
        ' Hospital M3 and user U3 appear in no other seeded rows, so the outlets listed are just
        ' these.
        Site.Add("PHARMACY (OU_CODE, MH_CODE, PHC_NAME)", "O31", "M3", "Main Pharmacy")
        Site.Add("PHARMACY (OU_CODE, MH_CODE, PHC_NAME)", "O32", "M3", "Ward Pharmacy")
        Site.Add("PHARMACY (OU_CODE, MH_CODE, PHC_NAME)", "O33", "M4", "Other Hospital")
        Site.Add("USEROUTLET (US_CODE, OU_CODE)", "U3", "O31")
        Dim s = Site.SignedIn("U3")
        Dim all = s.Page("PB_SetBLOutLet", "MHCODE", "M3")
        ' The list opens with a --Select-- option of value 0.
        Assert.Contains("<Option value=0>--Select--</Option>", all)
        Assert.Contains("<Option value=O31>Main Pharmacy</Option>", all)
        Assert.Contains("<Option value=O32>Ward Pharmacy</Option>", all)
        Assert.DoesNotContain("O33", all)
        ' With UserOutlet Y, only outlets linked to the user in USEROUTLET remain, so O32 drops
        ' out.
        Dim mine = s.Page("PB_SetBLOutLet", "MHCODE", "M3", "UserOutlet", "Y")
        Assert.Contains("<Option value=O31>Main Pharmacy</Option>", mine)
        Assert.DoesNotContain("O32", mine)
    End Sub

    <Fact>
    Public Sub SetBLCounterListsTheHospitalsCounters()
        Site.Add("PHCOUNTER (PC_CNTRCODE, MH_CODE, PCC_DESC)", "C51", "M5", "Counter One")
        Site.Add("PHCOUNTER (PC_CNTRCODE, MH_CODE, PCC_DESC)", "C52", "M6", "Elsewhere")
        ' Counters are filtered by hospital, so C52 of M6 stays out.
        Dim answer = Site.SignedIn("U5").Page("PB_SetBLCounter", "MHCODE", "M5")
        Assert.Contains("<Option value=C51>Counter One</Option>", answer)
        Assert.DoesNotContain("C52", answer)
    End Sub

    <Fact>
    Public Sub SetBLOPDShowsTheOutletsOPDAndNoOPDCellsForN()
        Site.Add("OPD (OPD_CODE, OPDC_DESC)", "OP1", "General OPD")
        Site.Add("PHARMACY (OU_CODE, MH_CODE, PHC_NAME, PHC_OPDCODE)", "O61", "M6", "OPD Pharmacy", "OP1")
        Site.Add("PHARMACY (OU_CODE, MH_CODE, PHC_NAME)", "O62", "M6", "Plain Pharmacy")
        Dim s = Site.SignedIn("U6")
        Dim withOpd = s.Page("PB_SetBLOPD", "oucode", "O61")
        ' O61 names OPD OP1, so its description fills the label and its code fills the hidden
        ' field.
        Assert.Contains("<span id='DoctorContentPlaceHolder_lblopd' >General OPD</span>", withOpd)
        Assert.Contains("<input id='OPDcode' type='hidden'  value=OP1 />", withOpd)
        Dim withoutOpd = s.Page("PB_SetBLOPD", "oucode", "O62")
        Assert.Contains("<input id='outletwise'", withoutOpd)
        ' O62 has no OPD code, so the answer keeps the outletwise input and carries no OPD text at
        ' all.
        Assert.DoesNotContain("OPD", withoutOpd)
    End Sub

    <Fact>
    Public Sub OutletListListsTheOutletsWhoseNameHoldsTheSearch()
        Site.Add("PHARMACY (OU_CODE, MH_CODE, PHC_NAME)", "O81", "M8", "Casualty Store")
        Dim s = Site.SignedIn("U8")
        ' casualty matches Casualty Store regardless of case, and the red span keeps the stored
        ' casing. U8 signs in without a hospital.
        Dim answer = s.Page("OutletList", "searchval", "casualty")
        Assert.Contains("onclick=""javascript:InsertOutlet('Casualty Store','O81');"">", answer)
        Assert.Contains("<span style='color:red'>Casualty</span> Store", answer)
        ' A search that matches no outlet name answers No Data Found.
        Assert.Contains("No Data Found", s.Page("OutletList", "searchval", "nowhere at all"))
    End Sub
End Class
