Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace Global.TALMEBEX.EBTReissuanceService.Interface.BusinessEntities

    ''' <summary>
    ''' The units of one food container.
    ''' </summary>
    Public Class FoodUnits
        Public Property ContainerId As Guid
        Public Property UnitsPerContainer As Decimal
    End Class

    ''' <summary>
    ''' The units of one food container summed over the economic unit's issuances, with the
    ''' share of each participant in PartData.
    ''' </summary>
    Public Class FoodUnitsV4
        Inherits FoodUnits

        Public Property PartId As Guid?
        Public Property CategoryNr As Byte
        Public Property SubCategoryNr As Short
        Public Property ProrationCd As String
        Public Property FormulaTypeCd As String
        Public Property NutritionalEquivalent As Decimal
        Public Property foodRule As cFoodRuleForProfile
        Public Property relevantFoodRules As ClientList(Of cFRProdReadOnly)
        Public Property IssuedQty As Decimal
        Public Property IssuedUnits As Decimal
        Public Property NewlyAddedUnits As Decimal
        Public Property EligibleUnits As Decimal
        Public Property LeftOnCardUnits As Decimal
        Public Property UsedUnits As Decimal
        Public Property ReturnedUnits As Short
        Public Property MaxFRAllowance As Decimal
        Public Property TotalMaxFRAllowance As Decimal
        Public Property NumberOfParts As Integer
        Public Property BundledValue As Short
        Public Property PartData As New List(Of FoodUnitPartData)

        ''' <summary>
        ''' The bundle number, under the name the bundle updates read.
        ''' </summary>
        Public ReadOnly Property BundleNr As Short
            Get
                Return BundledValue
            End Get
        End Property

        ''' <summary>
        ''' The ID of the food rule found for the container, Guid.Empty when there is none.
        ''' </summary>
        Public ReadOnly Property FoodRuleId As Guid
            Get
                If foodRule Is Nothing Then Return Guid.Empty
                Return foodRule.FoodRuleID
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One participant's share of a FoodUnitsV4.
    ''' </summary>
    Public Class FoodUnitPartData
        Public Property partId As Guid
        Public Property age As Integer
        Public Property categoryNr As Byte
        Public Property subcategoryNr As Short
        Public Property isFormula As Boolean
        Public Property specialDiet As Boolean
        Public Property formulaOnly As Boolean
        Public Property NutritionalEq As Decimal
        Public Property issuedQty As Decimal
        Public Property unitsIssued As Decimal
        Public Property newUnits As Decimal
        Public Property unitsReturned As Decimal
        Public Property maxForFood As Decimal
        Public Property maxForBundle As Decimal
    End Class

    Public Class ActualFoodUnits
        Public Property ContainerId As Guid
        Public Property Quantity As Decimal
    End Class

    ''' <summary>
    ''' A participant's formula rows before (partFormsOld) and after (partFormsNew) the reissue.
    ''' </summary>
    Public Class ParticipantForReissue
        Public Property ID As Guid
        Public Property partFormsOld As New List(Of ParticipantFormula)
        Public Property partFormsNew As New List(Of ParticipantFormula)
    End Class

    Public Class ParticipantFormula
        Public Property ContainerID As Guid
        Public Property CategoryNr As Byte
        Public Property SubCategoryNr As Short
        Public Property age As Integer
        Public Property BFLevel As String
        Public Property isFormula As Boolean
        Public Property specialDiet As Boolean
        Public Property formulaOnly As Boolean
        Public Property NutritionalEq As Decimal
        Public Property IssuedUnits As Decimal
        Public Property NewUnits As Decimal
        Public Property ReturnedUnits As Decimal
        Public Property UnitsUsed As Decimal
        Public Property TotalPurchasedUnits As Decimal
        Public Property MaxAllowableUnits As Decimal
        Public Property maxForBundle As Decimal
        Public Property pctOfIssuance As Decimal
    End Class

End Namespace
