Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>A store return: the master fields, its items, and the search criteria of the return list.</summary>
    Public Class StoreNewReturnDto
        Public Property outletCode As String
        Public Property StoreRetFromDate As Date
        Public Property StoreRetToDate As Date
        ''' <summary>
        ''' Holds the database key SM_SLNO after a save and for item lookups and updates.
        ''' GetStoreReturnList instead matches it against the return number SM_NO as a search
        ''' criterion.
        ''' </summary>
        Public Property StoreRetSlno As String
        Public Property StoreCode As String
        Public Property StoreRetBy As String
        Public Property PharmCode As String
        ''' <summary>
        ''' Receives the six-digit return number that InsertReturnRequest assigns.
        ''' </summary>
        Public Property SrCode As String
        Public Property UserCode As String
        Public Property OutStockable As String
        Public Property ReceivedBy As String
        Public Property sEntryRemarks As String
        ''' <summary>
        ''' Starts as an empty list, so an object built without items can still be iterated. The
        ''' list order sets SRI_ORDER when the return is first inserted.
        ''' </summary>
        Public Property RetStoreItem As New List(Of StoreNewReturnItem)
        Public Property StoreRetAmount As Double
        Public Property StoreRetFinYear As String
        Public Property SrRetCanReason As String
    End Class

    ''' <summary>One returned item: what was issued (issue, document, batch keys) and what goes back.</summary>
    Public Class StoreNewReturnItem
        Public Property Item_Code As String
        Public Property IssNo As String
        Public Property IssQty As Decimal
        Public Property Smc_Qty As Decimal
        Public Property Itc_PRate As Decimal
        Public Property SmcDoc_Type As String
        Public Property SmcDoc_No As String
        Public Property Itc_SlNo As String
        Public Property Iss_SlNo As String
        ''' <summary>
        ''' "NIL" marks an item not yet stored, which UpdateReturnRequest inserts. For stored items,
        ''' SmcItem_Order is what locates the row to update.
        ''' </summary>
        Public Property DbSerialNo As String
        Public Property SmcItem_Order As String
        Public Property Smc_Cancel As String
    End Class

End Namespace
