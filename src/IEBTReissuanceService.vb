Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace Global.TALMEBEX.EBTReissuanceService.Interface.Services

    ''' <summary>
    ''' The EBT reissuance service as the Composite UI container hands it out.
    ''' </summary>
    Public Interface IEBTReissuanceService
        ''' <summary>
        ''' Initialize and the CSDataService setter take the same service type, and this interface
        ''' sets no order between them.
        ''' </summary>
        Sub Initialize(ByVal service As IClinicServicesDataModuleService)
        ''' <summary>
        ''' These five members are read-only here, so callers of the interface cannot replace them.
        ''' </summary>
        ReadOnly Property CurrentBenefitFamily() As cBenefitFamily
        ReadOnly Property AllFoodItems() As ClientList(Of cFIFoodItem)
        ReadOnly Property EBTDeliveryMode() As String
        ReadOnly Property CurrentStfpID() As Guid
        ReadOnly Property IsOnline() As Boolean
        Property CSDataService() As IClinicServicesDataModuleService
        ''' <summary>
        ''' Callers can set both dates, as they can CSDataService.
        ''' </summary>
        Property AdjustmentDate() As Date
        Property IssuanceDate() As Date
    End Interface

End Namespace
