/* Browser script of the Store Return page: the functions that its markup and code-behind call. */

/* A footer field: Mono's client ids of the repeater footer end with the control's id. */
function field(id) {
    return $('[id$=' + id + ']');
}

/* Calls a page method of StoreReturn.aspx with JSON and hands its result to done. */
function pageMethod(name, args, done) {
    $.ajax({
        type: 'POST', url: 'StoreReturn.aspx/' + name, data: JSON.stringify(args),
        contentType: 'application/json; charset=utf-8', dataType: 'json',
        success: function (response) { done(response.d); },
        error: function () { ShowError('Error', 'Request failed: ' + name); }
    });
}

function ShowError(kind, text) {
    $('#divErrorMessage').text(text).css({
        position: 'fixed', top: 0, left: 0, right: 0, padding: '8px', 'z-index': 2000, 'font-weight': 'bold',
        color: 'white', background: kind === 'Info' ? '#2e7d32' : '#c62828'
    }).show();
}

/* Asks Yes/No; Yes posts back through the hidden MsgButton (the server reads hdnActionState). */
function UserMsgBox(text, title) {
    $('#MsgToUserText').text(text);
    $('#div_userMsg').dialog({
        title: title, modal: true,
        buttons: {
            Yes: function () { $(this).dialog('close'); $('#MsgButton').click(); },
            No: function () { $(this).dialog('close'); }
        }
    });
}

/* Once items are in, the chosen store stays: the other stores can't be chosen, and the store's name shows. */
function disableReqFromList() {
    var store = $('#hdnStoreCode').val(), locked = $('[id*=_hdnItemId]').length > 0;
    if (locked && store) $('#Sel_StoreList').val(store);
    $('#Sel_StoreList option').prop('disabled', function () { return locked && !this.selected; });
    if (store && $('#hdnPageState').val() !== 'E') $('#div_SelReqFrom').text($('#hdnRequsetFrom').val());
}

function Datepicker() {
    $('#txtFromDate, #txtToDate').datepicker({ dateFormat: 'dd/mm/yy', changeMonth: true, changeYear: true });
}

/* Switches between the entry and the list of previous returns. */
function ChagePageView() {
    var listing = $('#div_PreviousReqListing').is(':visible');
    $('#div_PreviousReqListing').toggle(!listing);
    $('#StoreListing').toggle(listing);
    $('#viewList').val(listing ? 'View Previous' : 'Back to Entry');
}

/* Shows the entry; a viewed return (page state E) offers New and Delete instead of Clear. */
function changeToPageLoadView() {
    var viewed = $('#hdnPageState').val() === 'E';
    $('#div_PreviousReqListing').hide();
    $('#StoreListing').show();
    $('#viewList').val('View Previous');
    $('#BackButton, #CancelButton').toggle(viewed);
    $('#btnCancel').toggle(!viewed);
}

function ItemFocus() {
    field('txt_MedList').focus();
}

/* The item box looks items up by name, alias or code; choosing one fills the item and asks for its issue. */
function pageLoadBaseJquery() {
    field('txt_MedList').autocomplete({
        minLength: 2,
        source: function (request, response) {
            pageMethod('getItemList', { searchText: request.term }, function (items) {
                response($.map(items, function (item) {
                    return { label: item.MedDesc + ' [' + item.MedAlias + '] ' + item.MedCatName, value: item.MedDesc, item: item };
                }));
            });
        },
        select: function (event, ui) {
            var item = ui.item.item;
            field('hdnFooterMedCode').val(item.MedCode);
            field('txt_MedAlias').val(item.MedAlias);
            field('txt_MedCat').val(item.MedCatName);
            field('hdnFooterMedCatCode').val(item.MedCatCode);
            field('hdnbatchMandatory').val(item.MCC_BATCHRQD);
            getItemIssueDetails(item.MedCode);
        }
    });
}

/* Asks the period (BindFillItem) and lists the item's issues to the outlet within it (BindItem). */
function getItemIssueDetails(itemCode) {
    pageMethod('BindFillItem', {}, function (form) {
        var box = $('#divIssueDialog');
        if (!box.length) box = $('<div id="divIssueDialog"></div>').appendTo('body');
        box.html(form + '<div id="divIssueList"></div>').data('itemCode', itemCode).dialog({
            title: 'Issues of the item', modal: true, width: 900,
            buttons: { Show: showItemIssues, Close: function () { box.dialog('close'); } }
        });
        showItemIssues();
    });
}

function showItemIssues() {
    var box = $('#divIssueDialog');
    pageMethod('BindItem', {
        itemCode: box.data('itemCode'), dType: box.find('input[name=MainRad]:checked').val(),
        dayVal: parseInt(box.find('#txtValue').val(), 10) || 0
    }, function (html) { $('#divIssueList').html(html); });
}

/* A click on an issue row: its issue, quantity, rates, batch and keys go into the footer. */
function getItemDetails(row) {
    var issue = $(row), cells = issue.children('td');
    var value = function (id) { return issue.find('#' + id).val(); };
    field('txt_IssNo').val($.trim(cells.eq(1).text()));
    field('txt_IssQty').val($.trim(cells.eq(6).text()));
    field('txt_SRate').val(value('hdnAmount'));
    field('hdnFooterPRate').val(issue.attr('data-prate'));
    field('txt_Batch').val(value('hdnbatch_no'));
    field('hdnFooterBatch').val(value('hdnbatch_no'));
    field('hdnFooterDocType').val(value('hdnDocType'));
    field('hdnFooterDocNo').val(value('hdnDocNo'));
    field('hdnFooterSSlno').val(value('hdnSlno'));
    field('hdnFooterItcSlno').val(value('hdnItcSlno'));
    $('#divIssueDialog').dialog('close');
    field('txt_Qty').focus();
}

function allowKey(e, pattern) {
    var key = e.which || e.keyCode;
    return key < 32 || pattern.test(String.fromCharCode(key));
}

function NumbersOnly(e) {
    return allowKey(e, /[0-9]/);
}

/* A quantity: digits and one decimal point. */
function NumOnly(e) {
    var target = e.target || e.srcElement;
    return allowKey(e, /[0-9]/) || (String.fromCharCode(e.which || e.keyCode) === '.' && target.value.indexOf('.') < 0);
}

function ValidAlphabet(e) {
    return allowKey(e, /[A-Za-z ]/);
}

/* Choosing a store keeps its code and name and shows its next return number. */
$(document).on('change', '#Sel_StoreList', function () {
    var store = this.value;
    $('#hdnStoreCode').val(store);
    $('#hdnRequsetFrom').val(store ? $(this).find('option:selected').text() : '');
    if (store) pageMethod('getSmNo', { storeCode: store }, function (number) {
        $('#div_lblDocId').text(number);
        $('#hdnReqDocId').val(number);
    });
});

/* Delete cancels with the reason in the Remarks box. */
$(document).on('input change', '#txtreason', function () {
    $('#hdnreason').val(this.value);
});

/* Print opens the report of the return in data-code; hdnPrint readies the page for a new return. */
$(document).on('click', '#btnPrint', function () {
    window.open('../stubs/PrintReturn.aspx?code=' + encodeURIComponent($(this).attr('data-code')));
    $('#hdnPrint').val('Print');
});

/* Search and Save post back by their onclick already: their submit would post the same click a second time. */
$(document).on('click', '#btnSearch, #SaveButton', function (e) {
    e.preventDefault();
});

/* After each load and async postback the footer is new: set it up again. */
function pageLoad() {
    pageLoadBaseJquery();
    disableReqFromList();
}
