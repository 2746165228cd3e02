' Stand-in for the food rule controller (TALMEBEX.FoodRuleController.Interface), which is not in
' this repository: its service interface, the food rule entities, and a small in-memory food rule
' service that serves the lists it holds.
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities

Namespace TALMEBEX.FoodRuleController.Interface.Services

    Public Interface IFoodRuleService
        Function GetFoodCategories(ByVal includeInactive As Boolean, ByVal forIssuance As Boolean) As ClientList(Of cFoodCategoryReadOnly)
        Function GetProducts(ByVal includeInactive As Boolean, ByVal forIssuance As Boolean) As ClientList(Of cProductReadOnly)
        Function GetContainers(ByVal includeInactive As Boolean, ByVal forIssuance As Boolean) As ClientList(Of cProdContainerReadOnly)
        Function GetParticipantProfiles(ByVal includeInactive As Boolean, ByVal forIssuance As Boolean) As ClientList(Of cPProfileReadOnly)
        Function GetProduct(ByVal productId As Guid) As cProductReadOnly
        Function GetParticipantProfile(ByVal profileId As Guid) As cPProfileReadOnly
        Function GetFoodRulesForProfile(ByVal profileId As Guid) As ClientList(Of cFoodRuleForProfile)
        Function GetFormulaMaxForBFType(ByVal ageInMonths As Integer, ByVal formulaTypeCd As String, ByVal issuedUnits As Decimal) As Short
    End Interface

    ''' <summary>
    ''' In-memory food rule service. The first Boolean of each Get... list call takes inactive
    ''' entries too, otherwise they are left out; the second is not used here.
    ''' </summary>
    Public Class FoodRuleService
        Implements IFoodRuleService

        Public Property FoodCategories As New ClientList(Of cFoodCategoryReadOnly)
        Public Property Products As New ClientList(Of cProductReadOnly)
        Public Property Containers As New ClientList(Of cProdContainerReadOnly)
        Public Property ParticipantProfiles As New ClientList(Of cPProfileReadOnly)
        Public Property FoodRulesByProfile As New Dictionary(Of Guid, ClientList(Of cFoodRuleForProfile))
        Public Property FormulaMaximums As New ClientList(Of cFormulaMaxReadOnly)

        Private Shared Function Filter(Of T)(ByVal items As IEnumerable(Of T), ByVal includeInactive As Boolean, ByVal inactive As Func(Of T, Boolean)) As ClientList(Of T)
            Dim result As New ClientList(Of T)
            result.AddRange(items.Where(Function(item) includeInactive OrElse Not inactive(item)))
            Return result
        End Function

        Public Function GetFoodCategories(ByVal includeInactive As Boolean, ByVal forIssuance As Boolean) As ClientList(Of cFoodCategoryReadOnly) Implements IFoodRuleService.GetFoodCategories
            Return Filter(FoodCategories, includeInactive, Function(item) item.InactiveIn)
        End Function

        Public Function GetProducts(ByVal includeInactive As Boolean, ByVal forIssuance As Boolean) As ClientList(Of cProductReadOnly) Implements IFoodRuleService.GetProducts
            Return Filter(Products, includeInactive, Function(item) item.InactiveIn)
        End Function

        Public Function GetContainers(ByVal includeInactive As Boolean, ByVal forIssuance As Boolean) As ClientList(Of cProdContainerReadOnly) Implements IFoodRuleService.GetContainers
            Return Filter(Containers, includeInactive, Function(item) item.InactiveIn)
        End Function

        Public Function GetParticipantProfiles(ByVal includeInactive As Boolean, ByVal forIssuance As Boolean) As ClientList(Of cPProfileReadOnly) Implements IFoodRuleService.GetParticipantProfiles
            Return Filter(ParticipantProfiles, includeInactive, Function(item) item.InactiveIn)
        End Function

        Public Function GetProduct(ByVal productId As Guid) As cProductReadOnly Implements IFoodRuleService.GetProduct
            Return Products.Find(Function(item) item.ID = productId)
        End Function

        Public Function GetParticipantProfile(ByVal profileId As Guid) As cPProfileReadOnly Implements IFoodRuleService.GetParticipantProfile
            Return ParticipantProfiles.Find(Function(item) item.ID = profileId)
        End Function

        Public Function GetFoodRulesForProfile(ByVal profileId As Guid) As ClientList(Of cFoodRuleForProfile) Implements IFoodRuleService.GetFoodRulesForProfile
            Dim rules As ClientList(Of cFoodRuleForProfile) = Nothing
            If Not FoodRulesByProfile.TryGetValue(profileId, rules) Then rules = New ClientList(Of cFoodRuleForProfile)
            Return rules
        End Function

        ''' <summary>
        ''' The maximum of the row for that formula type whose age band holds the age; with no
        ''' such row, no cap (Short.MaxValue). The issued units are not used here.
        ''' </summary>
        Public Function GetFormulaMaxForBFType(ByVal ageInMonths As Integer, ByVal formulaTypeCd As String, ByVal issuedUnits As Decimal) As Short Implements IFoodRuleService.GetFormulaMaxForBFType
            Dim row = FormulaMaximums.Find(Function(item) item.FormulaTypeCd.IsEqual(formulaTypeCd) AndAlso item.MinAgeMoNr <= ageInMonths AndAlso ageInMonths <= item.MaxAgeMoNr)
            Return If(row Is Nothing, Short.MaxValue, row.MaxUnitsNr)
        End Function
    End Class

End Namespace

Namespace TALMEBEX.FoodRuleController.Interface.BusinessEntities

    Public Class cFoodCategoryReadOnly
        Public Property ID As Guid
        Public Property CategoryNr As Byte
        Public Property FormulaIn As Boolean
        Public Property MedicalFoodIn As Boolean?
        Public Property InactiveIn As Boolean
    End Class

    Public Class cProductReadOnly
        Public Property ID As Guid
        Public Property FC_ID As Guid
        Public Property SubCategoryNr As Short
        Public Property FormulaTypeCd As String
        Public Property DecimalBasedIssuanceCd As String
        Public Property InfantFoodIn As Boolean
        Public Property InactiveIn As Boolean
        Public Property cFRProdReadOnlyList As New ClientList(Of cFRProdReadOnly)
    End Class

    Public Class cProdContainerReadOnly
        Public Property ID As Guid
        Public Property Prod_ID As Guid
        Public Property FoodCategoryID As Guid
        Public Property SortOrder As Integer
        Public Property UnitsPerContainerNr As Decimal
        Public Property PreparedSizeNr As Decimal?
        Public Property InactiveIn As Boolean
    End Class

    Public Class cFRProdReadOnly
        Public Property FDR_ID As Guid
        Public Property NutritionalEqNr As Decimal
    End Class

    Public Class cFoodRuleForProfile
        Public Property FoodRuleID As Guid
        Public Property MaxConstraintNr As Decimal
        Public Property Partial1ConstraintNr As Decimal
        Public Property Partial2ConstraintNr As Decimal
        Public Property cFoodInFoodRuleList As New ClientList(Of cFoodInFoodRule)
    End Class

    Public Class cFoodInFoodRule
        Public Property ContainerID As Guid
    End Class

    Public Class cPProfileReadOnly
        Public Property ID As Guid
        Public Property ParticipantTypeCd As String
        Public Property BFLevelCd As String
        Public Property SpecialDietIn As Boolean
        Public Property MinAgeMoNr As Integer?
        Public Property MaxAgeMoNr As Integer?
        Public Property InactiveIn As Boolean
    End Class

    Public Class cFormulaMaxReadOnly
        Public Property FormulaTypeCd As String
        Public Property MinAgeMoNr As Integer
        Public Property MaxAgeMoNr As Integer
        Public Property MaxUnitsNr As Short
    End Class

End Namespace
