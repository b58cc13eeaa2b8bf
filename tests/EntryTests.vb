Imports Xunit

Public Class EntryTests

    ''' <summary>The footer and store fields as the page's script leaves them once a store is chosen and an issue row clicked.</summary>
    Public Shared Function Issue(ByVal store As String, ByVal issueLine As Integer, ByVal qty As String) As Dictionary(Of String, String)
        ' Builds the values from the issue line's database rows rather than fixed text, so they
        ' follow whatever the test data holds. The store row is joined by its code alone, only to
        ' supply its description.
        Dim r As DataRow = Rows("SELECT I.SI_NO, I.SIN_QTY, B.*, T.IT_DESC, T.IT_ALIAS, C.MCC_CODE, C.MCC_DESC, C.MCC_BATCHRQD, S.PSC_DESC FROM STORE_ISSUE I" &
            " JOIN ITEM_BATCH B ON B.ITC_SLNO = I.ITC_SLNO JOIN ITEM T ON T.IT_CODE = B.IT_CODE JOIN ITEM_CATEGORY C ON C.MCC_CODE = T.MCC_CODE" &
            " JOIN STORE S ON S.ST_CODE = @p1 WHERE I.SIC_SLNO = @p0", issueLine, store).Rows(0)
        ' Rates are formatted with two decimals and the issue quantity as an integer, the way the
        ' footer fields show them. hdnFooterSSlno carries the issue line key.
        Return New Dictionary(Of String, String) From {
            {"Sel_StoreList", store}, {"hdnStoreCode", store}, {"hdnRequsetFrom", r("PSC_DESC")},
            {"txt_MedCat", r("MCC_DESC")}, {"hdnFooterMedCatCode", r("MCC_CODE")}, {"txt_MedAlias", r("IT_ALIAS")},
            {"txt_MedList", r("IT_DESC")}, {"hdnFooterMedCode", r("IT_CODE")}, {"hdnbatchMandatory", r("MCC_BATCHRQD")},
            {"txt_Batch", r("ITC_BATCHNO")}, {"hdnFooterBatch", r("ITC_BATCHNO")}, {"txt_IssNo", r("SI_NO")}, {"txt_IssQty", CInt(r("SIN_QTY"))},
            {"txt_SRate", CDec(r("ITN_MRP")).ToString("0.00")}, {"hdnFooterPRate", CDec(r("ITN_PRATE")).ToString("0.00")},
            {"hdnFooterDocType", r("ITC_DOCTYPE")}, {"hdnFooterDocNo", r("ITC_DOCNO")}, {"hdnFooterSSlno", issueLine},
            {"hdnFooterItcSlno", r("ITC_SLNO")}, {"txt_Qty", qty}}
    End Function

    Private Shared Function Add(ByVal site As Site, ByVal fields As Dictionary(Of String, String)) As String
        Return site.Click("StoreReqImagebtnAdd", fields)
    End Function

    <Fact>
    Public Sub StoreNumberIsTheStoresNextReturnNumber()
        ' With 000041 the highest number of store S02, the next number is 41 + 1 padded to six
        ' digits: 000042.
        Rows("INSERT INTO STORE_RETURN (SM_NO, ST_CODE, OUC_CODE, SM_DATE) VALUES ('000041', 'S02', 'W02', NOW())")
        Assert.Equal("000042", Site.SignedIn().Method("getSmNo", New With {.storeCode = "S02"}))
    End Sub

    <Fact>
    Public Sub ItemLookupFindsByNameAliasOrCode()
        Dim site As Site = Site.SignedIn()
        ' Each search text must match exactly one item, because Single fails the test on zero or
        ' several matches.
        Dim found = CType(site.Method("getItemList", New With {.searchText = "amox"}), Object())
        Dim item = CType(found.Single(), Dictionary(Of String, Object))
        Assert.Equal({"IT002", "Amoxicillin 250mg Capsule", "AMX250", "DRG", "Drugs", "Y"},
                     {item("MedCode"), item("MedDesc"), item("MedAlias"), item("MedCatCode"), item("MedCatName"), item("MCC_BATCHRQD")})
        Assert.Equal("IT004", CType(CType(site.Method("getItemList", New With {.searchText = "syr5"}), Object()).Single(), Dictionary(Of String, Object))("MedCode"))
    End Sub

    <Fact>
    Public Sub IssuesOfTheItemWithinThePeriodOnly()
        Dim site As Site = Site.SignedIn()
        ' The fill markup must contain the month option of the period chooser.
        Assert.Contains("Name='MainRad' value='M'", CStr(site.Method("BindFillItem", New Dictionary(Of String, Object))))
        ' Within one month, issue 000011 falls inside the period and 000008 outside. Widening to
        ' one year brings 000008 in, and its row shows the recalled-batch marker.
        Dim lastMonth As String = site.Method("BindItem", New With {.itemCode = "IT001", .dType = "M", .dayVal = 1})
        Assert.Contains("000011", lastMonth)
        Assert.DoesNotContain("000008", lastMonth)
        Dim lastYear As String = site.Method("BindItem", New With {.itemCode = "IT001", .dType = "Y", .dayVal = 1})
        Assert.Contains("000008", lastYear)
        Assert.Contains("title='Recalled Batch'", lastYear)
        ' IT004 has no issue in the last 10 days, so the not-found text comes back instead of
        ' rows.
        Assert.Contains("Item Details Not Found.", CStr(site.Method("BindItem", New With {.itemCode = "IT004", .dType = "D", .dayVal = 10})))
    End Sub

    <Fact>
    Public Sub AddedItemShowsWithItsNumbersAndTheTotal()
        Dim site As Site = Site.SignedIn()
        ' Ten returned at a selling rate of 2.00 gives a total of 20.00, so the total uses the
        ' rate shown in SRate.
        Add(site, Issue("S03", 1, "10"))
        Assert.Equal("Paracetamol 500mg Tablet", site.Value("hdnMedName"))
        Assert.Equal({"000011", "100", "10", "2.00", "PB101"}, {site.Value("hdnIssNo"), site.Value("hdnIssQty"), site.Value("hdnQty"), site.Text("SRate"), site.Text("lblBatchRqd")})
        Assert.Equal("20.00", site.Value("txtTotalAmount"))
    End Sub

    Public Shared ReadOnly AddChecks As TheoryData(Of String, String, String, String) = New TheoryData(Of String, String, String, String) From {
        {"W01", "hdnStoreCode", "", "Select Any Store"},
        {"W01", "hdnFooterMedCode", "", "Item, Medicine not selected"},
        {"W02", "hdnFooterBatch", "", "Please Select Batch#"},
        {"W01", "txt_Qty", "", "Enter Return Qty"},
        {"W01", "txt_Qty", "0", "Return Qty should be greater than Zero"},
        {"W01", "txt_IssNo", "", "Please Select Issue No. "},
        {"W01", "txt_Qty", "101", "Return Qty should be less than or equal to Issue Qty"}}

    <Theory, MemberData(NameOf(AddChecks))>
    Public Sub AddChecksTheFooter(ByVal outlet As String, ByVal field As String, ByVal value As String, ByVal message As String)
        Dim site As Site = Site.SignedIn(outlet)
        Dim fields = Issue("S03", If(outlet = "W01", 1, 6), "10")
        fields(field) = value
        Add(site, fields)
        Assert.Contains("ShowError('Warning','" & message & "')", site.Html)
        ' No item row may appear after a refused add.
        Assert.Null(site.Value("hdnMedName"))
    End Sub

    <Fact>
    Public Sub SameItemAndBatchTwiceIsRefused()
        Dim site As Site = Site.SignedIn()
        Add(site, Issue("S03", 1, "10"))
        Add(site, Issue("S03", 1, "5"))
        ' The same issue line added twice is refused even with a different quantity, because item
        ' and batch repeat.
        Assert.Contains("ShowError('Warning','Request Already Added')", site.Html)
    End Sub

    <Fact>
    Public Sub EditedRowIsUpdatedDeletedRowGoesAndClearEmptiesTheFooter()
        Dim site As Site = Site.SignedIn()
        Add(site, Issue("S03", 1, "10"))
        Add(site, Issue("S03", 2, "4"))
        ' Edit loads the first row back into the footer with its purchase rate of 1.20. Re-adding
        ' with only a new quantity updates that row rather than adding a new one.
        site.Click("DietListingimgEdit")
        Assert.Equal({"Paracetamol 500mg Tablet", "10", "1.20"}, {site.Value("txt_MedList"), site.Value("txt_Qty"), site.Value("hdnFooterPRate")})
        Add(site, New Dictionary(Of String, String) From {{"txt_Qty", "7"}})
        Assert.Equal({"7", "4"}, site.Values("hdnQty"))
        Assert.Equal("41.00", site.Value("txtTotalAmount"))
        site.Click("DietListingimgDelete")
        Assert.Equal("27.00", site.Value("txtTotalAmount"))
        Assert.Equal("Amoxicillin 250mg Capsule", site.Value("hdnMedName"))
        ' Clear must empty the footer fields even when they hold typed values.
        site.Click("StoreReqImagebtnClear", New Dictionary(Of String, String) From {{"txt_MedList", "Cotton"}, {"txt_Qty", "3"}})
        Assert.Equal({"", ""}, {site.Value("txt_MedList"), site.Value("txt_Qty")})
    End Sub

    <Fact>
    Public Sub SaveStoresTheReturnAndItsItems()
        Dim site As Site = Site.SignedIn()
        ' The number is read before saving, and afterwards the next number must be one higher, so
        ' the save consumed exactly this number.
        Dim number As String = site.Method("getSmNo", New With {.storeCode = "S04"})
        Add(site, Issue("S04", 4, "2"))
        ' The apostrophe in received-by exercises the quote round trip: the stored value must
        ' equal the typed text.
        site.Click("SaveButton", New Dictionary(Of String, String) From {{"txtReceivedBy", "Ravi D'Souza"}, {"txtRemarks", "Excess stock"}})
        Assert.Contains("ShowError('Info','Data Saved Successfully')", site.Html)
        Assert.Contains("UserMsgBox('Do you want to print ?','Print Confirmation')", site.Html)
        Assert.Null(site.Value("hdnMedName"))
        Dim saved As DataRow = Rows("SELECT * FROM STORE_RETURN R JOIN STORE_RETURN_ITEM I ON I.SM_SLNO = R.SM_SLNO WHERE R.ST_CODE = 'S04' AND R.SM_NO = @p0", number).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"W01", "U001", "Anita Joseph", "Ravi D'Souza", "Excess stock", "IT003", "000005"},
                     {saved("OUC_CODE"), saved("SM_USER"), saved("SM_REQUSER"), saved("SM_RECEIVEDBY"), saved("SMC_ENTREMARKS"), saved("IT_CODE"), saved("SI_NO")})
        ' The stored amount of 190 is not 2 × the purchase rate 80 (which would be 160), so it is
        ' derived from a rate other than SRI_PRATE.
        Assert.Equal({190D, 10D, 2D, 80D}, {saved("SM_AMOUNT"), saved("SRI_ISSQTY"), saved("SRI_QTY"), saved("SRI_PRATE")})
        ' The page must carry the new key in data-code.
        Assert.Contains("data-code=""" & saved("SM_SLNO").ToString() & """", site.Html)
        Assert.Equal(CInt(number) + 1, CInt(site.Method("getSmNo", New With {.storeCode = "S04"})))
        ' A second save with no items left in the grid is refused with a warning.
        site.Click("SaveButton")
        Assert.Contains("ShowError('Warning','Add Any Item')", site.Html)
    End Sub

End Class
