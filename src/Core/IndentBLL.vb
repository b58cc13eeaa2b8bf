Imports MySqlConnector
Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Store returns of an outlet, and the settings, clinics, stores, items and issues they rest on.</summary>
    Public Class IndentBLL

        ''' <summary>
        ''' Reads the signed-in outlet from the session. GetOutletSettings uses it as the default
        ''' outlet, and getItemIssue filters issues by it.
        ''' </summary>
        Private Shared Function SessionOutlet() As String
            Return CStr(HttpContext.Current.Session("IndentOutletCode"))
        End Function

        Public Function GetHospitalSettings() As HospitalDto
            ' Reads only the first settings row. Rows(0) throws when the table is empty, so at
            ' least one row must exist.
            Dim row As DataRow = Table("SELECT HS_CENTRALHOSPITAL, HS_CENTRALSTORE, HS_DECIMAL, HS_INVDECIMAL FROM HOSPITAL_SETTINGS LIMIT 1").Rows(0)
            ' Each Y/N column becomes a Boolean by comparing it with "Y", so N or any other value
            ' maps to False. The decimal columns are converted to Integer when they are assigned.
            Return New HospitalDto With {.CentralHospital = row("HS_CENTRALHOSPITAL") = "Y", .CentralStore = row("HS_CENTRALSTORE") = "Y",
                                         .HospitalDecimal = row("HS_DECIMAL"), .HospitalInventoryDecimal = row("HS_INVDECIMAL")}
        End Function

        ''' <summary>Settings of the outlet; an empty outlet code means the signed-in outlet.</summary>
        Public Function GetOutletSettings(ByVal sOutletCode As String, ByVal sClinicCode As String) As OutletSettingsDto
            If sOutletCode = "" Then sOutletCode = SessionOutlet()
            ' Scalar yields Nothing when the outlet has no row. "Y".Equals on that gives False, so
            ' an unknown outlet reads as not stockable instead of failing.
            Return New OutletSettingsDto With {.OutletStockable = "Y".Equals(Scalar("SELECT OUC_STOCKABLE FROM OUTLET WHERE OUC_CODE = @p0", sOutletCode))}
        End Function

        Public Function GetOutlets(ByVal sOutletCode As String) As DataTable
            Return Table("SELECT OUC_CODE, OUC_DESC FROM OUTLET WHERE OUC_CODE = @p0", sOutletCode)
        End Function

        Public Function GetClinic(ByVal sClinicCode As String) As DataTable
            Return Table("SELECT MH_CODE, MHC_DESC AS Mhc_Desc FROM MULTI_HOSPITAL WHERE MH_CODE = @p0", sClinicCode)
        End Function

        Public Function GetAllStores(ByVal sStoreType As String, ByVal sClinicCode As String) As DataTable
            Return Table("SELECT ST_CODE AS StoreCode, PSC_DESC AS StoreDesc FROM STORE WHERE MH_CODE = @p0 ORDER BY PSC_DESC", sClinicCode)
        End Function

        ''' <summary>The given clinic and the clinics that the condition (SQL of the caller, starting with AND) selects, these first.</summary>
        Public Function GetMultiHospitalList(ByVal sHospitalCode As String, ByVal sClinicCode As String, ByVal sCondition As String) As DataTable
            ' The ORDER BY repeats the condition so that the rows it selects sort first: a true
            ' comparison is 1 and a false one is 0, and DESC puts the 1s first. Rows are then
            ' sorted by description. The given clinic comes after them when the condition does not
            ' select it.
            Return Table("SELECT MH_CODE, MHC_DESC FROM MULTI_HOSPITAL WHERE MH_CODE = @p0 OR (1 = 1 " & sCondition & ")" &
                         " ORDER BY (1 = 1 " & sCondition & ") DESC, MHC_DESC", sClinicCode)
        End Function

        ''' <summary>The next return number of the store (SMNO, 6 digits).</summary>
        Public Function getStoreReturnNo(ByVal sStoreCode As String) As DataTable
            Return Table(NextNumberSql, sStoreCode)
        End Function

        ''' <summary>
        ''' Takes the store's highest SM_NO as a number and adds one, then left-pads the result to
        ''' six digits. With 000041 stored, the result is 000042. A store with no returns gets
        ''' 000001 through IFNULL. CAST makes the maximum numeric, so 000100 beats 000099.
        ''' InsertReturnRequest reuses this SQL with FOR UPDATE, so a number shown before saving can
        ''' differ from the stored one if another return is saved in between.
        ''' </summary>
        Private Const NextNumberSql As String = "SELECT LPAD(IFNULL(MAX(CAST(SM_NO AS UNSIGNED)), 0) + 1, 6, '0') AS SMNO FROM STORE_RETURN WHERE ST_CODE = @p0"

        ''' <summary>Store issues of the item to the signed-in outlet within the last n years (Y), months (M) or days (D), newest first.</summary>
        Public Function getItemIssue(ByVal sItemCode As String, ByVal sPeriodType As String, ByVal nPeriod As Integer) As DataTable
            ' Maps the period type to a fixed MySQL interval unit, and any value other than Y or M
            ' falls back to DAY. Only these three literal words are spliced into the SQL; the
            ' count goes in as @p2.
            Dim sUnit As String = If(sPeriodType = "Y", "YEAR", If(sPeriodType = "M", "MONTH", "DAY"))
            ' LBLSLNO numbers the rows 1, 2, ... in the same newest-first order as the result.
            ' CSSD counts the recall rows of the batch, so a non-zero value marks a recalled
            ' batch. With nPeriod 1 and type M, an issue dated more than a month before today is
            ' left out.
            Return Table("SELECT ROW_NUMBER() OVER (ORDER BY I.SID_DATE DESC, I.SIC_SLNO DESC) AS LBLSLNO, I.SIC_SLNO, B.ITC_SLNO, B.IT_CODE," &
                         " B.ITC_DOCTYPE, B.ITC_DOCNO, C.MCC_BATCHRQD AS mcc_batchrqd, B.ITC_BATCHNO, B.ITN_PRATE, B.ITN_MRP, I.SI_NO, I.SID_DATE," &
                         " T.IT_DESC AS MedDesc, B.ITD_EXPDATE, I.SIN_QTY, (SELECT COUNT(*) FROM BATCH_RECALL R WHERE R.ITC_SLNO = B.ITC_SLNO) AS CSSD" &
                         " FROM STORE_ISSUE I JOIN ITEM_BATCH B ON B.ITC_SLNO = I.ITC_SLNO JOIN ITEM T ON T.IT_CODE = B.IT_CODE" &
                         " JOIN ITEM_CATEGORY C ON C.MCC_CODE = T.MCC_CODE" &
                         " WHERE B.IT_CODE = @p0 AND I.OUC_CODE = @p1 AND I.SID_DATE >= CURDATE() - INTERVAL @p2 " & sUnit &
                         " ORDER BY I.SID_DATE DESC, I.SIC_SLNO DESC", sItemCode, SessionOutlet(), nPeriod)
        End Function

        ''' <summary>Items whose name, alias or code holds the text.</summary>
        Public Function GetItemList(ByVal sText As String) As DataTable
            ' The text is wrapped in % so it can match anywhere in the name, alias or code, and
            ' the single @p0 serves all three LIKEs. At most 20 rows come back, sorted by name. A
            ' % or _ inside the search text keeps its LIKE meaning.
            Return Table("SELECT T.IT_CODE AS MedCode, T.IT_DESC AS MedDesc, T.IT_ALIAS AS MedAlias, C.MCC_CODE AS MedCatCode," &
                         " C.MCC_DESC AS MedCatName, C.MCC_BATCHRQD FROM ITEM T JOIN ITEM_CATEGORY C ON C.MCC_CODE = T.MCC_CODE" &
                         " WHERE T.IT_DESC LIKE @p0 OR T.IT_ALIAS LIKE @p0 OR T.IT_CODE LIKE @p0 ORDER BY T.IT_DESC LIMIT 20", "%" & sText & "%")
        End Function

        ''' <summary>
        ''' Inserts one item row under the return key and the given order number. It runs inside the
        ''' caller's transaction, so it commits or rolls back with the rest. A Nothing cancel flag
        ''' is stored as 'I' through IFNULL.
        ''' </summary>
        Private Shared Sub InsertItem(ByVal con As MySqlConnection, ByVal tran As MySqlTransaction, ByVal oReturnKey As Object, ByVal item As StoreNewReturnItem, ByVal nOrder As Integer)
            Command(con, tran, "INSERT INTO STORE_RETURN_ITEM (SM_SLNO, SRI_ORDER, IT_CODE, SI_NO, SRI_ISSQTY, SRI_QTY, SRI_PRATE, ITC_DOCTYPE," &
                    " ITC_DOCNO, ITC_SLNO, SIC_SLNO, SRI_CANCEL) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, IFNULL(@p11, 'I'))",
                    {oReturnKey, nOrder, item.Item_Code, item.IssNo, item.IssQty, item.Smc_Qty, item.Itc_PRate, item.SmcDoc_Type,
                     item.SmcDoc_No, item.Itc_SlNo, item.Iss_SlNo, item.Smc_Cancel}).ExecuteNonQuery()
        End Sub

        ''' <summary>Saves the return and its items in one transaction under the store's next number; the saved return, or Nothing.
        ''' The page hands received-by and remarks with quotes doubled as for SQL text; they are stored as typed.</summary>
        Public Function InsertReturnRequest(ByVal oReturn As StoreNewReturnDto) As StoreNewReturnDto
            ' Only MySqlException is turned into Nothing; exceptions of other types propagate to
            ' the caller.
            Try
                ' Leaving the Using block without Commit disposes of the transaction uncommitted.
                ' That rolls back the master row and any items already inserted.
                Using con As MySqlConnection = Open(), tran As MySqlTransaction = con.BeginTransaction()
                    ' FOR UPDATE holds locks on the rows read until Commit, so a second save that
                    ' reads the same rows waits for this one. ExecuteScalar returns the padded
                    ' text, for example 000042.
                    Dim sNo As String = Command(con, tran, NextNumberSql & " FOR UPDATE", {oReturn.StoreCode}).ExecuteScalar()
                    ' Quotes that the page doubled are undone before binding, because parameters
                    ' need no escaping: text typed as it's arrives as it''s and is stored as it's.
                    ' SM_DATE is the database's NOW(), not the web server clock.
                    Command(con, tran, "INSERT INTO STORE_RETURN (SM_NO, ST_CODE, OUC_CODE, SM_DATE, SM_USER, SM_REQUSER, SM_RECEIVEDBY, SMC_ENTREMARKS, SM_AMOUNT)" &
                            " VALUES (@p0, @p1, @p2, NOW(), @p3, @p4, @p5, @p6, @p7)",
                            {sNo, oReturn.StoreCode, oReturn.outletCode, oReturn.UserCode, oReturn.StoreRetBy, oReturn.ReceivedBy.Replace("''", "'"), oReturn.sEntryRemarks.Replace("''", "'"), oReturn.StoreRetAmount}).ExecuteNonQuery()
                    Dim oKey As Object = Command(con, tran, "SELECT LAST_INSERT_ID()", {}).ExecuteScalar()
                    ' Item order numbers run 1, 2, 3 in list order. An empty item list still saves
                    ' the master row.
                    For i As Integer = 0 To oReturn.RetStoreItem.Count - 1
                        InsertItem(con, tran, oKey, oReturn.RetStoreItem(i), i + 1)
                    Next
                    ' The DTO is filled in only after Commit. On a database failure, the caller
                    ' gets Nothing and the passed object keeps its old key and number.
                    tran.Commit()
                    oReturn.StoreRetSlno = oKey.ToString()
                    oReturn.SrCode = sNo
                    Return oReturn
                End Using
            Catch ex As MySqlException
                Return Nothing
            End Try
        End Function

        ''' <summary>Adds the items whose DbSerialNo is NIL, and updates quantity, rate and cancel flag of the others.</summary>
        Public Function UpdateReturnRequest(ByVal oReturn As StoreNewReturnDto) As Boolean
            Try
                Using con As MySqlConnection = Open(), tran As MySqlTransaction = con.BeginTransaction()
                    For Each item As StoreNewReturnItem In oReturn.RetStoreItem
                        ' Rows not yet stored are marked by DbSerialNo "NIL". Each one gets the
                        ' next free order of the return, read inside the transaction so that items
                        ' inserted earlier in this loop are counted: with orders 1 and 2 stored,
                        ' two new items get 3 and 4.
                        If item.DbSerialNo = "NIL" Then
                            Dim nOrder As Integer = Command(con, tran, "SELECT IFNULL(MAX(SRI_ORDER), 0) + 1 FROM STORE_RETURN_ITEM WHERE SM_SLNO = @p0", {oReturn.StoreRetSlno}).ExecuteScalar()
                            InsertItem(con, tran, oReturn.StoreRetSlno, item, nOrder)
                        Else
                            ' Stored rows are matched by return key and SmcItem_Order. A row that
                            ' is not found updates nothing and raises no error. Item code, issue
                            ' and batch keys are left as stored.
                            Command(con, tran, "UPDATE STORE_RETURN_ITEM SET SRI_QTY = @p0, SRI_PRATE = @p1, SRI_CANCEL = @p2 WHERE SM_SLNO = @p3 AND SRI_ORDER = @p4",
                                    {item.Smc_Qty, item.Itc_PRate, item.Smc_Cancel, oReturn.StoreRetSlno, item.SmcItem_Order}).ExecuteNonQuery()
                        End If
                    Next
                    ' All inserts and updates commit together. A MySqlException in any of them
                    ' rolls back the whole set and yields False.
                    tran.Commit()
                    Return True
                End Using
            Catch ex As MySqlException
                Return False
            End Try
        End Function

        ''' <summary>The outlet's returns between the dates, narrowed by number and store when given; with bWithCancelled the cancelled ones too.</summary>
        Public Function GetStoreReturnList(ByVal oCriteria As StoreNewReturnDto, ByVal bWithCancelled As Boolean) As DataTable
            ' The to-date gets one day added and is compared with <, so its whole day counts. From
            ' and to both set to 01/05 select 01/05 00:00 up to, but not including, 02/05 00:00.
            ' An empty number or store code switches its test off through the = '' branch.
            ' StoreRetSlno is matched here against the return number SM_NO, not the key. A NULL
            ' SMC_CANCEL fails <> 'Y', so such rows appear only with bWithCancelled.
            Return Table("SELECT ROW_NUMBER() OVER (ORDER BY R.SM_DATE DESC, R.SM_SLNO DESC) AS RowSlno, R.SM_SLNO AS StoreReqSlno, R.SM_NO AS SrNo," &
                         " R.SM_DATE AS ReqDate, R.SM_REQUSER AS ReqUser, O.OUC_DESC AS OUTLETNAME, S.PSC_DESC AS StoreDesc, R.SMC_CANCEL" &
                         " FROM STORE_RETURN R JOIN OUTLET O ON O.OUC_CODE = R.OUC_CODE JOIN STORE S ON S.ST_CODE = R.ST_CODE" &
                         " WHERE R.OUC_CODE = @p0 AND R.SM_DATE >= @p1 AND R.SM_DATE < @p2 + INTERVAL 1 DAY AND (@p3 = '' OR R.SM_NO = @p3)" &
                         " AND (@p4 = '' OR R.ST_CODE = @p4) AND (@p5 OR R.SMC_CANCEL <> 'Y') ORDER BY R.SM_DATE DESC, R.SM_SLNO DESC",
                         oCriteria.outletCode, oCriteria.StoreRetFromDate, oCriteria.StoreRetToDate, If(oCriteria.StoreRetSlno, ""), If(oCriteria.StoreCode, ""), bWithCancelled)
        End Function

        ''' <summary>One row per item of the return whose key is StoreRetSlno, with the return's own fields on each.</summary>
        Public Function GetReturnItemList(ByVal oReturn As StoreNewReturnDto) As DataTable
            ' Items flagged C are left out. IndexSlno renumbers the remaining rows 1, 2, ...,
            ' while RowSlno and OrderNo keep the stored order, so stored orders 1 and 3 show as
            ' indexes 1 and 2. Inner joins drop any item whose item, category or batch row is
            ' missing.
            Return Table("SELECT R.SM_RECEIVEDBY AS ReceivedBy, R.SM_NO, R.SM_REQUSER AS ReqUser, R.SM_SLNO AS SrcSlno, R.SMC_ENTREMARKS, R.SM_DATE AS ReqDate," &
                         " DATE_FORMAT(R.SM_DATE, '%d/%m/%Y') AS Smddate, R.ST_CODE, S.PSC_DESC, ROW_NUMBER() OVER (ORDER BY I.SRI_ORDER) AS IndexSlno," &
                         " I.SRI_ORDER AS RowSlno, I.SRI_CANCEL AS SrcCancel, T.IT_ALIAS AS MedAlias, C.MCC_CODE AS MedCatCode, C.MCC_DESC AS MedCatName," &
                         " T.IT_CODE AS MedCode, T.IT_DESC AS MedDesc, I.SI_NO AS IssNo, I.SRI_ISSQTY AS IssQty, I.SRI_QTY AS SupQty, B.ITN_MRP AS SDN_AMOUNT," &
                         " I.ITC_DOCTYPE AS DocType, I.ITC_DOCNO AS DocNo, I.SIC_SLNO AS SSlno, I.ITC_SLNO AS ItcSlno, I.SRI_ORDER AS OrderNo," &
                         " B.ITC_BATCHNO AS BATCH, I.SRI_PRATE AS Prate, C.MCC_BATCHRQD" &
                         " FROM STORE_RETURN R JOIN STORE S ON S.ST_CODE = R.ST_CODE JOIN STORE_RETURN_ITEM I ON I.SM_SLNO = R.SM_SLNO" &
                         " JOIN ITEM T ON T.IT_CODE = I.IT_CODE JOIN ITEM_CATEGORY C ON C.MCC_CODE = T.MCC_CODE JOIN ITEM_BATCH B ON B.ITC_SLNO = I.ITC_SLNO" &
                         " WHERE R.SM_SLNO = @p0 AND I.SRI_CANCEL <> 'C' ORDER BY I.SRI_ORDER", oReturn.StoreRetSlno)
        End Function

        ''' <summary>NODATA (no such return), CANCEL (cancelled), ISSUED (taken in by the store), else True.</summary>
        Public Function CheckForCancelReturnStatus(ByVal oReturn As StoreNewReturnDto) As Object
            ' The result is either a string code or a Boolean True, so callers must compare it by
            ' value rather than cast it to one type. Cancellation is tested before issue, so a
            ' return that is both cancelled and issued reports CANCEL.
            Dim dt As DataTable = Table("SELECT SMC_CANCEL, SM_ISSUED FROM STORE_RETURN WHERE SM_SLNO = @p0", oReturn.StoreRetSlno)
            If dt.Rows.Count = 0 Then Return "NODATA"
            If dt.Rows(0)("SMC_CANCEL") = "Y" Then Return "CANCEL"
            If dt.Rows(0)("SM_ISSUED") = "Y" Then Return "ISSUED"
            Return True
        End Function

        Public Function CancelReturnRequest(ByVal oReturn As StoreNewReturnDto) As Boolean
            ' Returns True when a row was changed, so an unknown key gives False. The placeholders
            ' appear out of order in the text (@p1 is the reason), which works because parameters
            ' are bound by name.
            Return Execute("UPDATE STORE_RETURN SET SMC_CANCEL = 'Y', SM_CANREASON = @p1 WHERE SM_SLNO = @p0", oReturn.StoreRetSlno, oReturn.SrRetCanReason) > 0
        End Function

    End Class

End Namespace
