' Keeps the working state for reissuing EBT benefits to one benefit family and gives read access
' to the data that work needs. Food-rule, system-parameter, food-benefit and login services are
' injected through write-only setters, and the clinic data service comes from Initialize or
' CSDataService. Initialize must run before members that read _service or the selected family,
' because those members dereference them without checks. The selected income family is mirrored
' into the clinic service's CurrentIncomeFamily, so both sides see the same economic unit. Food
' catalog lists and the issuance-cycle parameter are cached on first read, while most other
' parameters are re-read on every access.
Imports TALMEBEX.EBTReissuanceService.Interface.Services
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports EDIS.DataDefinitions
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports CSDM = TALMEBEX.ClinicServicesDataModule
Imports FC = TALMEBEX.FoodRuleController
Imports SysParm = TALMEBEX.SystemParameterController

''' <summary>
''' The card, parameter and catalog getters below are Friend, so only this assembly can reach them;
''' the IEBTReissuanceService members are the public surface.
''' </summary>
Public Class EBTReissuanceService
    Implements [Interface].Services.IEBTReissuanceService
    Implements IDisposable

    Private disposedValue As Boolean

#Region " Registered Services "

#End Region
#Region " Constructors "


#End Region
#Region " Initialization "

    ''' <summary>
    ''' The order of steps matters here. _service is assigned first because EconomicUnits reads
    ''' _service.BenefitFamily. If the service already has a current income family, that family is
    ''' adopted. Otherwise the first economic unit of the benefit family is chosen, and when there
    ''' are none the selection stays as it was. Each call replaces _benesToWrite with a new empty
    ''' list, so anything queued before a re-initialize is dropped.
    ''' </summary>
    Public Sub Initialize(ByVal service As CSDM.Interface.Services.IClinicServicesDataModuleService) Implements [Interface].Services.IEBTReissuanceService.Initialize
        _service = service
        ' set curent SF / EU
        If _service.CurrentIncomeFamily Is Nothing Then
            If Not (EconomicUnits Is Nothing) AndAlso EconomicUnits.Count > 0 Then
                ' Going through the property rather than the field also writes the choice back to
                ' _service.CurrentIncomeFamily.
                Me.SelectedIncomeFamily = EconomicUnits.Item(0)
                _selectedEconomicUnit = EconomicUnits.Item(0).ID
            End If
        Else
            _selectedIncomeFamily = _service.CurrentIncomeFamily
            _selectedEconomicUnit = _service.CurrentIncomeFamily.ID
        End If
        _benesToWrite = New TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of CSDM.Interface.BusinessEntities.cParticipantEBTIssuance)
    End Sub
#End Region

#Region "IDisposable Support"

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
#Region "Private Properties"

    ''' <summary>
    ''' CompositeUI calls this setter with the registered IFoodRuleService when the object is built
    ''' in a WorkItem; the catalog getters below fail until it has been set.
    ''' </summary>
    <ServiceDependency()> _
Public WriteOnly Property FoodRuleService() As FoodRuleController.Interface.Services.IFoodRuleService
        Set(ByVal value As FoodRuleController.Interface.Services.IFoodRuleService)
            _foodRulesService = value
        End Set
    End Property

    ''' <summary>
    ''' Injected the same way; every system-parameter getter in this class depends on it.
    ''' </summary>
    <ServiceDependency()> _
    Public WriteOnly Property SystemParmService() As SystemParameterController.Interface.Services.ISystemParameterService
        Set(ByVal value As SystemParameterController.Interface.Services.ISystemParameterService)
            _systemParmService = value
        End Set
    End Property

    <ServiceDependency()> _
Public WriteOnly Property FoodBenefitsService() As FoodBenefits.Interface.services.IFoodBenefitService
        Set(ByVal value As FoodBenefits.Interface.services.IFoodBenefitService)
            _fbService = value
        End Set
    End Property

    ''' <summary>
    ''' Injected the same way; CurrentStfpID reads from it on each access.
    ''' </summary>
    <ServiceDependency()> _
    Public WriteOnly Property LoginService() As LoginController.Interface.Services.ILoginService
        Set(ByVal value As LoginController.Interface.Services.ILoginService)
            _loginService = value
        End Set
    End Property

#End Region

#Region " Private Variables "
    Private _foodRulesService As FoodRuleController.Interface.Services.IFoodRuleService
    Private _systemParmService As SystemParameterController.Interface.Services.ISystemParameterService
    Private _fbService As FoodBenefits.Interface.services.IFoodBenefitService
    Private _loginService As LoginController.Interface.Services.ILoginService
    Private _thisAdjustmentDate As Date
    Private _thisIssuanceDate As Date
    Private _service As CSDM.Interface.Services.IClinicServicesDataModuleService
    ''' <summary>
    ''' Reassigned on every read of EconomicUnits, so it only holds the list from the last such
    ''' read.
    ''' </summary>
    Private _incFamiliesWithParts As ClientList(Of cIncomeFamily)
    Private _selectedIncomeFamily As cIncomeFamily
    ''' <summary>
    ''' Normally equals _selectedIncomeFamily.ID, but SelectedEconomicUnit can set it on its own, so
    ''' the two values can differ.
    ''' </summary>
    Private _selectedEconomicUnit As Guid
    Private _mostRecentIssueDate As DateTimeOffset = DateTimeOffset.MinValue
    Private _recalculatePending As Boolean = False
    Private _bundledCategoryNrs As New SortedList(Of Short, Short)
    Private _startBundledCtgNr As Short = 100
    Private _possibleReIssue As New Dictionary(Of Guid, List(Of Date))
    Private _enableReIssueReason As Boolean = True
    Private _returnedFood As New ClientList(Of CSDM.Interface.BusinessEntities.cReturnedFormula)
    Private _pendingTransferFDTU As New List(Of Date)
    Private _adjustmentTransaction As New CSDM.Interface.BusinessEntities.cEBTAdjustmentTransaction
    Private _newFoodUnitsListV4 As ClientList(Of [Interface].BusinessEntities.FoodUnitsV4)
    Private _oldFoodUnitsListV4 As ClientList(Of [Interface].BusinessEntities.FoodUnitsV4)
    Private _actualFoodUnitsList As ClientList(Of [Interface].BusinessEntities.ActualFoodUnits)
    Private _foodRulesUsed As ClientList(Of cFRProdReadOnly)
    Private _currentMonthNeverTransfer As Boolean

#End Region
#Region " Private/Public Properties "
    ''' <summary>
    ''' Lazily filled caches. Once loaded they are kept for the life of this instance, and the shown
    ''' code never clears them.
    ''' </summary>
    Private _allFoodCategories As ClientList(Of FC.Interface.BusinessEntities.cFoodCategoryReadOnly)
    Private _allProducts As TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of FC.Interface.BusinessEntities.cProductReadOnly)
    Private _allContainers As TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of FC.Interface.BusinessEntities.cProdContainerReadOnly)
    ''' <summary>
    ''' Caches the parameter object, not its text, so CharacterValue is read from the same object
    ''' each time.
    ''' </summary>
    Private _foodIssuanceCycle As SysParm.Interface.BusinessEntities.cSystemParameter
    ''' <summary>
    ''' Created by Initialize and handed out as the same instance by BenesToWrite; it is Nothing
    ''' before the first Initialize.
    ''' </summary>
    Private _benesToWrite As ClientList(Of CSDM.Interface.BusinessEntities.cParticipantEBTIssuance)
    ''' <summary>
    ''' Re-reads the parameter on each access and returns 0 when the parameter is missing or has no
    ''' decimal value. For example, DecimalValue 4.5 gives 4.5, and an empty DecimalValue gives 0.
    ''' </summary>
    Friend ReadOnly Property InfantExtraOuncesFormulaNoBF() As Decimal
        Get
            Dim extraOunces As Decimal = 0.0D
            Dim infantExtraOuncesFormula As SysParm.Interface.BusinessEntities.cSystemParameter = _
                _systemParmService.GetSystemParameter("Food.InfantExtraOuncesFormulaNoBF")
            If Not (infantExtraOuncesFormula Is Nothing) Then
                If infantExtraOuncesFormula.DecimalValue.HasValue Then
                    extraOunces = infantExtraOuncesFormula.DecimalValue.Value
                End If
            End If
            Return extraOunces

        End Get
    End Property
    ''' <summary>
    ''' Same lookup and zero fallback as InfantExtraOuncesFormulaNoBF, but for the partly breastfed
    ''' parameter.
    ''' </summary>
    Friend ReadOnly Property InfantExtraOuncesFormulaPartBF() As Decimal
        Get
            Dim extraOunces As Decimal = 0.0D
            Dim infantExtraOuncesFormula As SysParm.Interface.BusinessEntities.cSystemParameter = _
                _systemParmService.GetSystemParameter("Food.InfantExtraOuncesFormulaPartBF")
            If Not (infantExtraOuncesFormula Is Nothing) Then
                If infantExtraOuncesFormula.DecimalValue.HasValue Then
                    extraOunces = infantExtraOuncesFormula.DecimalValue.Value
                End If
            End If
            Return extraOunces
        End Get
    End Property
    ''' <summary>
    ''' Every read goes to _service.BenefitFamily, so it needs Initialize or CSDataService to have
    ''' supplied a service with a benefit family.
    ''' </summary>
    Friend ReadOnly Property EconomicUnits() As ClientList(Of CSDM.Interface.BusinessEntities.cIncomeFamily)
        Get
            _incFamiliesWithParts = CurrentBenefitFamily.cIncomeFamilyList
            Return _incFamiliesWithParts
        End Get
    End Property

    Public ReadOnly Property CurrentBenefitFamily() As CSDM.Interface.BusinessEntities.cBenefitFamily Implements [Interface].Services.IEBTReissuanceService.CurrentBenefitFamily
        Get
            Return _service.BenefitFamily
        End Get
    End Property
    Public ReadOnly Property AllFoodItems() As TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of CSDM.Interface.BusinessEntities.cFIFoodItem) Implements [Interface].Services.IEBTReissuanceService.AllFoodItems
        Get
            Return _service.FIFoodItems
        End Get
    End Property
    Friend ReadOnly Property AllFoodCategories() As ClientList(Of FC.Interface.BusinessEntities.cFoodCategoryReadOnly)
        Get
            If _allFoodCategories Is Nothing Then
                _allFoodCategories = _foodRulesService.GetFoodCategories(True, False)
            End If
            Return _allFoodCategories
        End Get
    End Property
    ''' <summary>
    ''' Unlike AllFoodCategories, this is not cached: each read calls GetFoodCategories again, and
    ''' with the opposite pair of flags.
    ''' </summary>
    Friend ReadOnly Property FoodCategories() As ClientList(Of FC.Interface.BusinessEntities.cFoodCategoryReadOnly)
        Get
            Return _foodRulesService.GetFoodCategories(False, True)
        End Get
    End Property
    Friend ReadOnly Property AllProducts() As ClientList(Of FC.Interface.BusinessEntities.cProductReadOnly)
        Get
            If _allProducts Is Nothing Then
                _allProducts = _foodRulesService.GetProducts(False, True)
            End If
            Return _allProducts
        End Get
    End Property
    Friend ReadOnly Property ProductContainers() As ClientList(Of cProdContainerReadOnly)
        Get
            If _allContainers Is Nothing Then
                _allContainers = _foodRulesService.GetContainers(False, False)
            End If
            Return _allContainers
        End Get
    End Property
    ''' <summary>
    ''' The setter pushes the value into the clinic service. It updates _selectedEconomicUnit only
    ''' for a non-null family, so setting Nothing leaves the previous unit ID in place.
    ''' </summary>
    Friend Property SelectedIncomeFamily() As cIncomeFamily
        Get
            Return _selectedIncomeFamily
        End Get
        Set(ByVal value As cIncomeFamily)
            _selectedIncomeFamily = value
            _service.CurrentIncomeFamily = value
            If Not (_selectedIncomeFamily Is Nothing) Then
                _selectedEconomicUnit = _selectedIncomeFamily.ID
            End If
        End Set
    End Property
    Friend ReadOnly Property EUCurrentActiveCard() As CSDM.Interface.BusinessEntities.cEBTCard
        Get

            Dim cardToConsider As CSDM.Interface.BusinessEntities.cEBTCard = Nothing
            If Not (_selectedIncomeFamily Is Nothing) Then
                ' This getter changes the family's card list. When no active card is known but a
                ' card number is, the cards with that number are loaded and those not yet in the
                ' list appended before MostRecentActiveCard is read again. If the loaded cards
                ' include no active one, the result is still Nothing.
                If _selectedIncomeFamily.MostRecentActiveCard Is Nothing Then
                    If _selectedIncomeFamily.CardNr.HasValue Then
                        Dim cardList As CSDM.Interface.BusinessEntities.cEBTCardDataSetEntity = _service.GetEBTCardByCardNr(_selectedIncomeFamily.CardNr.Value)
                        _selectedIncomeFamily.cEBTCardList.AddRange(cardList.cEBTCardList.Where(Function(card) Not _selectedIncomeFamily.cEBTCardList.Exists(Function(c) c.ID = card.ID)))
                    End If
                End If

                cardToConsider = _selectedIncomeFamily.MostRecentActiveCard
            End If

            Return cardToConsider
        End Get
    End Property
    Public ReadOnly Property EBTDeliveryMode() As String Implements [Interface].Services.IEBTReissuanceService.EBTDeliveryMode
        Get

            ' This default is returned when the parameter is missing, empty or only whitespace;
            ' any other stored text is returned as it is.
            Dim deliveryMode As String = "Smart Card"
            Dim EBTMode As SysParm.Interface.BusinessEntities.cSystemParameter = _
                _systemParmService.GetSystemParameter("EBT.EBTDeliveryMethod")

            If Not (EBTMode Is Nothing) AndAlso Not (String.IsNullOrWhiteSpace(EBTMode.CharacterValue)) Then
                deliveryMode = EBTMode.CharacterValue
            End If
            Return deliveryMode

        End Get
    End Property
    ''' <summary>
    ''' A missing parameter is not cached: the field stays Nothing and the lookup runs again on the
    ''' next read.
    ''' </summary>
    Friend ReadOnly Property FoodIssuanceCycle() As String

        Get

            If _foodIssuanceCycle Is Nothing Then
                _foodIssuanceCycle = _systemParmService.GetSystemParameter("FI.FoodIssuanceCycle")
            End If

            Return _foodIssuanceCycle.CharacterValue

        End Get
    End Property
    Friend ReadOnly Property EUCurrentHotCard() As CSDM.Interface.BusinessEntities.cEBTCard
        Get

            Dim cardToConsider As CSDM.Interface.BusinessEntities.cEBTCard = Nothing
            ' Unlike EUCurrentActiveCard, this getter does no loading and returns only what the
            ' family already holds, or Nothing when no family is selected.
            If Not (_selectedIncomeFamily Is Nothing) Then
                cardToConsider = _selectedIncomeFamily.MostRecentHotCard
            End If
            Return cardToConsider

        End Get
    End Property
    ''' <summary>
    ''' Pairs every card of the selected family with every recent transaction and keeps pairs where
    ''' the transaction belongs to that card, has type HOTC, and the card has at least one issuance.
    ''' The card from the latest such transaction wins. For example, card A hot-listed on the 3rd
    ''' and card B on the 10th, both with issuances, gives B; if B had no issuances, A is returned.
    ''' Nothing is returned when no pair qualifies. There is no null check, so a family must be
    ''' selected first.
    ''' </summary>
    Private ReadOnly Property HotCardToConsider() As CSDM.Interface.BusinessEntities.cEBTCard
        Get
            Dim hotCard = (From Item In _selectedIncomeFamily.cEBTCardList _
                  From cardTran In _selectedIncomeFamily.MostRecentTransactionList _
                                 Where cardTran.EBTC_ID = Item.ID AndAlso cardTran.EBTTransactionTypeCd.IsEqual("HOTC") _
                                 AndAlso Item.cEBTIssuanceList.Count > 0).OrderByDescending(Function(p) p.cardTran.TransactionDt).Select(Function(p) p.Item).FirstOrDefault
            Return hotCard

        End Get
    End Property

    ''' <summary>
    ''' Setting this changes only the stored ID; neither the selected family nor the clinic
    ''' service's current family follows it.
    ''' </summary>
    Friend Property SelectedEconomicUnit() As Guid
        Get
            Return _selectedEconomicUnit
        End Get
        Set(ByVal value As Guid)
            _selectedEconomicUnit = value
        End Set
    End Property

    Public ReadOnly Property CurrentStfpID() As Guid Implements [Interface].Services.IEBTReissuanceService.CurrentStfpID
        Get
            Return _loginService.GetStfpID
        End Get
    End Property

    ''' <summary>
    ''' Re-reads the delivery-method parameter on every call. Only the exact text "Online" counts,
    ''' so the "Smart Card" default and any other value give False.
    ''' </summary>
    Public ReadOnly Property IsOnline As Boolean Implements [Interface].Services.IEBTReissuanceService.IsOnline
        Get
            Return EBTDeliveryMode = "Online"
        End Get
    End Property

    ''' <summary>
    ''' Replacing the service here does not redo the family selection that Initialize performs, and
    ''' it leaves _benesToWrite unchanged.
    ''' </summary>
    Public Property CSDataService() As CSDM.Interface.Services.IClinicServicesDataModuleService Implements [Interface].Services.IEBTReissuanceService.CSDataService
        Get
            Return _service
        End Get
        Set(ByVal value As CSDM.Interface.Services.IClinicServicesDataModuleService)
            _service = value
        End Set
    End Property

#End Region

#Region "Reissue Dates"
    ''' <summary>
    ''' Plain storage with no validation. Until a caller sets it, the value is the Date default
    ''' (DateTime.MinValue), and the same holds for IssuanceDate.
    ''' </summary>
    Public Property AdjustmentDate() As Date Implements [Interface].Services.IEBTReissuanceService.AdjustmentDate
        Get
            Return _thisAdjustmentDate
        End Get
        Set(ByVal value As Date)
            _thisAdjustmentDate = value
        End Set
    End Property


    Public Property IssuanceDate() As Date Implements [Interface].Services.IEBTReissuanceService.IssuanceDate
        Get
            Return _thisIssuanceDate
        End Get
        Set(ByVal value As Date)
            _thisIssuanceDate = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Callers add to this shared list rather than to a copy, so its contents persist until
    ''' Initialize replaces it.
    ''' </summary>
    Friend ReadOnly Property BenesToWrite() As ClientList(Of CSDM.Interface.BusinessEntities.cParticipantEBTIssuance)
        Get
            Return _benesToWrite
        End Get
    End Property


End Class
