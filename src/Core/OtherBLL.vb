Namespace Cylaza.Mediware.CAS.Core

    Public Class StoreRequisitionBLL
        ''' <summary>Number of the outlet's pending store requisition, "" when none.</summary>
        Public Function PendingStoreReqestMaster(ByVal sOutletCode As String) As String
            Return If(Scalar("SELECT SR_NO FROM STORE_REQUISITION WHERE OUC_CODE = @p0 AND SR_STATUS = 'P' ORDER BY SR_NO LIMIT 1", sOutletCode), "").ToString()
        End Function
    End Class

    Public Class SettingsBLL
        ''' <summary>The financial year that holds the date, "" when none does.</summary>
        Public Function GetFinancialYear(ByVal dDate As Date) As String
            Return If(Scalar("SELECT FY_CODE FROM FIN_YEAR WHERE @p0 BETWEEN FY_FROM AND FY_TO", dDate.Date), "").ToString()
        End Function
    End Class

    Public Class PharmacyStoreBLL
        ''' <summary>0 when the monthly stock process of that outlet (type O) or pharmacy for the date's month is done, else 1.</summary>
        Public Function CheckMonthlyProcessExists(ByVal sCode As String, ByVal dDate As Date, ByVal sType As String) As Integer
            Return If(CLng(Scalar("SELECT COUNT(*) FROM MONTHLY_PROCESS WHERE MP_CODE = @p0 AND MP_TYPE = @p1 AND MP_YEAR = @p2 AND MP_MONTH = @p3",
                                  sCode, sType, dDate.Year, dDate.Month)) > 0, 0, 1)
        End Function
    End Class

End Namespace
