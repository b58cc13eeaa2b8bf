<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="StoreReturn.aspx.vb" Inherits="StoreReturn" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <title>Store Return</title>
    <link href="../css/EMRPatientRecord.css" rel="stylesheet" type="text/css" />
    <link href="../css/NSStyle.css" rel="stylesheet" type="text/css" />
    <link href="../css/EMRStyle.css" rel="stylesheet" type="text/css" />
    <link rel="stylesheet" href="../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css"
        type="text/css" />
    <link rel="stylesheet" href="../CSS/jquery-DT-pagination.css" type="text/css" />
    <link rel="stylesheet" href="../node_modules/jquery-ui/dist/themes/base/jquery-ui.min.css" type="text/css" />
    <script src="../node_modules/jquery/dist/jquery.min.js" type="text/javascript"></script>
    <script src="../node_modules/jquery-ui/dist/jquery-ui.min.js" type="text/javascript"></script>
    <script src="StoreReturn.js" type="text/javascript"></script>
    <style type="text/css">
     
        #StoreListing
{
    border-collapse:collapse;

}
#StoreListing tr
{
    cursor:pointer;
}

 #StoreListing th
{
  
    background-image:url("../images/parah.png");
    padding:2px;
 }
 
 #StoreListing tr td
 {
   padding:2px;
 }
 
 .ReceivedQty
 {
 	width:60px;
  }

    #StoreReqHistoryListing tr { 
      height: 20px; 
      cursor: pointer;
    }
    #StoreReqHistoryListing th { 
      background-image: url("../images/parah.png"); 
      padding: 3px; 
     
    }

      
    #StoreReqHistoryListing tr td { padding: 2px; }

    .ReceivedQty{
      width:60px;
    }
    
    #StoreReturnListing tr
    {
    	height:20px;
    	cursor:pointer;
    }
    
    #StoreReturnListing th
    {
    	background-image:url("../images/parah.png");
    	padding:3px;	
    }
    
    #StoreReturnListing tr td
    {
     padding:2px;	
    }
    
    #StoreReturnHistoryListing tr
    {
    	height:20px;
    	cursor:pointer;
    }
    
    #StoreReturnHistoryListing th
    {
     background-image:url("../images/parah.png");	
     padding:3px;
    }
    
    #StoreReturnHistoryListing tr td
    {
    	padding:2px;
    }
    .input_allocatetoall
    {
         width: 100%;
     }
    </style>
     
</head>
<body>
    <form id="StoreRequisition" runat="server">
      <asp:UpdateProgress ID="divLoadMessage" runat="server">
        <ProgressTemplate>
                    <div class="divLoadStatus">
                        Processing.. Please Wait...</div>
                </ProgressTemplate>
    </asp:UpdateProgress>
    <div id="divErrorMessage">
    </div>
    <div class="Subhead"><span id="spHead">Store Return</span></div>
     
    
    <div id="div_userMsg" style="display: none">
        <div class="Clear">
        </div>
        <div id="MsgToUserText">
        </div>
    </div>
    <asp:ScriptManager ID="ScriptManager1" runat="server">
    </asp:ScriptManager>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
        <ContentTemplate>
            
            <div id="SummaryDiv" style="margin-top:37px; padding:3px;">
                <div id="div_PageStateValues">
                      <input type="hidden" id="hdnreason" runat="server"/>
                    <input type="hidden" id="hdnDecimal" runat="server" value=""/>
                    <input type="hidden" id="hdnPageState" runat="server" value="I" />
                    <input type="hidden" id="hdnEdtDbSerialNo" runat="server" value="" />
                    <input type="hidden" id="hdnRequsetFrom" runat="server" value="" />
                    <input type="hidden" id="hdnOutletCode" runat="server" value="" />
                    <input type="hidden" id="hdnReqDocId" runat="server" value="" />
                    
                    <input type="hidden" id="hdnReqtBy" runat="server" value="" />
                    <input type="hidden" id="hdnPriority" runat="server" value="H" />
                    <input type="hidden" id="hdnReqTo" runat="server" value="S" />
                    <input type="hidden" id="hdnReqFrom" runat="server" value="" />
                    <input type="hidden" id="hdnPharCode" runat="server" value="" />
                    <input type="hidden" id="hdnStoreCode" runat="server" value="" />
                    <input type="hidden" id="hdnActionState" runat="server" />
                    <input type="hidden" id="hdnMhCode" runat="server" value="" />
                    <input type="hidden" id="hdnStockable" runat="server" value=""/>
                    <div class="Subhead" style="padding-left: 15px;">
                        Request Summary
                    </div>
                    <table>
                        <tr>
                            <td title="Descriptions">
                                <div id="div_lblDocId" runat="server" style="font-weight:bold;">
                            </div>

                              </td>
                             <td>

                                  Clinic
                              </td>
                             <td >
                                     <div id="div_lblReqHosp" runat="server" style="text-transform: uppercase;font-weight:bold;">
                                <asp:DropDownList ID="ddlClinic" class="bedshift_popup_txt2 jumpFocusToNext" Style="width: 100%" runat="server"
                                    AutoPostBack="true">
                                </asp:DropDownList>
                            </div>

                              </td>
                             <td >
                             Date

                              </td>
                             <td>
                  <div id="div_lblsysdate" runat="server" style="font-weight:bold;">
                            </div>
                    <input type='hidden' id="hidDate" runat="server" value=""/>

                              </td>
                             <td>

                               Outlet

                              </td>
                            
                             <td>
                                  <div id="div_lblOutlet" runat="server" style="font-weight:bold;">
                            </div>
                              </td>
                             <td>
                                  <div id="div_lblReqUser" runat="server" style="font-weight:bold;">
                            </div>
                              </td>
                         <td style="width: 7%;">
                        <div id="div_reqFrom" runat="server" class="">
                                Store
                            </div>
                              </td>
                             <td style="width: 19%;">
                                 
                                    <div id="div_SelReqFrom" runat="server" class="Mandatory" style="border: none">
                                       
                            </div>
                        <select id="Sel_StoreList" runat="server" class="input_allocate bedshift_popup_txt2 Mandatory jumpFocusToNext" tabindex="6" style="display:block">
                        </select>
                              </td>
                              <td style="width: 9%;">
                        <div id="divReceivedBy" runat="server" class="">
                                Received By
                            </div>
                              </td>
                             <td style="width: 17%;">
                                  <input type="text" id="txtReceivedBy" runat="server" maxlength="40" class="spnPatientName" value="" />
                            </td>
                            <td >
                                <input type="text" id="txtFromDate" runat="server" readonly="readonly" class="serchdateclass  Mandatory" style="width: 95%;
                                    position: relative;" placeholder="From Date" title="From Date" />
                           </td>
                              <td> 

                               To
                           </td>
                               <td>
                                <input type="text" id="txtToDate" runat="server" class="serchdateclass Mandatory" readonly="readonly" style="width: 95%;
                                    position: relative;" placeholder="To Date" title="To Date" />
                           </td>
                             <td> 

                               Doc#
                           </td>
                             <td>
                                <input type="text" id="txtDocId" runat="server" class="serchdateclass" style="width: 95%;
                                    position: relative;" onkeypress="return NumbersOnly(event);" placeholder="Doc #" title="Doc #" />
                           </td>
                            <td> 
                               Store

                           </td>
                              <td>
                                 <select id="selStore" runat="server" class="" style="width: 90%; position: relative;" />
                           </td>
                            <td> 
                                <button id="btnSearch" runat="server" accesskey="R" class="NewButton" style="height:30px; ;width:100px;margin-top:0px;" type="submit">
                                Search [Alt+R]
                            </button>
                           </td>
                             <td>
                                  <input type="button" id="btnClear" runat="server" UseSubmitBehavior="false" class="NewButton"
                                                    accesskey="C" value="Clear [Alt+C]" style="width:100px;height:30px;margin-top:0px; " />

                            </td>
                       <td>
                                <input type="text" id="txtTotalAmount" runat="server" readonly="readonly" style="text-align: right;" />
                            </td>
                        </tr>
                    </table>
                     <asp:Repeater ID="RptrStoreRequestTable" runat="server">
                        <HeaderTemplate>
                        <table  id="StoreListing" style="width: 100%">
                               <thead>
                               <tr  style="background-color:#c8e0f8;Color:Black;">
                                     <th style="text-align:left;width:2%"></th>
                                     <th style="text-align:left;width:20%">Drug Name</th>
                                     <th style="text-align:left;width:10%">Alias</th>
                                      <th style="text-align:left;width:10%">Batch</th>
                                     <th style="text-align:left;width:20%">Issued Doc#</th>
                                     <th style="text-align:right;width:5%">Issued Qty.</th>
                                     <th style="text-align: right; width: 10%">Ret. Date</th>
                                      <th style="text-align: left; width: 25%">Store</th>
                                      <th style="text-align: right; width: 2%">
                                      </th>
                                 </tr>
                                 </thead>
                               
                        </HeaderTemplate>
                        <ItemTemplate>
                                <tr>
                                    <td style="text-align:left;width:2%">
                                        <input type="hidden" id="hdnItemId"  runat="server" value='<%# Container.DataItem("ItemSlno")%>' />
                                        <input type="hidden" id="hdnDBSerialNo" runat="server" value='<%# Container.DataItem("DbSerialNo")%>' />
                                        <input type="hidden" id="hdnItemCancel" runat="server" value='<%# Container.DataItem("ItemCancel")%>' />
                                        <input type="hidden" id="hdnItemOrder" runat="server" value='<%# Container.DataItem("ItemOrder")%>' />
                                        <input type="hidden" id="hdnMedAlias" runat="server" value='<%# Container.DataItem("MedAlias")%>' />
                                        <input type="hidden" id="hdnMedCatCode" runat="server" value='<%# Container.DataItem("MedCatCode")%>' />
                                        <input type="hidden" id="hdnMedCatName" runat="server" value='<%# Container.DataItem("MedCatName")%>' />
                                        <input type="hidden" id="hdnMedCode" runat="server" value='<%# Container.DataItem("MedCode")%>' />
                                        <input type="hidden" id="hdnMedName" runat="server" value='<%# Container.DataItem("MedName")%>' />
                                        <input type="hidden" id="hdnIssNo" runat="server" value='<%# Container.DataItem("IssNo")%>' />
                                        <input type="hidden" id="hdnIssQty" runat="server" value='<%# Container.DataItem("IssQty")%>' />
                                        <input type="hidden" id="hdnQty" runat="server" value='<%# Container.DataItem("Qty")%>' />
                                        <input type="hidden" id="hdnSRate" runat="server" value='<%# Container.DataItem("SDN_AMOUNT")%>' />
                                        <input type="hidden" id="hdnDocType" runat="server" value='<%# Container.DataItem("DocType")%>' />
                                        <input type="hidden" id="hdnDocNo" runat="server" value='<%# Container.DataItem("DocNo")%>' />
                                        <input type="hidden" id="hdnSSlno" runat="server" value='<%# Container.DataItem("SSlno")%>' />
                                        <input type="hidden" id="hdnItcSlno" runat="server" value='<%# Container.DataItem("ItcSlno")%>' />
                                         <input type="hidden" id="hdnPrate" runat="server" value='<%# Container.DataItem("Prate")%>' />

                                         
                                        <input type="hidden" id="hdnBatch" runat="server" value='<%# Container.DataItem("Batch")%>' />
                                         <input type="hidden" id="hdnBatchRgd" runat="server" value='<%# Container.DataItem("MCC_BATCHRQD")%>' />
                                          <input type="hidden" id="hdnbatch_no" value="" runat="server" />

                                      
                                          <%# Container.DataItem("Slno")%>
                                    </td>
                                    <td style="text-align:left;width:15%;" class=''  title='<%# Container.DataItem("MedCatName")%>'>
                                        <%# Container.DataItem("MedCatName")%>
                                    </td>
                                    <td style="text-align:left;width:10%;" class=''  title='<%# Container.DataItem("MedAlias")%>'>
                                        <%# Container.DataItem("MedAlias")%>
                                    </td>
                                    <td style="text-align:left;width:15%;" class='' title='<%# HttpUtility.HtmlEncode(Container.DataItem("MedName"))%>'>
                                        <%# HttpUtility.HtmlEncode(Container.DataItem("MedName"))%>
                                    </td>
                                    <td style="text-align:left;width:10%;" class=''  title='<%# HttpUtility.HtmlEncode(Container.DataItem("Batch"))%>'>
                                    <asp:Label ID="lblBatchRqd" runat="server" Width="100%" Text='<%# IIf(Container.DataItem("MCC_BATCHRQD") = "Y", HttpUtility.HtmlEncode(Container.DataItem("batch")), "")%>' />
                                    </td>
                                    <td style="text-align:left;width:10%;" class='' title='<%# Container.DataItem("IssNo")%>'>
                                        <%# Container.DataItem("IssNo")%>
                                    </td>
                                    <td style="text-align:right;width:10%;" class='' title='<%# If(IsDBNull(Container.DataItem("IssQty")), "", FormatNumber(CDbl(Container.DataItem("IssQty")), 0, , , TriState.False))%>'>
                                     <%# If(IsDBNull(Container.DataItem("IssQty")), "", FormatNumber(CDbl(Container.DataItem("IssQty")), 0, , , TriState.False))%>
                                    </td>
                                    <td style="text-align:right;width:10%;" class=''  title='<%# Container.DataItem("SDN_AMOUNT")%>'>
                                         <asp:Label ID="SRate" runat="server" Style="width: 93%; text-align: right;" Text='<%# If(IsDBNull(Container.DataItem("SDN_AMOUNT")), "", FormatNumber(CDbl(Container.DataItem("SDN_AMOUNT")), InveDecimal, , , TriState.False))%>' />
                                    </td>
                                    <td style="text-align:right;width:10%;" class=''  title='<%# Container.DataItem("Qty")%>'>
                                        <%# Container.DataItem("Qty")%>
                                    </td>
                                    <td class='' style="text-align:right;width:3%;">
                                        <asp:ImageButton ID="DietListingimgEdit" CommandName="EditRow" CssClass="NewButton btnHide"
                                            ToolTip="Edit Item" ImageUrl="../Img/Edit.png" runat="server" Style="padding: 0px;margin-top: 1px;margin-bottom:  1px;"
                                            CommandArgument='<%# Container.DataItem("ItemSlno")%>' />
                                    </td>
                                    <td class=''style="text-align:left;width:3%;">
                                        <asp:ImageButton ID="DietListingimgDelete" CommandName="DeleteRow" CssClass="NewButton btnHide" Style="padding: 2px;margin-top: 1px;margin-bottom:  1px;
                                            cursor: pointer;" title="Clear"
                                            ToolTip="Delete Row" ImageUrl="../Img/Clear.png" runat="server"
                                              CommandArgument='<%# Container.DataItem("ItemSlno")%>' />
                                    </td>
                                </tr>
                            </ItemTemplate>
                        <FooterTemplate>
                                <tr class="btnHide">
                                    <td style="text-align:left;width:2%;">
                                        <input type="hidden" id="hidFootItemSlno" runat="server" value="" />
                                        <input type="hidden" id="hidFooterDbSerialNo" runat="server" value="NIL" />
                                        <input type="hidden" id="hidFooterItemCancel" runat="server" value="I" />
                                        <input type="hidden" id="HidFooterItemOrder" runat="server" value="" />
                                        <input type="hidden" id="hdnFooterDocType" runat="server" value="" />
                                        <input type="hidden" id="hdnFooterDocNo" runat="server" value="" />
                                        <input type="hidden" id="hdnFooterSSlno" runat="server" value="" />
                                        <input type="hidden" id="hdnFooterItcSlno" runat="server" value="" />
                                        <input type="hidden" id="hdnFooterBatch" runat="server" value="" />
                                    </td>
                                    <td style="text-align:left;width:15%;">
                                       <input type="text" id="txt_MedCat" runat="server" autocomplete="off"  
                                            class="Mandatory clsDictList jumpFocusToNext" style="width: 90%;" />
                                      

                                        <input type="hidden" id="hdnFooterMedCatCode" runat="server" value="" />
                                    </td>
                                    <td style="text-align:left;width:10%;">
                                        <input type="text" id="txt_MedAlias" runat="server" autocomplete="off" class="clsDictList jumpFocusToNext"
                                            style="width: 90%;" tabindex="8" readonly="readonly" />
                                    </td>
                                    <td style="text-align:left;width:15%;" >
                                        <input type="text" id="txt_MedList" runat="server"  autocomplete="off" class="Mandatory clsDictList jumpFocusToNext"
                                            style="width: 90%;" tabindex="7" />
                                        <input type="hidden" id="hdnFooterMedCode" runat="server" value="" />
                                           <input type="hidden" id="hdnbatchMandatory" value="" runat="server" />
                                    </td>
                                    <td style="text-align:left;width:10%;">
                                        <input type="text" id="txt_Batch" value="" runat="server" style="width: 90%; 
                                            background-color: white; " class="jumpFocusToNext" readonly="readonly" tabindex="0" autocomplete="off" />
                                    </td>
                                    <td style="text-align:left;width:10%;">
                                        <input type="text" id="txt_IssNo" value="0" runat="server" style="width: 90%; 
                                            background-color: white;" readonly="readonly" />
                                    </td>
                                    <td style="text-align:right;width:10%;">
                                        <input type="text" id="txt_IssQty" value="0" runat="server" style="width: 90%; text-align:right;
                                            background-color: white;" readonly="readonly" />
                                    </td>
                                    <td style="text-align:right;width:10%;">
                                        <input type="text" id="txt_SRate" value="0" runat="server" style="width: 90%; text-align: right;
                                            background-color: white;" readonly="readonly" />
                                        <input type="hidden" id="hdnFooterPRate" runat="server" value="" />
                                    </td>
                                    <td style="text-align:right;width:10%;">
                                        <input type="text" id="txt_Qty" runat="server"  autocomplete="off" class="Mandatory jumpFocusToNext" style="width: 90%; text-align: right;" tabindex="8" maxlength="5" onkeypress="return NumOnly(event)" />
                                    </td>
                                    <td style="text-align:right;width:3%;">
                                        <asp:ImageButton ID="StoreReqImagebtnAdd" CommandName="AddRow" CssClass="NewButton"
                                            ToolTip="Add Item" ImageUrl="../Img/OK.png" TabIndex="9" runat="server" 
                                            Style="padding: 2px;margin-top: 1px;margin-bottom:  1px;"/>
                                    </td>
                                    <td style="text-align:left;width:3%;">
                                        <asp:ImageButton ID="StoreReqImagebtnClear" CommandName="ClearTxt" CssClass="NewButton"
                                            ToolTip="Clear" ImageUrl="../Img/Clear.png" TabIndex="10" runat="server" Style="padding: 2px;margin-top: 1px;margin-bottom:  1px;" />
                                    </td>
                                </tr>
                                </tbody>
                                </table>
                            </FooterTemplate>
                    </asp:Repeater>
                    </div>
                    <div id="div_PreviousReqListing" style="display: none;padding:2px;" >
                        <asp:Repeater ID="RptrStoreReqHistory" runat="server">
                        <HeaderTemplate>
                        <table  id="StoreReturnHistoryListing" style="width: 100%">
                               <thead>
                               <tr  style="background-color:#c8e0f8;Color:Black;">
                                     <th style="text-align:left;width:1%"></th>
                                     <th style="text-align:left;width:20%">Drug Name</th>
                                     <th style="text-align:left;width:10%">Alias</th>
                                     <th style="text-align:left;width:10%">Batch</th>
                                     <th style="text-align:right;width:10%">Issued Doc#</th>
                                     <th style="text-align:right;width:5%">Issued Qty.</th>
                                      <th style="text-align: right; width: 10%">Ret. Date</th>                                
                                     <th style="text-align:left;width:25%">Store</th>
                                      <th style="text-align: right; width: 2%">
                                      </th>
                                 </tr>
                                 </thead>
                               
                        </HeaderTemplate>
                        <ItemTemplate>
                             
                                <tr>
                                    <td class='' style="text-align:left;width:2%;">
                                        <%# Container.DataItem("RowSlno")%>
                                    </td>
                                    <td class='' style=" display: none;width:10%;">
                                        <%# Container.DataItem("StoreReqSlno")%>
                                    </td>
                                    <td class='' style="text-align:left;width:10%;">
                                        <%# Container.DataItem("SrNo")%>
                                    </td>
                                    <td class='' style="text-align:left;width:10%;">
                                        <%# If(IsDBNull(Container.DataItem("ReqDate")), "", New GenFunction().GetDateString(CDate(Container.DataItem("ReqDate")), "dd/MM/yyyy"))%>
                                    </td>
                                    <td class='' style="text-align:left;width:20%;">
                                        <%# If(IsDBNull(Container.DataItem("ReqUser")), "", StrConv(CStr(Container.DataItem("ReqUser")), VbStrConv.ProperCase, 0))%>
                                    </td>
                                    <td class='' style=" display: none;width:10%;">
                                        <%# If(IsDBNull(Container.DataItem("OUTLETNAME")), "", StrConv(CStr(Container.DataItem("OUTLETNAME")), VbStrConv.ProperCase, 0))%>
                                    </td>
                                    <td class='' style="text-align:left;width:20%;">
                                        <%# If(IsDBNull(Container.DataItem("StoreDesc")), "", StrConv(CStr(Container.DataItem("StoreDesc")), VbStrConv.ProperCase, 0))%>
                                    </td>
                                    <td class='' style="text-align:left;color:Red;">
                                        <%# IIf(Container.DataItem("SMC_CANCEL") = "Y", "<span class='' title='Cancelled' ><b>Cancelled</b></span>", "")%>
                                    </td>
                                    <td class='' style="width: 1px">
                                        <asp:ImageButton ID="ListingimgEdit" CommandName="EditRow" CssClass="NewButton"
                                            ToolTip="View Request" ImageUrl="../img/search.png" runat="server"
                                                Style="padding: 1px;margin-top:1px;" CommandArgument='<%# Container.DataItem("StoreReqSlno")%>' />

                                    </td>
                                </tr>
                        </ItemTemplate>
                        <FooterTemplate>
                                    </tbody>
                                </table>
                            </FooterTemplate>
                    </asp:Repeater>
                    </div>
                </div>

                <div class="Clear">
                </div>
              
            <div id="divDisplay" runat="server" style="display: none;">
          </div>
            <div class="Subhead" style="padding-left: 15px;">
                Remarks : </div>
            <div class="Clear">
            </div>
            <asp:TextBox ID="txtreason" runat="server" MaxLength="100"
                                    CssClass="Mandatory" Style="width: 85%;" onkeypress="return ValidAlphabet(event);" />
             <div class="subhead" style="padding-left: 15px;">Comments</div>           
       
                    <textarea id="txtRemarks" runat="server" maxlength="990" style="width: 50%; margin-left: 10px;"></textarea>
                    <table style="float:right;width:35%;">
                   <tr>                   
                   <td>
                          <input type="button" id="viewList" runat="server" class="NewButton" value="View Previous" style="height: 30px; width: 100px;" onclick="ChagePageView()"/> 
                   </td>
                   <td>
                      <asp:Button ID="btnPrint" runat="server" AccessKey="P"  Text="Print [Alt+P]"
                    class="NewButton" Style="
                        height: 30px; width: 100px; display: none;"></asp:Button>
                   </td>
                   <td>
                    <input type="button" id="BackButton" name="BackButton" runat="server" class="NewButton"
                          accesskey="N" value="New [Alt+N]" style=" height: 30px; width: 100px; display: none;" />
                   </td>
                   <td>
                     <button id="SaveButton" runat="server" accesskey="S" class="NewButton" style=" height: 30px; width: 100px;" type="submit">
                              Save [Alt+S] </button>
                            
                   </td>
                   <td>
                     <input type="button" id="btnCancel" runat="server" accesskey="C" class="NewButton" value="Clear [Alt+C]" style="height: 30px; width: 100px;" />
                   </td>
                   <td>
                     <input type="button" id="CancelButton" name="CancelButton" runat="server"
                                class="NewButton" value="Delete [Alt+L]" style=" height: 30px; width: 100px; display: none;" accesskey="L" />
                   </td>
                   <td>
                     <asp:Button ID="MsgButton" runat="server"  Text=""
                    class="NewButton" Style="height: 30px; width: 100px;  display: none"></asp:Button>
                     
                   </td>
                   </tr>
                   </table>
            <input type="hidden" id="hdnPrint" runat="server" />
                    <input type="hidden" id="hdnCentralStoreClinic" runat="server"/>
                        </div>
                </div>

        </ContentTemplate>
        <Triggers>
            <asp:AsyncPostBackTrigger ControlID="btnSearch" EventName="ServerClick" />
            <asp:AsyncPostBackTrigger ControlID="SaveButton" EventName="ServerClick" />
        </Triggers>
    </asp:UpdatePanel>
         
    </form>
</body>
</html>
