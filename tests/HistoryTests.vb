Imports Xunit

Public Class HistoryTests

    ''' <summary>A saved return of one item (IT001, batch PB101, 3 of issue 000011 at 1.20, selling 2.00); its key.</summary>
    Private Shared Function Saved(ByVal number As String, Optional ByVal outlet As String = "W01", Optional ByVal store As String = "S03",
                                  Optional ByVal age As String = "0 DAY", Optional ByVal cancel As String = "N", Optional ByVal issued As String = "N") As String
        ' The age is spliced in as an interval, such as 10 DAY, to backdate SM_DATE, while the
        ' other values are bound. RETURNING yields the generated key, which is what the helper
        ' returns as a string.
        Dim key As String = Rows("INSERT INTO STORE_RETURN (SM_NO, ST_CODE, OUC_CODE, SM_DATE, SM_REQUSER, SM_RECEIVEDBY, SMC_ENTREMARKS, SMC_CANCEL, SM_ISSUED)" &
            " VALUES (@p0, @p1, @p2, NOW() - INTERVAL " & age & ", 'Anita Joseph', 'Ravi', 'Expired soon', @p3, @p4) RETURNING SM_SLNO", number, store, outlet, cancel, issued).Rows(0)(0).ToString()
        ' Each saved return gets exactly one item at order 1: issue quantity 100, with 3 returned
        ' at a purchase rate of 1.20.
        Rows("INSERT INTO STORE_RETURN_ITEM (SM_SLNO, SRI_ORDER, IT_CODE, SI_NO, SRI_ISSQTY, SRI_QTY, SRI_PRATE, ITC_DOCTYPE, ITC_DOCNO, ITC_SLNO, SIC_SLNO)" &
            " VALUES (@p0, 1, 'IT001', '000011', 100, 3, 1.20, 'GRN', 'G0101', '1', '1')", key)
        Return key
    End Function

    Private Shared Function Search(ByVal site As Site, ByVal docId As String, Optional ByVal store As String = "--All--",
                                   Optional ByVal fromDate As String = Nothing) As String
        ' Only the given fields are posted, so the dates keep what the page already holds. A store
        ' of --All-- means no store filter.
        Dim fields As New Dictionary(Of String, String) From {{"txtDocId", docId}, {"selStore", store}}
        If fromDate IsNot Nothing Then fields("txtFromDate") = fromDate
        Return site.Click("btnSearch", fields)
    End Function

    ''' <summary>Signs in and views the return of that number (searched from the given date, else from yesterday).</summary>
    Private Shared Function Viewed(ByVal number As String, Optional ByVal fromDate As String = Nothing) As Site
        Dim site As Site = Site.SignedIn()
        Search(site, number, fromDate:=fromDate)
        ' Opens the listed return through its edit button, so the number must match the return the
        ' search lists.
        site.Click("ListingimgEdit")
        Return site
    End Function

    <Fact>
    Public Sub SearchListsTheOutletsMatchingReturns()
        ' Four returns are saved: one plain, one cancelled at S04, one of another outlet and one
        ' ten days old. The default search covers yesterday to today for the signed-in outlet, so
        ' only the first two show, the cancelled one included.
        Saved("000601") : Saved("000602", store:="S04", cancel:="Y") : Saved("000690", outlet:="W02") : Saved("000691", age:="10 DAY")
        Dim site As Site = Site.SignedIn()
        Dim found As String = Search(site, "")
        Assert.Contains("000601", found)
        Assert.Contains("000602", found)
        Assert.DoesNotContain("000690", found)
        Assert.DoesNotContain("000691", found)
        ' Filtering by S04 lists only the cancelled return, marked as such. Searching 601 finds
        ' 000601 but not 000602.
        Assert.Contains("<b>Cancelled</b>", Search(site, "", "S04"))
        Assert.DoesNotContain("000601", site.Html)
        Assert.DoesNotContain("000602", Search(site, "601"))
        Assert.Contains("000601", site.Html)
    End Sub

    <Theory>
    <InlineData("txtFromDate", "", "Enter From Date")>
    <InlineData("txtToDate", "", "Enter To Date")>
    <InlineData("txtFromDate", "31/02/2026", "Error in From Date")>
    Public Sub SearchChecksTheDates(ByVal field As String, ByVal value As String, ByVal message As String)
        ' 31/02 is not a real date, so exact parsing fails and gives the date error rather than
        ' the missing-date one.
        Dim site As Site = Site.SignedIn()
        site.Click("btnSearch", New Dictionary(Of String, String) From {{field, value}})
        Assert.Contains("ShowError('Warning','" & message & "')", site.Html)
    End Sub

    <Fact>
    Public Sub ClearResetsTheSearch()
        Saved("000611")
        Dim site As Site = Site.SignedIn()
        ' Clear must restore yesterday-to-today in dd/MM/yyyy, empty the number, unselect S04 and
        ' list again, so today's 000611 appears.
        site.Click("btnClear", New Dictionary(Of String, String) From {{"txtFromDate", "01/01/2020"}, {"txtToDate", "02/01/2020"}, {"txtDocId", "9"}, {"selStore", "S04"}})
        Dim today As Date = Date.Today
        Assert.Equal({today.AddDays(-1).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture),
                      today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), ""},
                     {site.Value("txtFromDate"), site.Value("txtToDate"), site.Value("txtDocId")})
        Assert.DoesNotContain("<option selected=""selected"" value=""S04"">", site.Html)
        Assert.Contains("000611", site.Html)
    End Sub

    <Fact>
    Public Sub ViewShowsTheReturnWithItsItems()
        Dim key As String = Saved("000621")
        Dim site As Site = Viewed("000621")
        ' Three returned at a selling rate of 2.00 gives 6.00. The quantity shows three decimals.
        Assert.Equal({"000621", "City Medical Store", "Ravi", "Paracetamol 500mg Tablet", "PB101", "3.000", "2.00", "6.00"},
                     {site.Text("div_lblDocId"), site.Text("div_SelReqFrom"), site.Value("txtReceivedBy"), site.Value("hdnMedName"),
                      site.Text("lblBatchRqd"), site.Value("hdnQty"), site.Text("SRate"), site.Value("txtTotalAmount")})
        Assert.Contains("Expired soon", site.Html)
        Assert.StartsWith(Date.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), site.Text("div_lblsysdate"))
        ' A viewed return hides the save and item buttons and offers print only.
        Assert.Contains("$('#SaveButton').hide();$('.btnHide').hide();$('#btnPrint').show();", site.Html)
        Assert.Contains("data-code=""" & key & """", site.Html)
        Saved("000622", cancel:="Y")
        ' A cancelled return still opens, but with a warning.
        Assert.Contains("ShowError('Warning','Already Cancelled.')", Viewed("000622").Html)
    End Sub

    <Fact>
    Public Sub ItemNameAndBatchShowAsTheirText()
        ' Item and batch text contain angle brackets. The issue list must encode them as entities,
        ' and the view must show them as text, never as markup.
        Rows("INSERT INTO ITEM VALUES ('IT009', 'Povidone Iodine <Betadine> 5%', 'PVI5', 'DRG');" &
             " INSERT INTO ITEM_BATCH (ITC_SLNO, IT_CODE, ITC_DOCTYPE, ITC_DOCNO, ITC_BATCHNO, ITN_PRATE, ITN_MRP) VALUES (9, 'IT009', 'GRN', 'G0109', 'PV<A>9', 30, 40);" &
             " INSERT INTO STORE_ISSUE (SIC_SLNO, SI_NO, ST_CODE, OUC_CODE, SID_DATE, ITC_SLNO, SIN_QTY) VALUES (99, '000019', 'S03', 'W01', NOW(), 9, 20)")
        Dim key As String = Saved("000625")
        ' Points the saved item at the new item, issue and batch so that the view shows them.
        Rows("UPDATE STORE_RETURN_ITEM SET IT_CODE = 'IT009', SI_NO = '000019', ITC_SLNO = '9', SIC_SLNO = '99' WHERE SM_SLNO = @p0", key)
        Dim site As Site = Site.SignedIn()
        Dim issues As String = site.Method("BindItem", New With {.itemCode = "IT009", .dType = "D", .dayVal = 1})
        Assert.Contains("<td>Povidone Iodine &lt;Betadine&gt; 5% </td>", issues)
        Assert.Contains("value='PV&lt;A&gt;9'", issues)
        site = Viewed("000625")
        Assert.Equal("PV<A>9", site.Text("lblBatchRqd"))
        Assert.DoesNotContain("<Betadine>", site.Html)
    End Sub

    <Fact>
    Public Sub DeleteAsksThenCancelsWithTheReason()
        Dim key As String = Saved("000631")
        Dim site As Site = Viewed("000631")
        site.Click("CancelButton")
        Assert.Contains("UserMsgBox('Do you want to delete?','Confirmation')", site.Html)
        ' Confirming with a reason must leave the row with SMC_CANCEL = Y and that reason, and the
        ' list marks it as cancelled.
        site.Click("MsgButton", New Dictionary(Of String, String) From {{"hdnreason", "Wrong store"}})
        Assert.Contains("ShowError('Info','Data deleted successfully.')", site.Html)
        Assert.Contains("<b>Cancelled</b>", site.Html)
        Assert.Equal({"Y", "Wrong store"}, Rows("SELECT SMC_CANCEL, SM_CANREASON FROM STORE_RETURN WHERE SM_SLNO = @p0", key).Rows(0).ItemArray)
    End Sub

    <Theory>
    <InlineData("000701", "2 MONTH", "N", "N", "Stock process already done. Cannot delete the bill")>
    <InlineData("000702", "0 DAY", "Y", "N", "Already Cancelled.")>
    <InlineData("000703", "0 DAY", "N", "Y", "Cannot Cancel,Already Issued.")>
    Public Sub DeleteIsRefused(ByVal number As String, ByVal age As String, ByVal cancel As String, ByVal issued As String, ByVal message As String)
        ' Each case backdates, cancels or marks the return as issued. The search starts in 2020 so
        ' that the two-month-old return is still listed. The first case expects the stock-process
        ' refusal; the others expect the cancelled and issued refusals.
        Saved(number, age:=age, cancel:=cancel, issued:=issued)
        Dim site As Site = Viewed(number, "01/01/2020")
        site.Click("CancelButton")
        Assert.Contains("ShowError('Warning','" & message & "')", site.Html)
        ' A refused delete must offer no confirmation.
        Assert.DoesNotContain("UserMsgBox(", site.Html)
    End Sub

    <Fact>
    Public Sub PrintShowsTheReturnAndReadiesThePage()
        Dim key As String = Saved("000641")
        Dim site As Site = Site.SignedIn()
        ' The print page is opened directly by key. It must show the number, today's date and the
        ' store, plus the item with its batch and issue number.
        Dim report As String = site.Open(Site.Root & "/stubs/PrintReturn.aspx?code=" & key)
        Assert.Contains("Store Return 000641 of " & Date.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & ", City Medical Store", report)
        Assert.Contains("<td>Paracetamol 500mg Tablet</td><td>PB101</td><td>000011</td>", report)
        site = Viewed("000641")
        site.Click("btnPrint", New Dictionary(Of String, String) From {{"hdnPrint", "Print"}})
        Assert.Equal({"I", "", "000001"}, {site.Value("hdnPageState"), site.Value("hdnPrint"), site.Text("div_lblDocId")})
        Assert.Null(site.Value("hdnMedName"))
    End Sub

    <Fact>
    Public Sub NewAndClearReadyThePageForANewReturn()
        Saved("000651")
        Dim site As Site = Viewed("000651")
        ' Back from a viewed return readies a new one with an empty received-by field.
        site.Click("BackButton")
        Assert.Equal({"I", "000001", ""}, {site.Value("hdnPageState"), site.Text("div_lblDocId"), site.Value("txtReceivedBy")})
        Assert.Null(site.Value("hdnMedName"))
        site.Click("StoreReqImagebtnAdd", EntryTests.Issue("S03", 1, "10"))
        ' Adding an item and then pressing btnCancel must empty both the grid and the total.
        site.Click("btnCancel")
        Assert.Null(site.Value("hdnMedName"))
        Assert.Equal("", site.Value("txtTotalAmount"))
    End Sub

End Class
