Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>The hospital's settings row.</summary>
    Public Class HospitalDto
        ''' <summary>
        ''' Each Boolean is True only when its settings column holds Y. The two Integers hold
        ''' HS_DECIMAL and HS_INVDECIMAL as GetHospitalSettings reads them.
        ''' </summary>
        Public Property CentralHospital As Boolean
        Public Property CentralStore As Boolean
        Public Property HospitalDecimal As Integer
        Public Property HospitalInventoryDecimal As Integer
    End Class

    ''' <summary>Settings of one outlet.</summary>
    Public Class OutletSettingsDto
        Public Property OutletStockable As Boolean
    End Class

End Namespace
