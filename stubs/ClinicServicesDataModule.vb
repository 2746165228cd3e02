' Stand-in for the clinic services data module (TALMEBEX.ClinicServicesDataModule.Interface), which
' is not in this repository: its service interface, the household entities it holds, and a small
' in-memory data module that serves the household it is given.
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom

Namespace TALMEBEX.ClinicServicesDataModule.Interface.Services

    Public Interface IClinicServicesDataModuleService
        Property CurrentIncomeFamily As cIncomeFamily
        ReadOnly Property BenefitFamily As cBenefitFamily
        ReadOnly Property FIFoodItems As ClientList(Of cFIFoodItem)
        Function GetEBTCardByCardNr(ByVal cardNr As Long) As cEBTCardDataSetEntity
    End Interface

    ''' <summary>
    ''' In-memory data module: holds the benefit family, its issued food items and the current
    ''' income family.
    ''' </summary>
    Public Class ClinicServicesDataModuleService
        Implements IClinicServicesDataModuleService

        Public Property CurrentIncomeFamily As cIncomeFamily Implements IClinicServicesDataModuleService.CurrentIncomeFamily
        Public Property BenefitFamily As cBenefitFamily Implements IClinicServicesDataModuleService.BenefitFamily
        Public Property FIFoodItems As New ClientList(Of cFIFoodItem) Implements IClinicServicesDataModuleService.FIFoodItems

        ''' <summary>
        ''' The benefit family's cards with that card number.
        ''' </summary>
        Public Function GetEBTCardByCardNr(ByVal cardNr As Long) As cEBTCardDataSetEntity Implements IClinicServicesDataModuleService.GetEBTCardByCardNr
            Dim cards As New cEBTCardDataSetEntity
            cards.cEBTCardList.AddRange(BenefitFamily.cEBTCardList.Where(Function(card) card.CardNr = cardNr))
            Return cards
        End Function
    End Class

End Namespace

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom

    Public Class FIFoodQty
        Public Property CategoryNr As Byte
        Public Property SubCategoryNr As Short
        Public Property ContainerID As Guid
        Public Property ItemQuantityDecimal As Decimal
        Public Property DecimalIssuanceCd As String
    End Class

End Namespace

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

    Public Class cBenefitFamily
        Public Property cIncomeFamilyList As New ClientList(Of cIncomeFamily)
        Public Property cParticipantList As New ClientList(Of cParticipant)
        Public Property cEBTCardList As New ClientList(Of cEBTCard)

        ''' <summary>
        ''' The participants whose certification covers today.
        ''' </summary>
        Public ReadOnly Property CurrentParticipants As ClientList(Of cParticipant)
            Get
                Dim participants As New ClientList(Of cParticipant)
                participants.AddRange(cParticipantList.Where(Function(part) part.CurrentCertification IsNot Nothing))
                Return participants
            End Get
        End Property

        ''' <summary>
        ''' The current participants that belong to an economic unit.
        ''' </summary>
        Public ReadOnly Property CurrentParticipantsWithinEconmicUnit As ClientList(Of cParticipant)
            Get
                Dim participants As New ClientList(Of cParticipant)
                participants.AddRange(CurrentParticipants.Where(Function(part) part.CurrentParticipantIncFamily IsNot Nothing))
                Return participants
            End Get
        End Property
    End Class

    Public Class cIncomeFamily
        Public Property ID As Guid
        Public Property CardNr As Long?
        Public Property TransferAvailDtTm As DateTimeOffset?
        Public Property cEBTCardList As New ClientList(Of cEBTCard)

        ''' <summary>
        ''' The newest transaction of each card.
        ''' </summary>
        Public ReadOnly Property MostRecentTransactionList As ClientList(Of cEBTTransaction)
            Get
                Dim transactions As New ClientList(Of cEBTTransaction)
                transactions.AddRange(From card In cEBTCardList Where card.cEBTTransactionList.Count > 0
                                      Select card.cEBTTransactionList.OrderByDescending(Function(t) t.TransactionDt).First())
                Return transactions
            End Get
        End Property

        Public ReadOnly Property MostRecentActiveCard As cEBTCard
            Get
                Return MostRecentCard(False)
            End Get
        End Property

        Public ReadOnly Property MostRecentHotCard As cEBTCard
            Get
                Return MostRecentCard(True)
            End Get
        End Property

        ''' <summary>
        ''' A card is hot when its newest transaction is "HOTC", active otherwise; of those, the
        ''' card whose newest transaction is latest.
        ''' </summary>
        Private Function MostRecentCard(ByVal hot As Boolean) As cEBTCard
            Dim latest = MostRecentTransactionList.Where(Function(t) t.EBTTransactionTypeCd.IsEqual("HOTC") = hot).OrderByDescending(Function(t) t.TransactionDt).FirstOrDefault()
            If latest Is Nothing Then Return Nothing
            Return cEBTCardList.Find(Function(card) card.ID = latest.EBTC_ID)
        End Function
    End Class

    Public Class cParticipantIncFamily
        Public Property IncF_ID As Guid
    End Class

    Public Class cParticipantType
        Public Property ParticipantTypeCD As String
    End Class

    Public Class cCertification
        Public Property CertificationStartDt As Date
        Public Property CertificationEndDt As Date
    End Class

    Public Class cParticipant
        Public Property ID As Guid
        Public Property FirstName As String
        Public Property LastName As String
        Public Property BirthDt As Date
        Public Property FIIssuanceCd As String
        Public Property CurrentParticipantType As cParticipantType
        Public Property CurrentParticipantIncFamily As cParticipantIncFamily
        Public Property cCertificationList As New ClientList(Of cCertification)
        Public Property cParticipantRXList As New ClientList(Of cParticipantRX)
        Public Property cParticipantEBTIssuanceList As New ClientList(Of cParticipantEBTIssuance)
        Public Property cReturnedFormulaList As New ClientList(Of cReturnedFormula)

        ''' <summary>
        ''' The participant's ID, under the name the issuances use.
        ''' </summary>
        Public Property Part_ID As Guid
            Get
                Return ID
            End Get
            Set(ByVal value As Guid)
                ID = value
            End Set
        End Property

        Public ReadOnly Property BirthDtDate As Date
            Get
                Return BirthDt.Date
            End Get
        End Property

        Public ReadOnly Property AgeInMonths As Integer
            Get
                Return CalculateAgeInMonths(BirthDtDate, Date.Today)
            End Get
        End Property

        Public ReadOnly Property CurrentCertification As cCertification
            Get
                Return CertificationAsOf(Date.Today)
            End Get
        End Property

        ''' <summary>
        ''' Whole months from birth to asOf: a month counts once its day of the month is reached.
        ''' </summary>
        Public Function CalculateAgeInMonths(ByVal birthDt As Date, ByVal asOf As Date) As Integer
            Dim months As Integer = (asOf.Year - birthDt.Year) * 12 + asOf.Month - birthDt.Month
            If asOf.Day < birthDt.Day Then months -= 1
            Return months
        End Function

        ''' <summary>
        ''' The certification whose start and end dates enclose asOf.
        ''' </summary>
        Public Function CertificationAsOf(ByVal asOf As Date) As cCertification
            Return cCertificationList.Find(Function(c) c.CertificationStartDt.Date <= asOf AndAlso c.CertificationEndDt.Date >= asOf)
        End Function

        ''' <summary>
        ''' The breastfeeding level of the newest prescription (duplicates left out) that overlaps
        ''' the period; empty when there is none.
        ''' </summary>
        Public Function GetBFLevel(ByVal fromDt As Date, ByVal toDt As Date) As String
            Dim rx = (From item In cParticipantRXList
                      Where Not item.DuplicateIn AndAlso item.EffectiveBegDt.Date <= toDt AndAlso
                            (Not item.EffectiveEndDt.HasValue OrElse item.EffectiveEndDt.Value.Date >= fromDt)
                      Order By item.EffectiveBegDt Descending).FirstOrDefault()
            Return If(rx Is Nothing, String.Empty, rx.BFLevelCd)
        End Function

        Public Function FullNameFirstNameFirst() As String
            Return (FirstName & " " & LastName).Trim()
        End Function
    End Class

    Public Class cParticipantRX
        Public Property ID As Guid
        Public Property PPro_ID As Guid
        Public Property DuplicateIn As Boolean
        Public Property VerifiedIn As Boolean
        Public Property BFLevelCd As String
        Public Property EffectiveBegDt As DateTimeOffset
        Public Property EffectiveEndDt As DateTimeOffset?
        Public Property cParticipantRXFoodList As New ClientList(Of cParticipantRXFood)
        Public Property HasContractFormula As Boolean

        ''' <summary>
        ''' The package verifies when the profile found for it is the prescription's own;
        ''' otherwise an alert is added.
        ''' </summary>
        Public Function VerifyFoodPackage(ByVal part As cParticipant, ByVal alerts As ClientList(Of Alert), ByVal profile As FoodRuleController.Interface.BusinessEntities.cPProfileReadOnly, ByVal fromDt As Date, ByVal toDt As Date) As Boolean
            If profile IsNot Nothing AndAlso profile.ID = PPro_ID Then Return True
            alerts.Add(New Alert)
            Return False
        End Function

        ''' <summary>
        ''' The package is all formula when it has foods and every one is formula.
        ''' </summary>
        Public Function PkgIsAllFormula() As Boolean
            Return cParticipantRXFoodList.Count > 0 AndAlso cParticipantRXFoodList.All(Function(food) food.FormulaIn)
        End Function

        ''' <summary>
        ''' Sets HasContractFormula when any food of the package is a contract formula.
        ''' </summary>
        Public Sub DetermineContractFormulaEBT()
            HasContractFormula = cParticipantRXFoodList.Any(Function(food) food.ContractFormulaIn)
        End Sub
    End Class

    Public Class cParticipantRXFood
        Public Property FormulaIn As Boolean
        Public Property ContractFormulaIn As Boolean
    End Class

    Public Class cParticipantEBTIssuance
        Public Property ID As Guid
        Public Property Part_ID As Guid?
        Public Property PRx_ID As Guid
        Public Property DerivedProfileID As Guid
        Public Property ebtIssuanceId As Guid
        Public Property ProrationCd As String
        Public Property FirstUseDt As DateTimeOffset?
        Public Property LastUseDt As DateTimeOffset?
        Public Property CreateDt As DateTimeOffset?
        Public Property isNew As Boolean
        Public Property ReissuedIn As Boolean
        Public Property CheckReturnedIn As Boolean
        Public Property CheckReturnedAgencyID As Guid?
        Public Property CheckReturnedReasonCd As String
        Public Property FoodItems As New ClientList(Of FIFoodQty)

        Public ReadOnly Property FirstUseDtDate As Date?
            Get
                Return FirstUseDt?.Date
            End Get
        End Property

        Public ReadOnly Property EffectiveStartDate As DateTimeOffset
            Get
                Return FirstUseDt.GetValueOrDefault()
            End Get
        End Property

        Public ReadOnly Property EffectiveEndDate As DateTimeOffset
            Get
                Return LastUseDt.GetValueOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' A shallow copy of the issuance.
        ''' </summary>
        Public Function CloneMe() As cParticipantEBTIssuance
            Return DirectCast(MemberwiseClone(), cParticipantEBTIssuance)
        End Function
    End Class

    Public Class cReturnedFormula
        Public Property ParentEBTIssuanceID As Guid
        Public Property RPartId As Guid
        Public Property ReturnedFormulaQty As Decimal
        Public Property EffectiveStartDate As DateTimeOffset
        Public Property EffectiveEndDate As DateTimeOffset
    End Class

    Public Class cFIFoodItem
        Public Property CategoryNr As Byte
        Public Property SubcategoryNr As Short
        Public Property ContainerID As Guid
    End Class

    Public Class cEBTCardDataSetEntity
        Public Property cEBTCardList As New ClientList(Of cEBTCard)
    End Class

    Public Class cEBTCard
        Public Property ID As Guid
        Public Property CardNr As Long
        Public Property cEBTTransactionList As New ClientList(Of cEBTTransaction)
        Public Property cEBTIssuanceList As New ClientList(Of cEBTIssuance)
        Public Property cEBTAdjustmentTransactionList As New ClientList(Of cEBTAdjustmentTransaction)
        Public Property cARFD4List As New ClientList(Of cARFD4)
    End Class

    Public Class cEBTTransaction
        Public Property EBTC_ID As Guid
        Public Property EBTTransactionTypeCd As String
        Public Property TransactionDt As DateTimeOffset
    End Class

    Public Class cEBTIssuance
        Public Property IssueDt As DateTimeOffset
        Public Property EBTIssueTypeCd As String
        Public Property cEBTIssuedFoodList As New ClientList(Of cEBTIssuedFood)
    End Class

    Public Class cEBTIssuedFood
        Public Property PCon_ID As Guid?
        Public Property Quantity As Decimal
        Public Property FirstUseDt As DateTimeOffset
        Public Property LastUseDt As DateTimeOffset

        Public ReadOnly Property FirstUseDtDate As Date
            Get
                Return FirstUseDt.Date
            End Get
        End Property

        Public ReadOnly Property LastUseDtDate As Date
            Get
                Return LastUseDt.Date
            End Get
        End Property
    End Class

    Public Class cEBTAdjustmentTransaction
        Public Property ID As Guid
        Public Property EBTC_ID As Guid
        Public Property TransactionDt As DateTimeOffset?
        Public Property TransTypeCd As String
        Public Property InsertStfpID As Guid
        Public Property cEBTAdjustmentFoodList As New ClientList(Of cEBTAdjustmentFood)
    End Class

    Public Class cEBTAdjustmentFood
        Public Property ID As Guid
        Public Property EBTA_ID As Guid
        Public Property InsertStfpID As Guid
        Public Property PCon_ID As Guid?
        Public Property Quantity As Decimal?
    End Class

    Public Class cARFD4
        Public Property LocalTxnDtTime As DateTimeOffset
        Public Property cARFE2List As New ClientList(Of cARFE2)

        Public ReadOnly Property LocalTxnDtTimeDate As Date
            Get
                Return LocalTxnDtTime.Date
            End Get
        End Property
    End Class

    Public Class cARFE2
        Public Property CategoryNr As Short
    End Class

End Namespace
