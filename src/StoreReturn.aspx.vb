Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core

''' <summary>
''' Code-behind for a page that records item returns to a store and lists earlier returns. Two
''' repeaters carry the state. RptrStoreRequestTable holds the lines of the return being entered or
''' viewed, kept across postbacks only in per-line hidden inputs plus an entry row reached through
''' the repeater's last control. RptrStoreReqHistory lists saved returns for the search criteria.
''' Hidden inputs such as hdnPageState, hdnActionState, hdnStoreCode and hdnCentralStoreClinic carry
''' mode and selections between requests, and browser scripts are queued through _genfun.RunScript.
''' </summary>
Public Class StoreReturn
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents divLoadMessage As Global.System.Web.UI.UpdateProgress
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents hdnreason As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnDecimal As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnPageState As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnEdtDbSerialNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnRequsetFrom As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnOutletCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnReqDocId As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnReqtBy As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnPriority As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnReqTo As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnReqFrom As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnPharCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnStoreCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnActionState As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnMhCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnStockable As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents div_lblDocId As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ddlClinic As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents div_lblReqHosp As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_lblsysdate As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hidDate As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents div_lblOutlet As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_lblReqUser As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_reqFrom As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_SelReqFrom As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Sel_StoreList As Global.System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents divReceivedBy As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtReceivedBy As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtFromDate As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtToDate As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDocId As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents selStore As Global.System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents btnSearch As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnClear As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtTotalAmount As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents RptrStoreRequestTable As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents RptrStoreReqHistory As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents divDisplay As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtreason As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRemarks As Global.System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents viewList As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnPrint As Global.System.Web.UI.WebControls.Button
    Protected WithEvents BackButton As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents SaveButton As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnCancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents CancelButton As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents MsgButton As Global.System.Web.UI.WebControls.Button
    Protected WithEvents hdnPrint As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnCentralStoreClinic As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents StoreRequisition As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' A new GenFunction and IndentBLL are created with each page instance, so nothing in these
    ''' fields survives between requests. State that must persist lives in the hidden inputs and in
    ''' Session.
    ''' </summary>
    Dim _genfun As New GenFunction
    Dim _IndentBLL As New IndentBLL
    ''' <summary>
    ''' Inventory decimal places, reloaded from hospital settings on every Page_Load.
    ''' RptrStoreReqHistory_ItemCommand uses it to format the selling-rate labels of a loaded
    ''' return, while the totals use hdnDecimal instead.
    ''' </summary>
    Public InveDecimal As Integer

#Region "Client Side Fns After Asyn PostBack/Pageload"
    ''' <summary>
    ''' Re-runs the client initialisers after the first load and after each reset. Markup replaced
    ''' by a partial postback inside the update panel needs its jQuery wiring and date pickers
    ''' applied again.
    ''' </summary>
    Public Sub ClientSideJavaScriptExecute()
        _genfun.RunScript(Me, "pageLoadBaseJquery();", False)
        _genfun.RunScript(Me, "Datepicker();", False)
    End Sub
#End Region

#Region "Page Init Functions"

    ''' <summary>
    ''' Resets the header of the entry form to insert mode: page state "I", no store chosen, and
    ''' document number 000001 both shown and held. The requester is the current
    ''' Session("UserName"), the date is today and the outlet comes from
    ''' Session("IndentOutletCode"). The outlet label is only overwritten when GetOutlets returns a
    ''' row, so a label set earlier, for example by the PB module branch in Page_Load, survives an
    ''' empty result.
    ''' </summary>
    Public Sub LoadPageInitData()

        Try
            Dim dtOutlet As New DataTable
            hdnPageState.Value = "I"
            hdnStoreCode.Value = ""
            div_lblDocId.InnerText = "000001"

            hdnReqDocId.Value = "000001"
            div_lblReqUser.InnerText = DirectCast(Session("UserName"), String)
            hdnReqtBy.Value = DirectCast(Session("UserName"), String)
            txtRemarks.Value = ""
            div_lblsysdate.InnerText = _genfun.GetDateString(System.DateTime.Now.Date, "dd/MM/yyyy")
            hdnOutletCode.Value = Session("IndentOutletCode").ToString

            dtOutlet = _IndentBLL.GetOutlets(Session("IndentOutletCode").ToString)
            If (Not dtOutlet Is Nothing AndAlso dtOutlet.Rows.Count > 0) Then
                div_lblOutlet.InnerText = dtOutlet(0)("OUC_DESC").ToString
            End If

            ' This flag is the only input to the stockable branches in AddRow. With "Y" a batch is
            ' demanded when the item requires one; with anything else an issue number is demanded
            ' instead. SaveData also sends it as OutStockable.
            hdnStockable.Value = IIf(_IndentBLL.GetOutletSettings("", "").OutletStockable, "Y", "N")
        Catch ex As Exception
            ' Failures are logged with the method name, the message and the requested URL, then
            ' swallowed. The page still renders with whatever fields were set before the
            ' exception, and the same pattern repeats in the other handlers.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Does anything only when the hospital settings mark both a central hospital and a central
    ''' store. It loads the clinics flagged as central-store clinics for Session("HoCode"), binds
    ''' them to ddlClinic and selects the session's own code. Whatever the first row held,
    ''' hdnCentralStoreClinic ends up as Session("HoCode"), because the assignment after binding
    ''' replaces the one made inside the check. LoadStoreList and GetStoreRequisitionHistory read
    ''' that field to choose the clinic whose stores they list. With no matching rows only a warning
    ''' is shown and the field keeps its value.
    ''' </summary>
    Public Sub CentralClinicHospital()
        Dim dt As New DataTable
        Try
            Dim centralHospitaStore As Boolean = _IndentBLL.GetHospitalSettings().CentralHospital
            If centralHospitaStore Then
                If _IndentBLL.GetHospitalSettings().CentralStore Then
                    Dim sClinicCode As String = ""
                    Dim sCenrtalStoreClinic As String = ""
                    ' The condition text is passed through as an extra filter fragment. NVL turns
                    ' a missing flag into 'N', so only clinics explicitly flagged 'Y' come back.
                    sCenrtalStoreClinic = " AND NVL(MHC_CENTRALSTORECLINIC,'N')='Y' "
                    dt = New IndentBLL().GetMultiHospitalList("", CStr(Session("HoCode")), sCenrtalStoreClinic)
                    If dt.Rows.Count > 0 Then
                        sClinicCode = IIf(IsDBNull(dt.Rows(0)("MH_CODE")), "", dt.Rows(0)("MH_CODE"))
                        If sClinicCode = "" Then
                            _genfun.RunScript(Me, "ShowError('Warning','Set Central Store Clinic');", True)
                        Else
                            hdnCentralStoreClinic.Value = sClinicCode
                        End If
                        ddlClinic.DataSource = dt
                        ddlClinic.DataTextField = "MHC_DESC"
                        ddlClinic.DataValueField = "MH_CODE"
                        ddlClinic.DataBind()
                        ddlClinic.SelectedValue = Session("HoCode")
                        hdnCentralStoreClinic.Value = Session("HoCode")
                    Else
                        _genfun.RunScript(Me, "ShowError('Warning','Set Central Store Clinic');", True)
                    End If
                End If
            End If

        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Fills Sel_StoreList, the store picker for new entries, with the stores of one clinic. That
    ''' clinic is the central-store clinic when hdnCentralStoreClinic is set, otherwise
    ''' Session("HoCode"). hdnMhCode receives the Mhc_Desc column from row 0 of GetClinic, blank
    ''' when null. A "--Select--" entry with an empty value is inserted at index 0 after binding;
    ''' AddRow and ClearTxt treat SelectedIndex 0 as "no store picked". There is no Try here, so an
    ''' exception reaches the caller's handler.
    ''' </summary>
    Public Sub LoadStoreList()
        Dim dtClinic As New DataTable
        Dim dtStoreReader As DataTableReader

        Dim sClinicCode As String = ""

        If hdnCentralStoreClinic.Value.Length = 0 Then
            sClinicCode = Session("HoCode")
        Else
            sClinicCode = hdnCentralStoreClinic.Value.Trim
        End If
        dtClinic = New IndentBLL().GetClinic(sClinicCode)
        hdnMhCode.Value = IIf(IsDBNull(dtClinic.Rows(0)("Mhc_Desc")), "", dtClinic.Rows(0)("Mhc_Desc"))
        dtStoreReader = _IndentBLL.GetAllStores("", sClinicCode).CreateDataReader
        Sel_StoreList.DataSource = dtStoreReader
        Sel_StoreList.DataTextField = "StoreDesc"
        Sel_StoreList.DataValueField = "StoreCode"
        Sel_StoreList.DataBind()
        Sel_StoreList.Items.Insert(0, New ListItem("--Select--", ""))
    End Sub


    ''' <summary>
    ''' Binds an empty table so the repeater renders no lines, which discards the previous return's
    ''' lines on every reset path (save, back, cancel, print). Its columns are a subset of the ones
    ''' AddRow builds.
    ''' </summary>
    Public Sub initializeRepeater()
        Dim dt As New DataTable
        dt.Columns.Add("slno")
        dt.Columns.Add("ItemSlno")
        dt.Columns.Add("DbSerialNo")
        dt.Columns.Add("ItemCancel")
        dt.Columns.Add("ItemOrder")
        dt.Columns.Add("MedCatCode")
        dt.Columns.Add("MedCatName")
        dt.Columns.Add("MedAlias")
        dt.Columns.Add("MedCode")
        dt.Columns.Add("MedName")
        dt.Columns.Add("IssNo")
        dt.Columns.Add("IssQty")
        dt.Columns.Add("Qty")
        RptrStoreRequestTable.DataSource = dt
        RptrStoreRequestTable.DataBind()
    End Sub

#End Region

#Region "Store Requisition History"

    ''' <summary>
    ''' Builds the search criteria for saved returns and binds the result to RptrStoreReqHistory.
    ''' The criteria are the outlet in Session, the two date boxes (both required and parsed as
    ''' dd/MM/yyyy), an optional document number and the store filter. Each failed check shows a
    ''' warning, focuses the box and returns without touching the grid. The two dates are not
    ''' compared with each other here; ValidatePrevData does that for the save path.
    ''' </summary>
    Public Sub GetStoreRequisitionHistory()
        Dim dtStoReqList As New DataTable
        Dim storeReqHisCriteria As New StoreNewReturnDto
        Dim dFromDate As Date
        Dim sClinicCode As String
        Dim dToDate As Date

        Try

            storeReqHisCriteria.outletCode = Session("IndentOutletCode").ToString

            If txtFromDate.Value = "" Then
                _genfun.RunScript(Me, "ShowError('Warning','Enter From Date')", False)
                txtFromDate.Focus()
                Exit Sub
            End If

            If txtToDate.Value = "" Then
                _genfun.RunScript(Me, "ShowError('Warning','Enter To Date')", False)
                txtToDate.Focus()
                Exit Sub
            End If

            If Not _genfun.ConvertToDate(txtFromDate.Value, dFromDate, "dd/MM/yyyy") Then
                _genfun.RunScript(Me, "ShowError('Warning','Error in From Date')", False)
                txtFromDate.Focus()
                Exit Sub
            End If

            If Not _genfun.ConvertToDate(txtToDate.Value, dToDate, "dd/MM/yyyy") Then
                _genfun.RunScript(Me, "ShowError('Warning','Error in To Date')", False)
                txtToDate.Focus()
                Exit Sub
            End If
            storeReqHisCriteria.StoreRetFromDate = dFromDate
            storeReqHisCriteria.StoreRetToDate = dToDate

            If Not txtDocId.Value.Trim() = "" Then
                Dim sStoreId As String = txtDocId.Value.Trim()
                ' Document numbers are matched zero-padded to six characters, so typing 42
                ' searches for 000042. Input already six or more characters long is left as typed.
                storeReqHisCriteria.StoreRetSlno = sStoreId.PadLeft(6, "0"c)
            End If

            ' Index 0 is the "--All--" entry, which sends an empty store code, meaning no store
            ' filter.
            If selStore.SelectedIndex = 0 Then
                storeReqHisCriteria.StoreCode = ""
            Else
                storeReqHisCriteria.StoreCode = selStore.Value
            End If

            ' The store filter is rebuilt only while "--All--" is selected. It uses the current
            ' clinic (the central-store clinic if set, else Session("HoCode")) and reinserts
            ' "--All--" at index 0, so a specific store choice is never lost to a rebind.
            ' Inserting a plain string makes "--All--" both the text and the value.
            If selStore.SelectedIndex = 0 Then
                If hdnCentralStoreClinic.Value.Length = 0 Then
                    sClinicCode = Session("HoCode")
                Else
                    sClinicCode = hdnCentralStoreClinic.Value.Trim
                End If
                Dim dtStores As DataTable = _IndentBLL.GetAllStores("", sClinicCode)
                selStore.DataSource = dtStores
                selStore.DataValueField = "StoreCode"
                selStore.DataTextField = "StoreDesc"
                selStore.DataBind()
                selStore.Items.Insert(0, "--All--")
            End If

            dtStoReqList = _IndentBLL.GetStoreReturnList(storeReqHisCriteria, True)
            If dtStoReqList.Rows.Count > 0 Then
                RptrStoreReqHistory.DataSource = dtStoReqList
                RptrStoreReqHistory.DataBind()
            Else
                ' An empty table is bound rather than skipping the bind, so the rows of an earlier
                ' search are cleared. Focus then goes to the store filter.
                RptrStoreReqHistory.DataSource = New DataTable
                RptrStoreReqHistory.DataBind()
                selStore.Focus()
                Exit Sub
            End If


        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Page Save Functions"

    ''' <summary>
    ''' Save is refused when the entry repeater has no items at all, with a warning and focus moved
    ''' to the item box. Items.Count counts every rendered line, including lines whose hdnItemCancel
    ''' is "C"; SaveData skips those lines later.
    ''' </summary>
    Public Function ValidatePage() As Boolean
        If RptrStoreRequestTable.Items.Count < 1 Then
            _genfun.RunScript(Me, "ShowError('Warning','Add Any Item');", False)
            _genfun.RunScript(Me, "ItemFocus();", True)
            Return False
        End If

        Dim objStoreReq As New StoreRequisitionBLL

        Dim sReqDoc As String = objStoreReq.PendingStoreReqestMaster(Session("IndentOutletCode").ToString)

        Return True
    End Function

    ''' <summary>
    ''' Collects the header from hidden inputs, Session and the text boxes into a StoreNewReturnDto.
    ''' It adds one StoreNewReturnItem per line whose hdnItemCancel is not "C" and passes the whole
    ''' object to InsertReturnRequest. SaveButton_ServerClick uses the returned DTO to tell success
    ''' from failure and reads StoreRetSlno from it for printing. If anything throws, the exception
    ''' is logged and Nothing is returned, which the caller reports as "Error Cannot Save".
    ''' </summary>
    Public Function SaveData() As StoreNewReturnDto
        Dim rtnReqObj As New StoreNewReturnDto
        Dim _StoreBLL As New IndentBLL
        Dim rtnReqResp As StoreNewReturnDto
        Dim dAmount As Double = 0.00

        Try
            rtnReqObj.outletCode = Session("IndentOutletCode").ToString
            rtnReqObj.StoreRetBy = hdnReqtBy.Value
            rtnReqObj.StoreCode = hdnStoreCode.Value
            rtnReqObj.PharmCode = hdnPharCode.Value
            rtnReqObj.SrCode = hdnReqDocId.Value
            rtnReqObj.UserCode = Session("UserCode").ToString
            rtnReqObj.OutStockable = hdnStockable.Value
            ' Single quotes are doubled in the two free-text fields, the usual quoting for SQL
            ' string literals. The other fields are passed as they arrive.
            rtnReqObj.ReceivedBy = txtReceivedBy.Value.Trim.Replace("'", "''")
            rtnReqObj.sEntryRemarks = txtRemarks.Value.Trim.Replace("'", "''")
            For row As Integer = 0 To RptrStoreRequestTable.Items.Count - 1
                If Not DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnItemCancel"), HtmlInputHidden).Value = "C" Then
                    Dim eachItem As New StoreNewReturnItem
                    eachItem.Item_Code = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnMedCode"), HtmlInputHidden).Value
                    eachItem.IssNo = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnIssNo"), HtmlInputHidden).Value
                    eachItem.IssQty = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnIssQty"), HtmlInputHidden).Value
                    eachItem.Smc_Qty = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnQty"), HtmlInputHidden).Value
                    eachItem.Itc_PRate = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnPrate"), HtmlInputHidden).Value
                    eachItem.SmcDoc_Type = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnDocType"), HtmlInputHidden).Value
                    eachItem.SmcDoc_No = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnDocNo"), HtmlInputHidden).Value
                    eachItem.Itc_SlNo = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnItcSlno"), HtmlInputHidden).Value
                    eachItem.Iss_SlNo = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnSSlno"), HtmlInputHidden).Value
                    ' The amount is the sum of selling rate times quantity over the kept lines,
                    ' computed from the hidden strings by implicit numeric conversion. For
                    ' example, lines with hdnSRate 12.50 and hdnQty 2 plus 4 and 3 give 25 + 12 =
                    ' 37. A non-numeric value in either field throws and ends the save in the
                    ' catch. AddRow and DeleteRow show the same product in txtTotalAmount.
                    dAmount = dAmount + (DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnSRate"), HtmlInputHidden).Value * DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnQty"), HtmlInputHidden).Value)
                    rtnReqObj.RetStoreItem.Add(eachItem)
                End If
            Next

            '' Reset Hidden Fields based upon last user action

            txtReceivedBy.Value = ""

            ' ReceivedBy was copied into the DTO before the box was cleared, so clearing it only
            ' changes what is rendered back.
            rtnReqObj.StoreRetAmount = dAmount
            rtnReqResp = _StoreBLL.InsertReturnRequest(rtnReqObj)

        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

        Return rtnReqResp
    End Function

    ''' <summary>
    ''' Builds the same header as SaveData, plus the stored serial from hdnEdtDbSerialNo, and sends
    ''' the lines to UpdateReturnRequest. It drops only lines that are both cancelled ("C") and
    ''' never stored (hdnDBSerialNo "NIL", the marker ClearTxt writes for a new entry row).
    ''' Cancelled lines that already have a serial are kept, with Smc_Cancel carrying the "C", so
    ''' the update receives the cancel flag for lines it already holds. There is no Try here, so
    ''' exceptions reach the caller.
    ''' </summary>
    Public Function UpdateData() As Boolean

        Dim rtnReqObj As New StoreNewReturnDto
        Dim resp As Boolean
        rtnReqObj.StoreRetSlno = hdnEdtDbSerialNo.Value
        rtnReqObj.outletCode = Session("IndentOutletCode").ToString
        rtnReqObj.StoreRetBy = hdnReqtBy.Value
        rtnReqObj.StoreCode = hdnStoreCode.Value
        rtnReqObj.PharmCode = hdnPharCode.Value
        rtnReqObj.SrCode = hdnReqDocId.Value
        rtnReqObj.UserCode = Session("UserCode").ToString

        For row As Integer = 0 To RptrStoreRequestTable.Items.Count - 1
            ' And evaluates both lookups, and both conditions must hold for a line to be dropped.
            ' A line with "C" and serial 17 is kept, "C" with "NIL" is dropped, and an uncancelled
            ' "NIL" line is sent as a new line.
            If Not (DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnItemCancel"), HtmlInputHidden).Value = "C" And DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnDBSerialNo"), HtmlInputHidden).Value = "NIL") Then
                Dim eachItem As New StoreNewReturnItem
                eachItem.DbSerialNo = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnDBSerialNo"), HtmlInputHidden).Value

                eachItem.SmcItem_Order = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnItemOrder"), HtmlInputHidden).Value
                eachItem.Smc_Cancel = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnItemCancel"), HtmlInputHidden).Value
                eachItem.Item_Code = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnMedCode"), HtmlInputHidden).Value
                eachItem.IssNo = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnIssNo"), HtmlInputHidden).Value
                eachItem.IssQty = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnIssQty"), HtmlInputHidden).Value
                eachItem.Smc_Qty = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnQty"), HtmlInputHidden).Value
                eachItem.Itc_PRate = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnPrate"), HtmlInputHidden).Value
                rtnReqObj.RetStoreItem.Add(eachItem)
            End If
        Next
        resp = _IndentBLL.UpdateReturnRequest(rtnReqObj)

        Return resp
    End Function

    ''' <summary>
    ''' "I" means a new return is being entered. RptrStoreReqHistory_ItemCommand sets "E" when a
    ''' saved return is opened, and SaveButton_ServerClick will not save in "E".
    ''' </summary>
    Public Sub pageStateInsert()
        hdnPageState.Value = "I"
    End Sub

    ''' <summary>
    ''' An empty message registers a script that clears and hides #divErrorMessage. Otherwise the
    ''' text goes to ShowError as an Info message, and with bAutoHide a script shows the box and
    ''' fades it out after 4000 ms. With a message and bAutoHide False, the registered script is
    ''' empty.
    ''' </summary>
    Private Sub ShowMessage(ByVal sMessage As String, Optional ByVal bAutoHide As Boolean = True)
        Dim sScript As String = ""
        If sMessage = "" Then
            sScript = "$('#divErrorMessage').html('').hide();"
        Else
            _genfun.RunScript(Me, "ShowError('Info','" + sMessage + "');", True)
            If bAutoHide Then
                sScript = "$('#divErrorMessage').show().delay(4000).fadeOut('slow');"
            End If
        End If
        ' ScriptManager keeps only one block per type and key. The key therefore combines the
        ' current second with a Rnd value, so two calls in the same request do not collide. Rnd
        ' with a positive argument returns the next number in its sequence, so successive calls
        ' get different keys.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, DateTime.Now.ToString("yyyyMMddHHmmss") & CStr(Rnd(500)), sScript, True)
    End Sub

#End Region

#Region "Form Events"

    ''' <summary>
    ''' Every request checks the session and reloads the decimal settings into hdnDecimal and
    ''' InveDecimal, since neither is kept elsewhere between requests. On the first request the
    ''' order matters. CentralClinicHospital sets hdnCentralStoreClinic before LoadStoreList reads
    ''' it. The PB module branch rewrites the Session outlet keys before LoadPageInitData reads
    ''' Session("IndentOutletCode"). The history grid is then filled at once for the default date
    ''' range.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            _genfun.CheckSession() ' Session Expiration Check

            Dim hosSet = _IndentBLL.GetHospitalSettings()
            hdnDecimal.Value = hosSet.HospitalDecimal
            InveDecimal = hosSet.HospitalInventoryDecimal
            If Not IsPostBack Then
                CentralClinicHospital()
                ' Module=PB copies the values under PHCode and PHOUTLET into the outlet keys for
                ' the rest of the session. Every later read of Session("IndentOutletCode"), on
                ' this page and in the save and search paths, then uses that outlet.
                If Len(Request("Module")) > 0 Then
                    If Request("Module") = "PB" Then
                        Session("IndentOutletCode") = Session("PHCode")
                        Session("HoName") = Session("HoCode")
                        Session("IndentOutletName") = Session("PHOUTLET")
                        div_lblOutlet.InnerText = Session("IndentOutletName")
                    End If
                End If
                LoadStoreList()
                LoadPageInitData()
                initializeRepeater()
                txtToDate.Value = Date.Now.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                ' The default range covers one day back: From is the day before today and To is
                ' today. Both are written with the invariant culture so they match the dd/MM/yyyy
                ' parsing in GetStoreRequisitionHistory and ValidatePrevData.
                txtFromDate.Value = Date.Now.Date.AddDays(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                ' Calfrom=TH only changes the client heading to Item Return; nothing else on the
                ' page differs.
                If Len(Request("Calfrom")) > 0 Then
                    If Request("Calfrom") = "TH" Then
                        _genfun.RunScript(Me, "$('#spHead').text('Item Return');", True)
                    End If
                End If

                GetStoreRequisitionHistory()

                ClientSideJavaScriptExecute()
            End If
            ' A postback with hdnPrint set to "Print" resets the entry form to a blank new return.
            ' The flag is cleared so the reset happens once. LoadPageInitData runs before
            ' LoadStoreList here, unlike on first load, which works because LoadPageInitData does
            ' not touch hdnCentralStoreClinic.
            If (hdnPrint.Value = "Print") Then
                LoadPageInitData()
                initializeRepeater()
                LoadStoreList()
                hdnPageState.Value = "I"
                hdnPrint.Value = ""
            End If
            ' The date picker is re-applied on every request, postback or not.
            _genfun.RunScript(Me, "Datepicker();", False)

        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The repeater keeps no data source between postbacks. Each command therefore rebuilds a
    ''' DataTable from the hidden inputs of the rendered lines and the entry row, changes it and
    ''' rebinds. When a command runs to its end, the store list is disabled in the browser and focus
    ''' returns to the item box.
    ''' </summary>
    Protected Sub RptrStoreRequestTable_ItemCommand(ByVal source As Object, ByVal e As RepeaterCommandEventArgs) Handles RptrStoreRequestTable.ItemCommand
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim amount As Double
        Dim dAmount As Double
        Dim sBatchRqd As String
        Try
            Dim i As Integer = 0
            Dim j As Integer = 0
            ' These columns are the full line layout. RptrStoreReqHistory_ItemCommand renames
            ' stored columns to the same names before binding a saved return, so new and saved
            ' lines feed one template.
            dt.Columns.Add("slno")
            dt.Columns.Add("ItemSlno")
            dt.Columns.Add("DbSerialNo")
            dt.Columns.Add("ItemOrder")
            dt.Columns.Add("ItemCancel")
            dt.Columns.Add("MedCatCode")
            dt.Columns.Add("MedCatName")
            dt.Columns.Add("MedAlias")
            dt.Columns.Add("MedCode")
            dt.Columns.Add("MedName")
            dt.Columns.Add("IssNo")
            dt.Columns.Add("IssQty")
            dt.Columns.Add("Qty")
            dt.Columns.Add("SDN_AMOUNT")
            dt.Columns.Add("DocType")
            dt.Columns.Add("Prate")
            dt.Columns.Add("DocNo")
            dt.Columns.Add("SSlno")
            dt.Columns.Add("ItcSlno")
            dt.Columns.Add("Batch")
            dt.Columns.Add("MCC_BATCHRQD")

            Select Case e.CommandName
                Case "AddRow"

                    ' Restores which store control is shown. While the picker is still on
                    ' "--Select--" it stays visible; otherwise the fixed label div_SelReqFrom is
                    ' shown instead, so the picker is not rendered again once a store is chosen.
                    If Sel_StoreList.SelectedIndex = 0 Then
                        Sel_StoreList.Visible = True
                        div_SelReqFrom.Visible = False
                    Else
                        Sel_StoreList.Visible = False
                        div_SelReqFrom.Visible = True
                    End If

                    ' A line can be added only when hdnStoreCode is set and not "0" and
                    ' hdnRequsetFrom is filled. The server does not set either field for new
                    ' entries, so both arrive from the browser.
                    If hdnStoreCode.Value = "" Or hdnStoreCode.Value = "0" Or hdnRequsetFrom.Value = "" Then
                        _genfun.RunScript(Me, "ShowError('Warning','Select Any Store');", False)
                        div_SelReqFrom.Focus()
                        Exit Sub
                    Else

                        _genfun.RunScript(Me, "disableReqFromList();", True)

                        ' The entry row is the first child of the repeater's last control, which
                        ' is the footer because a Repeater renders its footer last. Every command
                        ' branch finds the entry inputs this way.
                        Dim ctrl As Control = RptrStoreRequestTable.Controls(RptrStoreRequestTable.Controls.Count - 1).Controls(0)
                        If DirectCast(ctrl.FindControl("txt_MedList"), HtmlInputText).Value.Length = 0 Or DirectCast(ctrl.FindControl("hdnFooterMedCode"), HtmlInputHidden).Value.Length = 0 Then
                            _genfun.RunScript(Me, "ShowError('Warning','Item, Medicine not selected');", False)
                            DirectCast(ctrl.FindControl("txt_MedList"), HtmlInputText).Focus()
                            Exit Sub
                        Else
                            ' The entry row is checked in this order: item chosen; batch, but only
                            ' when the outlet is stockable and hdnbatchMandatory is "Y"; quantity
                            ' present; quantity above zero; issue number, but only when the outlet
                            ' is not stockable; and quantity not above the issued quantity. The
                            ' first failure shows its warning, focuses the box and leaves the
                            ' lines unchanged.
                            sBatchRqd = DirectCast(ctrl.FindControl("hdnbatchMandatory"), HtmlInputHidden).Value.Trim()
                            If hdnStockable.Value = "Y" Then
                                If sBatchRqd = "Y" Then
                                    If DirectCast(ctrl.FindControl("txt_Batch"), HtmlInputText).Value.Length = 0 Or DirectCast(ctrl.FindControl("hdnFooterBatch"), HtmlInputHidden).Value.Length = 0 Then
                                        _genfun.RunScript(Me, "ShowError('Warning','Please Select Batch#');", False)
                                        DirectCast(ctrl.FindControl("txt_Batch"), HtmlInputText).Focus()
                                        Exit Sub
                                    End If
                                End If
                            End If
                            If DirectCast(ctrl.FindControl("txt_Qty"), HtmlInputText).Value.Length = 0 Then
                                _genfun.RunScript(Me, "ShowError('Warning','Enter Return Qty');", False)
                                DirectCast(ctrl.FindControl("txt_Qty"), HtmlInputText).Focus()
                                Exit Sub
                            End If

                            ' CDbl throws on non-numeric text such as "abc". The catch logs it and
                            ' the lines are not rebound.
                            If CDbl(DirectCast(ctrl.FindControl("txt_Qty"), HtmlInputText).Value) <= 0 Then
                                _genfun.RunScript(Me, "ShowError('Warning','Return Qty should be greater than Zero');", False)
                                DirectCast(ctrl.FindControl("txt_Qty"), HtmlInputText).Focus()
                                Exit Sub
                            End If
                            If Not (hdnStockable.Value = "Y") Then
                                If DirectCast(ctrl.FindControl("txt_IssNo"), HtmlInputText).Value.Length = 0 Then
                                    _genfun.RunScript(Me, "ShowError('Warning','Please Select Issue No. ');", False)
                                    ' For non-stockable outlets the issue lookup is reopened for
                                    ' the chosen item. The item code is encoded as a quoted
                                    ' JavaScript string literal before it is put into the call.
                                    _genfun.RunScript(Me, "getItemIssueDetails(" & HttpUtility.JavaScriptStringEncode(DirectCast(ctrl.FindControl("hdnFooterMedCode"), HtmlInputHidden).Value.Trim, True) & ");", True)
                                    DirectCast(ctrl.FindControl("txt_MedList"), HtmlInputText).Focus()
                                    Exit Sub
                                End If
                            End If
                            ' Val reads the leading number and returns 0 for empty text, so an
                            ' empty issued quantity makes any positive return quantity fail here.
                            ' Returning 5 against an issue of 3 is refused; 3 against 3 is
                            ' accepted.
                            If Val(DirectCast(ctrl.FindControl("txt_Qty"), HtmlInputText).Value) > Val(DirectCast(ctrl.FindControl("txt_IssQty"), HtmlInputText).Value) Then
                                _genfun.RunScript(Me, "ShowError('Warning','Return Qty should be less than or equal to Issue Qty');", False)
                                DirectCast(ctrl.FindControl("txt_Qty"), HtmlInputText).Focus()
                                Exit Sub
                            End If
                        End If

                        Dim repObj As Repeater = RptrStoreRequestTable
                        dt.Clear()

                        ' The rebuild keeps only lines not marked "C", numbers slno 1, 2, 3 in
                        ' order, and leaves j holding the ItemSlno of the last kept line. For
                        ' example, kept lines with ItemSlno 1, 2 and 4 get slno 1 to 3 and j = 4,
                        ' so a new line gets ItemSlno 5.
                        For row As Integer = 0 To RptrStoreRequestTable.Items.Count - 1
                            If Not DirectCast(repObj.Items(row).FindControl("hdnItemCancel"), HtmlInputHidden).Value = "C" Then
                                dr = dt.NewRow
                                i = i + 1
                                dr("slno") = i
                                dr("ItemSlno") = DirectCast(repObj.Items(row).FindControl("hdnItemId"), HtmlInputHidden).Value
                                dr("DbSerialNo") = DirectCast(repObj.Items(row).FindControl("hdnDBSerialNo"), HtmlInputHidden).Value
                                dr("ItemCancel") = DirectCast(repObj.Items(row).FindControl("hdnItemCancel"), HtmlInputHidden).Value
                                dr("ItemOrder") = DirectCast(repObj.Items(row).FindControl("hdnItemOrder"), HtmlInputHidden).Value
                                dr("MedCatCode") = DirectCast(repObj.Items(row).FindControl("hdnMedCatCode"), HtmlInputHidden).Value
                                dr("MedCatName") = DirectCast(repObj.Items(row).FindControl("hdnMedCatName"), HtmlInputHidden).Value
                                dr("MedAlias") = DirectCast(repObj.Items(row).FindControl("hdnMedAlias"), HtmlInputHidden).Value
                                dr("MedCode") = DirectCast(repObj.Items(row).FindControl("hdnMedCode"), HtmlInputHidden).Value
                                dr("MedName") = DirectCast(repObj.Items(row).FindControl("hdnMedName"), HtmlInputHidden).Value
                                dr("IssNo") = DirectCast(repObj.Items(row).FindControl("hdnIssNo"), HtmlInputHidden).Value
                                dr("IssQty") = DirectCast(repObj.Items(row).FindControl("hdnIssQty"), HtmlInputHidden).Value
                                dr("Qty") = DirectCast(repObj.Items(row).FindControl("hdnQty"), HtmlInputHidden).Value
                                dr("MedCatCode") = DirectCast(repObj.Items(row).FindControl("hdnMedCatCode"), HtmlInputHidden).Value

                                dr("SDN_AMOUNT") = DirectCast(repObj.Items(row).FindControl("hdnSRate"), HtmlInputHidden).Value
                                dr("Prate") = DirectCast(repObj.Items(row).FindControl("hdnPrate"), HtmlInputHidden).Value
                                dr("DocType") = DirectCast(repObj.Items(row).FindControl("hdnDocType"), HtmlInputHidden).Value
                                dr("DocNo") = DirectCast(repObj.Items(row).FindControl("hdnDocNo"), HtmlInputHidden).Value
                                dr("SSlno") = DirectCast(repObj.Items(row).FindControl("hdnSSlno"), HtmlInputHidden).Value
                                dr("ItcSlno") = DirectCast(repObj.Items(row).FindControl("hdnItcSlno"), HtmlInputHidden).Value
                                dr("Batch") = DirectCast(repObj.Items(row).FindControl("hdnBatch"), HtmlInputHidden).Value
                                ' An existing line's batch-required flag comes from whether its
                                ' lblBatchRqd label has any text: empty gives "N", anything else
                                ' "Y". DeleteRow reads the hidden hdnBatchRgd instead.
                                Dim sBatchRgd As String = DirectCast(repObj.Items(row).FindControl("lblBatchRqd"), Label).Text
                                If sBatchRgd = "" Then
                                    dr("MCC_BATCHRQD") = "N"
                                Else
                                    dr("MCC_BATCHRQD") = "Y"
                                End If

                                j = dr("ItemSlno")
                                dt.Rows.Add(dr)

                            End If
                        Next
                        Dim Objctrl As Control = RptrStoreRequestTable.Controls(RptrStoreRequestTable.Controls.Count - 1).Controls(0)
                        ' Three outcomes decide what the entry row becomes. If hidFootItemSlno
                        ' matches an existing ItemSlno (EditRow sets it), that line is reused and
                        ' overwritten in place. Otherwise, if no line has the same MedCode and
                        ' Batch, a new row gets slno i + 1 and ItemSlno j + 1. Otherwise the pair
                        ' is already listed and the add is refused. The same item with a different
                        ' batch is allowed.
                        If dt.Select("ItemSlno='" & DirectCast(Objctrl.FindControl("hidFootItemSlno"), HtmlInputHidden).Value & "' ").Count <> 0 Then
                            dr = (From myRow In dt.Select("ItemSlno='" & DirectCast(Objctrl.FindControl("hidFootItemSlno"), HtmlInputHidden).Value & "'") Select myRow).FirstOrDefault
                        ElseIf dt.Select("MedCode='" & DirectCast(Objctrl.FindControl("hdnFooterMedCode"), HtmlInputHidden).Value & "' and Batch='" & DirectCast(Objctrl.FindControl("hdnFooterBatch"), HtmlInputHidden).Value & "'  ").Count = 0 Then
                            dr = dt.NewRow
                            i = i + 1
                            ' Column lookup by name on a DataRow ignores case here, so "SlNo"
                            ' fills the "slno" column.
                            dr("SlNo") = i
                            dr("ItemSlno") = j + 1
                        Else
                            _genfun.RunScript(Me, "ShowError('Warning','Request Already Added');", False)
                            DirectCast(Objctrl.FindControl("txt_MedList"), HtmlInputText).Focus()
                            Exit Sub
                        End If

                        dr("DbSerialNo") = DirectCast(Objctrl.FindControl("hidFooterDbSerialNo"), HtmlInputHidden).Value
                        dr("ItemOrder") = DirectCast(Objctrl.FindControl("hidFooterItemOrder"), HtmlInputHidden).Value
                        dr("ItemCancel") = DirectCast(Objctrl.FindControl("hidFooterItemCancel"), HtmlInputHidden).Value

                        dr("MedCatCode") = DirectCast(Objctrl.FindControl("hdnFooterMedCatCode"), HtmlInputHidden).Value
                        dr("MedCatName") = DirectCast(Objctrl.FindControl("txt_MedCat"), HtmlInputText).Value
                        dr("MedAlias") = DirectCast(Objctrl.FindControl("txt_MedAlias"), HtmlInputText).Value
                        dr("MedCode") = DirectCast(Objctrl.FindControl("hdnFooterMedCode"), HtmlInputHidden).Value
                        dr("MedName") = DirectCast(Objctrl.FindControl("txt_MedList"), HtmlInputText).Value
                        dr("IssNo") = DirectCast(Objctrl.FindControl("txt_IssNo"), HtmlInputText).Value
                        dr("IssQty") = DirectCast(Objctrl.FindControl("txt_IssQty"), HtmlInputText).Value
                        dr("Qty") = DirectCast(Objctrl.FindControl("txt_Qty"), HtmlInputText).Value

                        dr("SDN_AMOUNT") = DirectCast(Objctrl.FindControl("txt_SRate"), HtmlInputText).Value
                        dr("Prate") = DirectCast(Objctrl.FindControl("hdnFooterPRate"), HtmlInputHidden).Value
                        dr("DocType") = DirectCast(Objctrl.FindControl("hdnFooterDocType"), HtmlInputHidden).Value
                        dr("DocNo") = DirectCast(Objctrl.FindControl("hdnFooterDocNo"), HtmlInputHidden).Value
                        dr("SSlno") = DirectCast(Objctrl.FindControl("hdnFooterSSlno"), HtmlInputHidden).Value
                        dr("ItcSlno") = DirectCast(Objctrl.FindControl("hdnFooterItcSlno"), HtmlInputHidden).Value
                        dr("Batch") = DirectCast(Objctrl.FindControl("hdnFooterBatch"), HtmlInputHidden).Value
                        ' For the entry row the flag comes from hdnbatchMandatory, the same value
                        ' that decided above whether a batch was required.
                        Dim sFooterBatchRgd As String = DirectCast(Objctrl.FindControl("hdnbatchMandatory"), HtmlInputHidden).Value.Trim
                        If (sFooterBatchRgd = "Y") Then
                            dr("MCC_BATCHRQD") = "Y"
                        Else
                            dr("MCC_BATCHRQD") = "N"
                        End If

                        ' The row is appended only when no line already has this MedCode and
                        ' Batch. A reused line from the edit branch is already in the table and
                        ' now carries these values, so the check finds it and it is not added
                        ' twice. A new row is not yet in the table, so it is added.
                        If dt.Select("MedCode='" & DirectCast(Objctrl.FindControl("hdnFooterMedCode"), HtmlInputHidden).Value & "' and Batch='" & DirectCast(Objctrl.FindControl("hdnFooterBatch"), HtmlInputHidden).Value & "' ").Count = 0 Then
                            dt.Rows.Add(dr)
                            _genfun.RunScript(Me, "disableReqFromList();", True)
                        End If
                    End If

                    dt.AcceptChanges()
                    RptrStoreRequestTable.DataSource = dt
                    RptrStoreRequestTable.DataBind()
                    ' DataBind recreates the entry row, so it is looked up again through the
                    ' repeater's last control before focus is set.
                    RptrStoreRequestTable.Controls(RptrStoreRequestTable.Controls.Count - 1).Controls(0).FindControl("txt_MedList").Focus()

                    amount = 0.00

                    amount = dt.AsEnumerable().Sum(Function(x) CDbl(x.Field(Of String)("Qty")) * CDbl(x.Field(Of String)("SDN_AMOUNT")))
                    txtTotalAmount.Value = FormatNumber(amount, Val(hdnDecimal.Value), TriState.UseDefault, TriState.UseDefault, TriState.True)


                ' Loads the line whose hdnItemId equals the command argument into the entry row,
                ' including its database serial, cancel flag and order. It sets hidFootItemSlno so
                ' the next AddRow replaces that line instead of appending one. The lines are not
                ' rebound, so the line stays listed until then, and the total box shows zero in
                ' the meantime.
                Case "EditRow"
                    Dim repObj As Repeater = RptrStoreRequestTable
                    dt.Clear()
                    For row As Integer = 0 To RptrStoreRequestTable.Items.Count - 1
                        If e.CommandArgument = DirectCast(repObj.Items(row).FindControl("hdnItemId"), HtmlInputHidden).Value Then

                            Dim ctrl As Control = RptrStoreRequestTable.Controls(RptrStoreRequestTable.Controls.Count - 1).Controls(0)
                            ' Footer New Item With Exist Data
                            DirectCast(ctrl.FindControl("hidFootItemSlno"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnItemId"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("hidFooterDbSerialNo"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnDBSerialNo"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("hidFooterItemCancel"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnItemCancel"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("hidFooterItemOrder"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnItemOrder"), HtmlInputHidden).Value

                            DirectCast(ctrl.FindControl("txt_MedList"), HtmlInputText).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnMedName"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("hdnFooterMedCatCode"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnMedCatCode"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("txt_MedCat"), HtmlInputText).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnMedCatName"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("txt_MedAlias"), HtmlInputText).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnMedAlias"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("hdnFooterMedCode"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnMedCode"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("txt_IssNo"), HtmlInputText).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnIssNo"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("txt_IssQty"), HtmlInputText).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnIssQty"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("txt_Qty"), HtmlInputText).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnQty"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("txt_SRate"), HtmlInputText).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnSRate"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("txt_Batch"), HtmlInputText).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnBatch"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("hdnFooterPRate"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnPrate"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("hdnFooterDocType"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnDocType"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("hdnFooterDocNo"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnDocNo"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("hdnFooterSSlno"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnSSlno"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("hdnFooterItcSlno"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnItcSlno"), HtmlInputHidden).Value
                            DirectCast(ctrl.FindControl("hdnFooterBatch"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnBatch"), HtmlInputHidden).Value

                            ' The entry row's batch-required flag is restored from the line's
                            ' hdnBatchRgd, so AddRow applies the same batch rule to the edited
                            ' line.
                            DirectCast(ctrl.FindControl("hdnbatchMandatory"), HtmlInputHidden).Value = DirectCast(RptrStoreRequestTable.Items(row).FindControl("hdnBatchRgd"), HtmlInputHidden).Value

                        End If
                    Next

                    amount = 0.00
                    txtTotalAmount.Value = FormatNumber(amount, Val(hdnDecimal.Value), TriState.UseDefault, TriState.UseDefault, TriState.True)


                ' Rebuilds every rendered line except the one whose hdnItemId equals the command
                ' argument, shows the store picker again and recomputes the total. Lines marked
                ' "C" are carried over here. Because i advances for every line, the removed one
                ' included, deleting the second of three lines leaves slno values 1 and 3; AddRow
                ' numbers them 1, 2 on its next rebuild.
                Case "DeleteRow"

                    Sel_StoreList.Visible = True
                    div_SelReqFrom.Visible = False

                    Dim repObj As Repeater = RptrStoreRequestTable
                    dt.Clear()

                    For row As Integer = 0 To RptrStoreRequestTable.Items.Count - 1

                        dr = dt.NewRow
                        i = i + 1
                        dr("slno") = i
                        dr("ItemSlno") = DirectCast(repObj.Items(row).FindControl("hdnItemId"), HtmlInputHidden).Value
                        dr("DbSerialNo") = DirectCast(repObj.Items(row).FindControl("hdnDBSerialNo"), HtmlInputHidden).Value
                        dr("ItemCancel") = DirectCast(repObj.Items(row).FindControl("hdnItemCancel"), HtmlInputHidden).Value
                        dr("ItemOrder") = DirectCast(repObj.Items(row).FindControl("hdnItemOrder"), HtmlInputHidden).Value
                        dr("MedAlias") = DirectCast(repObj.Items(row).FindControl("hdnMedAlias"), HtmlInputHidden).Value
                        dr("MedCode") = DirectCast(repObj.Items(row).FindControl("hdnMedCode"), HtmlInputHidden).Value
                        dr("MedName") = DirectCast(repObj.Items(row).FindControl("hdnMedName"), HtmlInputHidden).Value
                        dr("IssNo") = DirectCast(repObj.Items(row).FindControl("hdnIssNo"), HtmlInputHidden).Value
                        dr("IssQty") = DirectCast(repObj.Items(row).FindControl("hdnIssQty"), HtmlInputHidden).Value
                        dr("Qty") = DirectCast(repObj.Items(row).FindControl("hdnQty"), HtmlInputHidden).Value
                        dr("MedCatCode") = DirectCast(repObj.Items(row).FindControl("hdnMedCatCode"), HtmlInputHidden).Value
                        dr("MedCatName") = DirectCast(repObj.Items(row).FindControl("hdnMedCatName"), HtmlInputHidden).Value
                        dr("SDN_AMOUNT") = DirectCast(repObj.Items(row).FindControl("hdnSRate"), HtmlInputHidden).Value
                        dr("Prate") = DirectCast(repObj.Items(row).FindControl("hdnPrate"), HtmlInputHidden).Value
                        dr("DocType") = DirectCast(repObj.Items(row).FindControl("hdnDocType"), HtmlInputHidden).Value
                        dr("DocNo") = DirectCast(repObj.Items(row).FindControl("hdnDocNo"), HtmlInputHidden).Value
                        dr("SSlno") = DirectCast(repObj.Items(row).FindControl("hdnSSlno"), HtmlInputHidden).Value
                        dr("ItcSlno") = DirectCast(repObj.Items(row).FindControl("hdnItcSlno"), HtmlInputHidden).Value
                        dr("Batch") = DirectCast(repObj.Items(row).FindControl("hdnBatch"), HtmlInputHidden).Value
                        If Not DirectCast(repObj.Items(row).FindControl("hdnItemId"), HtmlInputHidden).Value = e.CommandArgument.ToString Then
                            dt.Rows.Add(dr)
                        End If
                        ' dr is the same object that was just added, so setting MCC_BATCHRQD after
                        ' Rows.Add still lands in the table. For the removed line the row is
                        ' simply discarded.
                        Dim sBatchRgd As String = DirectCast(repObj.Items(row).FindControl("hdnBatchRgd"), HtmlInputHidden).Value.Trim
                        If (sBatchRgd = "Y") Then
                            dr("MCC_BATCHRQD") = "Y"
                        Else
                            dr("MCC_BATCHRQD") = "N"
                        End If
                    Next
                    RptrStoreRequestTable.DataSource = dt
                    RptrStoreRequestTable.DataBind()

                    ' Same formula as AddRow: removing the 3 × 4 line from the example total of 37
                    ' leaves 25.
                    dAmount = dt.AsEnumerable().Sum(Function(x) CDbl(x.Field(Of String)("Qty")) * CDbl(x.Field(Of String)("SDN_AMOUNT")))
                    txtTotalAmount.Value = FormatNumber(dAmount, Val(hdnDecimal.Value), TriState.UseDefault, TriState.UseDefault, TriState.True)

                ' Blanks the entry row and sets hidFooterDbSerialNo to "NIL", the marker
                ' UpdateData uses to recognise a line that was never stored. It also clears
                ' hidFootItemSlno so the next AddRow appends instead of replacing.
                Case "ClearTxt"

                    If Sel_StoreList.SelectedIndex = 0 Then
                        Sel_StoreList.Visible = True
                        div_SelReqFrom.Visible = False
                    Else
                        Sel_StoreList.Visible = False
                        div_SelReqFrom.Visible = True
                    End If
                    Dim ctrl As Control = RptrStoreRequestTable.Controls(RptrStoreRequestTable.Controls.Count - 1).Controls(0)

                    DirectCast(ctrl.FindControl("hidFootItemSlno"), HtmlInputHidden).Value = ""
                    DirectCast(ctrl.FindControl("hidFooterDbSerialNo"), HtmlInputHidden).Value = "NIL"
                    DirectCast(ctrl.FindControl("hidFooterItemCancel"), HtmlInputHidden).Value = ""
                    DirectCast(ctrl.FindControl("HidFooterItemOrder"), HtmlInputHidden).Value = ""

                    DirectCast(ctrl.FindControl("txt_MedAlias"), HtmlInputText).Value = ""
                    DirectCast(ctrl.FindControl("txt_MedCat"), HtmlInputText).Value = ""
                    DirectCast(ctrl.FindControl("hdnFooterMedCatCode"), HtmlInputHidden).Value = ""
                    DirectCast(ctrl.FindControl("txt_MedList"), HtmlInputText).Value = ""
                    DirectCast(ctrl.FindControl("hdnFooterMedCode"), HtmlInputHidden).Value = ""

                    DirectCast(ctrl.FindControl("txt_IssNo"), HtmlInputText).Value = ""
                    DirectCast(ctrl.FindControl("txt_IssQty"), HtmlInputText).Value = ""
                    DirectCast(ctrl.FindControl("txt_SRate"), HtmlInputText).Value = ""
                    DirectCast(ctrl.FindControl("txt_Qty"), HtmlInputText).Value = ""
                    DirectCast(ctrl.FindControl("txt_Batch"), HtmlInputText).Value = ""

                    DirectCast(ctrl.FindControl("hdnFooterPRate"), HtmlInputHidden).Value = ""

                    DirectCast(ctrl.FindControl("hdnFooterDocNo"), HtmlInputHidden).Value = ""
                    DirectCast(ctrl.FindControl("hdnFooterSSlno"), HtmlInputHidden).Value = ""
                    DirectCast(ctrl.FindControl("hdnFooterItcSlno"), HtmlInputHidden).Value = ""
                    DirectCast(ctrl.FindControl("hdnFooterBatch"), HtmlInputHidden).Value = ""



            End Select
            ' Reached only when a command runs to its end; each Exit Sub above skips both scripts.
            ' The catch disables the store list again but does not move focus.
            _genfun.RunScript(Me, "disableReqFromList();", False)
            _genfun.RunScript(Me, "$('#RptrStoreRequestTable_txt_MedList').focus();", False)
        Catch ex As Exception
            _genfun.RunScript(Me, "disableReqFromList();", False)
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Opens a saved return from the history grid in view mode. It first resets the search area
    ''' through btnClear_ServerClick, which reruns the default search, and switches hdnPageState to
    ''' "E" so SaveButton refuses to save. The return's serial goes onto btnPrint as data-code, and
    ''' hdnEdtDbSerialNo is filled from the loaded rows for the cancel path.
    ''' </summary>
    Protected Sub RptrStoreReqHistory_ItemCommand(ByVal source As Object, ByVal e As RepeaterCommandEventArgs) Handles RptrStoreReqHistory.ItemCommand
        Dim dt1 As New DataTable
        Dim settingsBLL As SettingsBLL
        Dim _StoreBLL As IndentBLL
        Dim returnHistObj As StoreNewReturnDto
        Try
            _StoreBLL = New IndentBLL
            returnHistObj = New StoreNewReturnDto
            settingsBLL = New SettingsBLL
            Select Case e.CommandName
                Case "EditRow"
                    btnClear_ServerClick(btnClear, e)
                    ''Added for cancel process
                    hdnPageState.Value = "E"
                    Sel_StoreList.Visible = False
                    div_SelReqFrom.Visible = True
                    returnHistObj.StoreRetSlno = e.CommandArgument.ToString
                    btnPrint.Attributes.Add("data-code", e.CommandArgument.ToString)
                    ' CheckForCancelReturnStatus returns either a String status word or a Boolean,
                    ' so callers branch on the runtime type before comparing. Here any String
                    ' hides Save and shows Print, and CANCEL also disables the Cancel button.
                    Dim cancelStatus As Object = _StoreBLL.CheckForCancelReturnStatus(returnHistObj)
                    If TypeOf cancelStatus Is String Then
                        If cancelStatus = "CANCEL" Then
                            _genfun.RunScript(Me, "ShowError('Warning','Already Cancelled.')", False)
                            _genfun.RunScript(Me, "$('#CancelButton').attr('disabled','disabled');", True)

                        End If
                        _genfun.RunScript(Me, "$('#SaveButton').hide();$('.btnHide').hide();$('#btnPrint').show();", False)

                    End If
                    '' End for cancel process

                    returnHistObj.OutStockable = hdnStockable.Value
                    returnHistObj.outletCode = Session("IndentOutletCode")
                    ' The financial year comes from today's date, not from the return's own date.
                    ' It is passed with the outlet and the stockable flag to fetch the lines.
                    returnHistObj.StoreRetFinYear = settingsBLL.GetFinancialYear(Date.Now.Date)

                    dt1 = _StoreBLL.GetReturnItemList(returnHistObj)
                    ' Header fields are read from row 0 of the line list, so an empty result
                    ' throws on Rows(0) and ends in the catch with the entry form already reset. A
                    ' null ReceivedBy becomes a single space, which is also shown as the box's
                    ' tooltip.
                    Dim sReceivedBy As String
                    '' Main Entry Details

                    txtReceivedBy.Value = IIf(IsDBNull(dt1.Rows(0)("ReceivedBy")), " ", dt1.Rows(0)("ReceivedBy"))
                    sReceivedBy = IIf(IsDBNull(dt1.Rows(0)("ReceivedBy")), " ", dt1.Rows(0)("ReceivedBy"))

                    txtReceivedBy.Attributes.Add("title", sReceivedBy)

                    ' SM_NO becomes both the displayed and the held document number, replacing the
                    ' 000001 set by LoadPageInitData. The request date is shown with its time.
                    hdnReqDocId.Value = dt1(0)("SM_NO")
                    div_lblDocId.InnerText = dt1(0)("SM_NO")
                    hdnReqtBy.Value = dt1(0)("ReqUser")
                    div_lblReqUser.InnerText = dt1(0)("ReqUser")
                    hdnEdtDbSerialNo.Value = dt1(0)("SrcSlno")
                    txtRemarks.Value = dt1(0)("SMC_ENTREMARKS").ToString()
                    div_lblsysdate.InnerText = _genfun.GetDateString(CDate(dt1(0)("ReqDate")), "dd/MM/yyyy hh:mm:ss tt")
                    ' hidDate keeps Smddate. CancelButton_ServerClick later parses it as
                    ' dd/MM/yyyy to check whether a monthly stock process already covers the
                    ' return's date.
                    hidDate.Value = dt1(0)("Smddate")
                    div_reqFrom.InnerText = "Store"

                    hdnStoreCode.Value = dt1(0)("ST_CODE")
                    div_SelReqFrom.InnerHtml = ""
                    div_SelReqFrom.InnerText = dt1(0)("PSC_DESC")
                    _genfun.RunScript(Me, " $('#div_SelReqFrom').css('border', '0px solid rgb(195, 193, 193)');", False)

                    ' Renames the stored columns to the names AddRow builds and the repeater
                    ' binds, for example SupQty to Qty and SrcSlno to DbSerialNo. This lets one
                    ' template render both saved and new lines. Some renames keep the same name.
                    dt1.Columns("IndexSlno").ColumnName = "Slno"
                    dt1.Columns("RowSlno").ColumnName = "ItemSlno"
                    dt1.Columns("SrcSlno").ColumnName = "DbSerialNo"
                    dt1.Columns("SrcCancel").ColumnName = "ItemCancel"
                    dt1.Columns("MedAlias").ColumnName = "MedAlias"
                    dt1.Columns("MedCatCode").ColumnName = "MedCatCode"
                    dt1.Columns("MedCatName").ColumnName = "MedCatName"
                    dt1.Columns("MedCode").ColumnName = "MedCode"
                    dt1.Columns("MedDesc").ColumnName = "MedName"
                    dt1.Columns("IssNo").ColumnName = "IssNo"
                    dt1.Columns("IssQty").ColumnName = "IssQty"
                    dt1.Columns("SupQty").ColumnName = "Qty"
                    dt1.Columns("SDN_AMOUNT").ColumnName = "SDN_AMOUNT"
                    dt1.Columns("DocType").ColumnName = "DocType"
                    dt1.Columns("DocNo").ColumnName = "DocNo"
                    dt1.Columns("SSlno").ColumnName = "SSlno"
                    dt1.Columns("ItcSlno").ColumnName = "ItcSlno"
                    dt1.Columns("OrderNo").ColumnName = "ItemOrder"
                    dt1.Columns("BATCH").ColumnName = "Batch"

                    _genfun.RunScript(Me, "changeToPageLoadView();", True)
                    _genfun.RunScript(Me, "$('#SaveButton').hide();$('.btnHide').hide();$('#btnPrint').show();", True)
                    RptrStoreRequestTable.DataSource = dt1
                    RptrStoreRequestTable.DataBind()
                    Dim amount As Double

                    ' Here Qty and SDN_AMOUNT are read as Decimal, the types the fetched table
                    ' carries, whereas the add and delete paths read strings built from hidden
                    ' inputs. The product sum is the same: 2 × 12.5 + 3 × 4 gives 37.
                    amount = dt1.AsEnumerable().Sum(Function(x) CDbl(x.Field(Of Decimal)("Qty")) * CDbl(x.Field(Of Decimal)("SDN_AMOUNT")))
                    txtTotalAmount.Value = FormatNumber(amount, Val(hdnDecimal.Value), TriState.UseDefault, TriState.UseDefault, TriState.True)

                    ' After binding, each SRate label is reformatted to InveDecimal places, so
                    ' 12.5 with three places shows 12.500.
                    For row As Integer = 0 To RptrStoreRequestTable.Items.Count - 1
                        DirectCast(RptrStoreRequestTable.Items(row).FindControl("SRate"), Label).Text = FormatNumber(DirectCast(RptrStoreRequestTable.Items(row).FindControl("SRate"), Label).Text, InveDecimal)
                    Next

            End Select

        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Cancel StoreRequisition Process"
    ''' <summary>
    ''' Runs after the user confirms deletion. It checks the status again at the moment of
    ''' cancelling rather than relying on the check made in CancelButton_ServerClick. It then calls
    ''' CancelReturnRequest with the serial and the reason from hdnreason. On success it shows a
    ''' message, refreshes the history grid and switches the client view back. A String status other
    ''' than the three handled words falls through and the function ends without Return, which
    ''' yields False.
    ''' </summary>
    Private Function CancelMasterListEntry() As Boolean
        Dim retHistoryObj As New StoreNewReturnDto
        Try
            retHistoryObj.StoreRetSlno = hdnEdtDbSerialNo.Value.Trim
            retHistoryObj.SrRetCanReason = hdnreason.Value.Trim
            Dim cancelStatus As Object = _IndentBLL.CheckForCancelReturnStatus(retHistoryObj)
            If TypeOf cancelStatus Is String Then
                If cancelStatus = "ISSUED" Then
                    _genfun.RunScript(Me, "ShowError('Warning','Cannot Cancel,Already Issued.')", False)
                    Return False
                ElseIf cancelStatus = "CANCEL" Then
                    _genfun.RunScript(Me, "ShowError('Warning','Already Cancelled.')", False)
                    Return False
                ElseIf cancelStatus = "NODATA" Then
                    _genfun.RunScript(Me, "ShowError('Warning','Something went wrong.')", False)
                    Return False
                End If
            ElseIf TypeOf cancelStatus Is Boolean Then
                If cancelStatus Then
                    If _IndentBLL.CancelReturnRequest(retHistoryObj) Then
                        ShowMessage("Data deleted successfully.", True)
                        GetStoreRequisitionHistory()
                        _genfun.RunScript(Me, "ChagePageView();", False)
                        Return True
                    Else
                        _genfun.RunScript(Me, "ShowError('Warning','Something went wrong.')", False)
                        Return False
                    End If
                Else
                    _genfun.RunScript(Me, "ShowError('Warning','Something went wrong.')", False)
                    Return False
                End If
            End If

        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Save only inserts. In state "I" it runs SaveData; on success it resets the lines and header,
    ''' keeps the new serial on btnPrint, sets hdnActionState to "Print" and asks whether to print.
    ''' State "E" only reports that editing is not allowed. After either path, if the search dates
    ''' are valid the history grid is refreshed with the current criteria.
    ''' </summary>
    Protected Sub SaveButton_ServerClick(sender As Object, e As EventArgs) Handles SaveButton.ServerClick
        Try
            If ValidatePage() Then
                If hdnPageState.Value = "I" Then
                    Dim retRequest As StoreNewReturnDto = SaveData()
                    If retRequest IsNot Nothing Then
                        btnPrint.Attributes.Add("data-code", retRequest.StoreRetSlno)
                        initializeRepeater()
                        LoadPageInitData()
                        ShowMessage("Data Saved Successfully", True)
                        ' MsgButton_Click reads this value after the print prompt to trigger the
                        ' print button.
                        hdnActionState.Value = "Print"
                        _genfun.RunScript(Me, "UserMsgBox('Do you want to print ?','Print Confirmation')", False)

                        pageStateInsert()
                        Sel_StoreList.Visible = True
                        Sel_StoreList.SelectedIndex = 0
                        txtTotalAmount.Value = ""
                    Else
                        _genfun.RunScript(Me, "ShowError('Warning','Error Cannot Save')", False)

                        _genfun.RunScript(Me, "disableReqFromList();", False)
                    End If
                ElseIf hdnPageState.Value = "E" Then
                    ShowMessage("Cannot Edit", True)

                End If

            End If
            If ValidatePrevData() Then
                GetStoreRequisitionHistory()
            End If
        Catch ex As Exception
            ShowMessage("Error Cannot Save", True)
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Registers a browser confirm that clicks #btnPrint when accepted; an empty serial registers
    ''' an empty script. The key ShowAlert is fixed, so a second call in the same request adds
    ''' nothing.
    ''' </summary>
    Private Sub ShowPopUp(ByVal nSerialNo As String)
        ' Check for print in one click
        Dim sShowPopUp As String = ""
        If nSerialNo.Length > 0 Then
            sShowPopUp = "var cnfm=confirm('Do you want to print ?'); if (cnfm) { $('#btnPrint').trigger('click'); } "
        End If
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ShowAlert", sShowPopUp, True)

    End Sub

    ''' <summary>
    ''' Dispatches on hdnActionState, which records which question the confirmation box asked.
    ''' CancelMasterEntry, set by CancelButton_ServerClick after its checks, runs the cancellation.
    ''' Print, set after a save, clicks the print button in the browser. The field holds one value,
    ''' so at most one branch runs.
    ''' </summary>
    Protected Sub MsgButton_Click(sender As Object, e As EventArgs) Handles MsgButton.Click
        ' Added for Cancel Requisition
        If hdnActionState.Value = "CancelMasterEntry" Then
            CancelMasterListEntry()
        End If

        If hdnActionState.Value = "Print" Then
            _genfun.RunScript(Me, "$('#btnPrint').trigger('click');", True)
        End If
    End Sub

    ''' <summary>
    ''' Page method returning the SMNO value for a store code. It returns the first row's SMNO, "0"
    ''' when that value is empty, an empty string when there are no rows, and Nothing when anything
    ''' throws.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function getSmNo(ByVal storeCode As String) As String
        Try

            Dim dtStoreSMNO As DataTable
            Dim _StoreBLL As New IndentBLL
            Dim rtnSN As String = ""

            dtStoreSMNO = _StoreBLL.getStoreReturnNo(storeCode)

            If Not dtStoreSMNO.Rows.Count = 0 Then
                If Not dtStoreSMNO.Rows(0)("SMNO") = "" Then
                    rtnSN = dtStoreSMNO.Rows(0)("SMNO")
                Else
                    rtnSN = "0"
                End If

            End If
            Return rtnSN

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Page method that renders issued stock for an item as an HTML table. The item code, type
    ''' string and day value go straight to getItemIssue. Each row calls getItemDetails when clicked
    ''' and carries hidden inputs and data attributes holding the issue slno, stock slno, item code,
    ''' document type and number, batch, batch-required flag, amount, purchase rate and the CSSD
    ''' value. It returns a not-found message when there are no rows and Nothing on any exception.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function BindItem(ByVal itemCode As String, ByVal dType As String, ByVal dayVal As Integer) As String
        Dim gf As New GenFunction
        Dim _StoreBLL As New IndentBLL
        Dim dt As New DataTable
        Try
            ' A shared page method runs without the page lifecycle, so Page_Load's session check
            ' does not apply and is repeated here.
            gf.CheckSession() ' Session Expiration Check

            Dim hosp = _StoreBLL.GetHospitalSettings()
            Dim decimalVal As Integer = hosp.HospitalDecimal
            Dim decimalValInv As Integer = hosp.HospitalInventoryDecimal
            Dim strTable As String

            dt = _StoreBLL.getItemIssue(itemCode, dType, dayVal)

            If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then

                strTable = "<table id='tblIssItem' class='CommonTable'>"
                strTable = strTable + "<tr class='header'  > <th  > "
                strTable = strTable + "<span>Sl#</span>"
                strTable = strTable + "</th>"
                strTable = strTable + "<th  >"
                strTable = strTable + "<span>Issue#</span>"
                strTable = strTable + "</th>"
                strTable = strTable + "<th >"
                strTable = strTable + "<span>Issue Date</span>"
                strTable = strTable + "</th>"
                strTable = strTable + "<th  >"
                strTable = strTable + "<span>Item</span>"
                strTable = strTable + "</th>"
                strTable = strTable + "<th  >"
                strTable = strTable + "<span>Batch</span>"
                strTable = strTable + "</th>"
                strTable = strTable + "<th >"
                strTable = strTable + "<span>Expiry Date</span>"
                strTable = strTable + "</th>"
                strTable = strTable + "<th  >"
                strTable = strTable + "<span>Qty</span>"
                strTable = strTable + "</th>"
                strTable = strTable + "<th  >"
                strTable = strTable + "<span>Selling Rate</span>"
                strTable = strTable + "</th></tr>"

                Dim amount As Double
                For row As Integer = 0 To dt.Rows.Count - 1

                    strTable = strTable + "<tr title='Click on  the row to select Batch' onclick='getItemDetails(this);' data-CSSD='" & IIf(IsDBNull(dt.Rows(row)("CSSD")), 0, dt.Rows(row)("CSSD")) & "'  data-Prate='" & dt.Rows(row)("ITN_PRATE") & "' >"
                    strTable = strTable + "<td>" & dt.Rows(row)("LBLSLNO")
                    strTable = strTable + "<input type='hidden' id='hdnSlno' value='" & dt.Rows(row)("SIC_SLNO") & "'/>"
                    strTable = strTable + "<input type='hidden' id='hdnItcSlno' value='" & dt.Rows(row)("ITC_SLNO") & "'/>"
                    strTable = strTable + "<input type='hidden' id='hdnItCode' value='" & dt.Rows(row)("IT_CODE") & "'/>"
                    strTable = strTable + "<input type='hidden' id='hdnDocType' value='" & dt.Rows(row)("ITC_DOCTYPE") & "'/>"
                    strTable = strTable + "<input type='hidden' id='hdnDocNo' value='" & dt.Rows(row)("ITC_DOCNO") & "'/>"
                    strTable = strTable + "<input type='hidden' id='hdnBatchRgd' value='" & dt.Rows(row)("mcc_batchrqd") & "'/>"
                    strTable = strTable + "<input type='hidden' id='hdnbatch_no' value='" & HttpUtility.HtmlEncode(dt.Rows(row)("ITC_BATCHNO")) & "'/>"
                    ' amount is the MRP rounded to hospital decimals without digit grouping, so
                    ' the string converts back into the Double; a null MRP gives 0. It is written
                    ' into hdnAmount and shown in the last column, formatted there with inventory
                    ' decimals and grouping. With two hospital and three inventory decimals, MRP
                    ' 1234.567 becomes 1234.57 in the hidden input and 1,234.570 on screen.
                    amount = IIf(IsDBNull(dt.Rows(row)("ITN_MRP")), FormatNumber(0.0, decimalVal, TriState.UseDefault, TriState.UseDefault, TriState.False), FormatNumber(CDbl(dt.Rows(row)("ITN_MRP")), decimalVal, TriState.UseDefault, TriState.UseDefault, TriState.False))
                    strTable = strTable + "<input type='hidden' id='hdnAmount' value='" & amount & "'/>"
                    strTable = strTable + "</td>"

                    If Not IsDBNull(dt.Rows(row)("SI_NO")) Then
                        strTable = strTable + "<td>" & dt.Rows(row)("SI_NO") & " </td>"
                    Else
                        strTable = strTable + "<td></td>"
                    End If
                    If Not IsDBNull(dt.Rows(row)("SID_DATE")) Then
                        strTable = strTable + "<td>" + gf.GetDateString(CDate(dt.Rows(row)("SID_DATE")), "dd/MM/yyyy") + " </td>"
                    Else
                        strTable = strTable + "<td></td>"
                    End If
                    If Not IsDBNull(dt.Rows(row)("MedDesc")) Then
                        strTable = strTable + "<td>" & HttpUtility.HtmlEncode(dt.Rows(row)("MedDesc")) & " </td>"
                    Else
                        strTable = strTable + "<td></td>"
                    End If

                    If Not IsDBNull(dt.Rows(row)("ITC_BATCHNO")) Then
                        strTable = strTable + "<td>"
                        If Not IsDBNull(dt.Rows(row)("CSSD")) Then
                            ' A CSSD value above zero adds the recalled-batch icon before the
                            ' batch text. Items flagged "N" for batch required show "No Batch"
                            ' even when a batch number exists.
                            If dt.Rows(row)("CSSD") > 0 Then
                                strTable = strTable + "<img src='../Indent/Img/recall.jpg' alt='Print' title='Recalled Batch' class='imgCSS' >"
                            End If
                        End If

                        If dt.Rows(row)("mcc_batchrqd") = "N" Then
                            strTable = strTable + "No Batch </td>"
                        Else
                            strTable = strTable & HttpUtility.HtmlEncode(dt.Rows(row)("ITC_BATCHNO")) & " </td>"
                        End If

                    Else
                        strTable = strTable + "<td></td>"
                    End If
                    If Not IsDBNull(dt.Rows(row)("ITD_EXPDATE")) Then
                        strTable = strTable + "<td>" + gf.GetDateString(CDate(dt.Rows(row)("ITD_EXPDATE")), "dd/MM/yyyy") + " </td>"
                    Else
                        strTable = strTable + "<td></td>"
                    End If
                    If Not IsDBNull(dt.Rows(row)("SIN_QTY")) Then
                        strTable = strTable + "<td style='text-align:right'>" & dt.Rows(row)("SIN_QTY") & " </td>"
                    Else
                        strTable = strTable + "<td></td>"
                    End If
                    If Not IsDBNull(dt.Rows(row)("Itn_MRP")) Then
                        strTable = strTable + "<td style='text-align:right'>" + FormatNumber(amount, decimalValInv, TriState.UseDefault, TriState.UseDefault, TriState.True) + " </td>"
                    Else
                        strTable = strTable + "<td></td>"
                    End If

                    strTable = strTable + "</tr>"
                Next
                strTable += "</table>"

            Else
                strTable = "<div style='margin-top:10px' class='cssNoContent'>Item Details Not Found.</div>"
            End If
            Return strTable
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Page method returning the markup for a check-period dialog. It has a numeric box defaulting
    ''' to 6, limited to four characters and filtered by NumOnly, and Year, Month and Day radio
    ''' buttons with values Y, M and D, with Year checked.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function BindFillItem() As String
        Dim drpList As String = ""
        drpList = "<table id='tblIssItem' class='mdl_rigt_cntnt_table CommonTable' style='width:100%;height:100%;colour:black; border:none;'>"
        drpList = drpList + "<tr><td align='right'>Check Period</td><td align='center'>:</td>"
        drpList = drpList + "<td><input type='text' value='6' id='txtValue' onkeypress='return NumOnly(event)' maxlength='4' /></td>"
        drpList = drpList + "<td><input type='radio'  ID='radYear' Name='MainRad' checked='true' value='Y'/><label for='radYear'> Year</label>"
        drpList = drpList + "<input type='radio'  ID='radMon' Name='MainRad' value='M' /> <label for='radMon'>Month</label>"
        drpList = drpList + "<input type='radio'  ID='radDay' Name='MainRad' value='D' /> <label for='radDay'>Day</label>"
        drpList = drpList + "</tr>"
        drpList = drpList + "</table>"
        Return drpList

    End Function

    ''' <summary>
    ''' Page method for the item search. Each result row becomes a dictionary keyed by column name,
    ''' so the page method serialises the list as an array of objects with one property per column
    ''' returned by GetItemList.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function getItemList(ByVal searchText As String) As List(Of Dictionary(Of String, Object))
        Dim dt As DataTable = New IndentBLL().GetItemList(searchText)
        Return dt.AsEnumerable().Select(Function(r) dt.Columns.Cast(Of DataColumn)().ToDictionary(Function(c) c.ColumnName, Function(c) r(c))).ToList()
    End Function

    ''' <summary>
    ''' Runs the history search with the current criteria and restores the client's list view. The
    ''' search shows its own validation messages.
    ''' </summary>
    Protected Sub btnSearch_ServerClick(sender As Object, e As EventArgs) Handles btnSearch.ServerClick
        Try
            GetStoreRequisitionHistory()
            _genfun.RunScript(Me, "ChagePageView();", False)
        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Makes the same four date checks as GetStoreRequisitionHistory plus an order check. It
    ''' returns True or False instead of exiting, so SaveButton_ServerClick can decide whether to
    ''' refresh the history.
    ''' </summary>
    Private Function ValidatePrevData() As Boolean
        Dim dFromDate As Date
        Dim dToDate As Date
        Try
            If txtFromDate.Value = "" Then
                _genfun.RunScript(Me, "ShowError('Warning','Enter From Date')", False)
                txtFromDate.Focus()
                Return False
            End If

            If txtToDate.Value = "" Then
                _genfun.RunScript(Me, "ShowError('Warning','Enter To Date')", False)
                txtToDate.Focus()
                Return False
            End If

            If Not _genfun.ConvertToDate(txtFromDate.Value, dFromDate, "dd/MM/yyyy") Then
                _genfun.RunScript(Me, "ShowError('Warning','Error in From Date')", False)
                txtFromDate.Focus()
                Return False
            End If

            If Not _genfun.ConvertToDate(txtToDate.Value, dToDate, "dd/MM/yyyy") Then
                _genfun.RunScript(Me, "ShowError('Warning','Error in To Date')", False)
                txtToDate.Focus()
                Return False
            End If

            ' DateDiff in days is To minus From. Equal dates give 0 and pass; a From one day after
            ' To gives -1 and fails.
            If DateDiff("d", dFromDate, dToDate) < 0 Then
                _genfun.RunScript(Me, "ShowError('Warning','From Date cannot be greater than To Date')", False)
                txtFromDate.Focus()
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Leaves a viewed return for a blank new entry. It clears the total, reloads the header, lines
    ''' and store list, and restores the new-entry buttons. It then resets the search boxes to
    ''' yesterday through today with "--All--" and reruns the search. The grid is emptied first, so
    ''' it stays empty if the search stops on a validation message.
    ''' </summary>
    Protected Sub BackButton_ServerClick(sender As Object, e As EventArgs) Handles BackButton.ServerClick
        txtTotalAmount.Value = ""
        _genfun.RunScript(Me, "changeToPageLoadView();", True)
        LoadPageInitData()
        initializeRepeater()
        Sel_StoreList.Visible = True
        LoadStoreList()
        ClientSideJavaScriptExecute()
        _genfun.RunScript(Me, "pageLoadBaseJquery();$('#CancelButton').hide();$('#BackButton').hide();$('#btnCancel').show();", True)
        txtToDate.Value = Date.Now.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        txtFromDate.Value = Date.Now.Date.AddDays(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

        txtDocId.Value = ""
        selStore.SelectedIndex = 0
        RptrStoreReqHistory.DataSource = New DataTable
        RptrStoreReqHistory.DataBind()
        div_SelReqFrom.Visible = False

        Sel_StoreList.Visible = True
        txtReceivedBy.Value = ""
        GetStoreRequisitionHistory()
    End Sub

    ''' <summary>
    ''' First half of cancelling a saved return. It refuses returns already issued or cancelled,
    ''' then parses the stored date from hidDate and asks CheckMonthlyProcessExists about the
    ''' outlet. A result of 0 refuses the deletion because the stock process is already done. Only
    ''' when every check passes is hdnActionState set to CancelMasterEntry and the confirmation
    ''' shown; MsgButton_Click completes the cancel. The view-mode buttons are restored at the end
    ''' unless an exception occurs.
    ''' </summary>
    Protected Sub CancelButton_ServerClick(sender As Object, e As EventArgs) Handles CancelButton.ServerClick
        Dim returnHist As New StoreNewReturnDto
        Try
            returnHist.StoreRetSlno = hdnEdtDbSerialNo.Value
            Dim cancelStatus As Object = _IndentBLL.CheckForCancelReturnStatus(returnHist)
            If TypeOf cancelStatus Is String Then
                If cancelStatus = "ISSUED" Then
                    _genfun.RunScript(Me, "ShowError('Warning','Cannot Cancel,Already Issued.')", False)
                ElseIf cancelStatus = "CANCEL" Then
                    _genfun.RunScript(Me, "ShowError('Warning','Already Cancelled.')", False)
                ElseIf cancelStatus = "NODATA" Then
                    _genfun.RunScript(Me, "ShowError('Warning','Something went wrong.')", False)
                End If
            ElseIf TypeOf cancelStatus Is Boolean Then
                If cancelStatus = True Then
                    Dim returnDate As Date
                    If Not _genfun.ConvertToDate(hidDate.Value, returnDate, "dd/MM/yyyy") Then
                        _genfun.RunScript(Me, "ShowError('Error','Invalid Date');", False)
                    Else
                        Dim _PharmacystoreBLL As New PharmacyStoreBLL
                        Dim result As Integer = _PharmacystoreBLL.CheckMonthlyProcessExists(Session("IndentOutletCode"), returnDate, "O")
                        If result = 0 Then
                            _genfun.RunScript(Me, "ShowError('Warning','Stock process already done. Cannot delete the bill');", False)
                        Else
                            hdnActionState.Value = "CancelMasterEntry"
                            _genfun.RunScript(Me, "UserMsgBox('Do you want to delete?','Confirmation')", False)
                        End If
                    End If

                Else
                    _genfun.RunScript(Me, "ShowError('Warning','Something went wrong.')", False)
                End If
            End If
            _genfun.RunScript(Me, "$('#SaveButton').hide();$('.btnHide').hide();$('#btnPrint').show();$('#CancelButton').show();$('#BackButton').show();$('#btnCancel').hide();", False)
        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Formats a rate with hdnDecimal places and digit grouping. The base pattern "###,##0.00" has
    ''' eight characters up to and including the point, so padding to 8 + n leaves n decimals: n = 4
    ''' gives "###,##0.0000". With n of 2 or less the pattern keeps two places. With n = 3,
    ''' "12.3456" becomes "12.346". The string is converted to Double on return, so the caller gets
    ''' the rounded number rather than the text.
    ''' </summary>
    Protected Function RateRound(ByVal InpRate As String) As Double
        Dim formatstr As String = "###,##0.00"
        If Val(hdnDecimal.Value) > 2 Then
            formatstr = formatstr.PadRight(8 + Val(hdnDecimal.Value), "0"c)
        End If
        InpRate = Format(Val(InpRate), formatstr)
        Return InpRate
    End Function

    ''' <summary>
    ''' Discards the return being entered without touching the search area or the history grid. It
    ''' then reapplies the client wiring and hides the Cancel and Back buttons used in view mode.
    ''' </summary>
    Protected Sub btnCancel_ServerClick(sender As Object, e As EventArgs) Handles btnCancel.ServerClick
        Sel_StoreList.Visible = True
        txtTotalAmount.Value = ""
        LoadPageInitData()
        initializeRepeater()
        LoadStoreList()
        ClientSideJavaScriptExecute()
        _genfun.RunScript(Me, "pageLoadBaseJquery();$('#CancelButton').hide();$('#BackButton').hide();", True)
    End Sub

    ''' <summary>
    ''' Resets the search boxes to yesterday through today, with no document number and "--All--",
    ''' reruns the search and clears the remarks. RptrStoreReqHistory_ItemCommand calls this
    ''' directly before loading a return, so changes here also affect that path.
    ''' </summary>
    Protected Sub btnClear_ServerClick(sender As Object, e As EventArgs) Handles btnClear.ServerClick
        Try
            _genfun.RunScript(Me, "ChagePageView();", False)
            _genfun.RunScript(Me, "Datepicker();", False)
            txtToDate.Value = Date.Now.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            txtFromDate.Value = Date.Now.Date.AddDays(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            txtDocId.Value = ""
            selStore.SelectedIndex = 0
            GetStoreRequisitionHistory()
            txtRemarks.Value = ""

        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Choosing a clinic switches hdnCentralStoreClinic and reloads Sel_StoreList for it. The
    ''' history search reads the same field, so the next search lists that clinic's stores under
    ''' "--All--".
    ''' </summary>
    Protected Sub ddlClinic_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlClinic.SelectedIndexChanged
        hdnCentralStoreClinic.Value = ddlClinic.SelectedValue
        LoadStoreList()
    End Sub

End Class
