''' <summary>
''' One test a job, through the service as the host wires it.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' With two economic units and no current income family set, Initialize must pick the first
    ''' unit added, store it on the data module and record its ID in the private
    ''' _selectedEconomicUnit field.
    ''' </summary>
    <Fact>
    Public Sub InitializeSelectsTheFirstEconomicUnitAndWritesItBack()
        Dim h As New TestHousehold
        Dim first = h.EconomicUnit()
        ' A second unit lets the test tell the first unit apart from the only one.
        h.EconomicUnit()
        h.Service.Initialize(h.DataModule)
        Assert.Same(first, h.DataModule.CurrentIncomeFamily)
        Assert.Equal(first.ID, h.Field(Of Guid)("_selectedEconomicUnit"))
        ' The household has no participants or issuances, so the list of issuances to write is
        ' expected to stay empty.
        Assert.Empty(h.Field(Of ClientList(Of cParticipantEBTIssuance))("_benesToWrite"))
    End Sub

    ''' <summary>
    ''' A current income family set before Initialize wins over list order; here it is the second
    ''' unit.
    ''' </summary>
    <Fact>
    Public Sub InitializeKeepsTheCurrentIncomeFamily()
        Dim h As New TestHousehold
        h.EconomicUnit()
        Dim current = h.EconomicUnit()
        h.DataModule.CurrentIncomeFamily = current
        h.Service.Initialize(h.DataModule)
        Assert.Same(current, h.DataModule.CurrentIncomeFamily)
        Assert.Equal(current.ID, h.Field(Of Guid)("_selectedEconomicUnit"))
    End Sub

    ''' <summary>
    ''' Without economic units nothing is selected: the data module keeps Nothing and the selected
    ''' ID stays Guid.Empty.
    ''' </summary>
    <Fact>
    Public Sub InitializeSelectsNothingWithoutEconomicUnits()
        Dim h As New TestHousehold
        h.Service.Initialize(h.DataModule)
        Assert.Null(h.DataModule.CurrentIncomeFamily)
        Assert.Equal(Guid.Empty, h.Field(Of Guid)("_selectedEconomicUnit"))
    End Sub

    ''' <summary>
    ''' Only the value Online gives online mode; a missing parameter or a blank value falls back to
    ''' Smart Card with IsOnline false.
    ''' </summary>
    <Theory>
    <InlineData("Online", "Online", True)>
    <InlineData(Nothing, "Smart Card", False)>
    <InlineData("  ", "Smart Card", False)>
    Public Sub EBTDeliveryModeComesFromTheSystemParameter(ByVal value As String, ByVal expected As String, ByVal online As Boolean)
        Dim h As New TestHousehold
        ' For Nothing no parameter is added, so the service's lookup finds no entry at all, unlike
        ' the blank case, which adds an entry with a whitespace value.
        If value IsNot Nothing Then h.Parameter("EBT.EBTDeliveryMethod", value)
        Assert.Equal(expected, h.Service.EBTDeliveryMode)
        Assert.Equal(online, h.Service.IsOnline)
    End Sub

    <Fact>
    Public Sub CurrentStfpIDAsksTheLoginServiceOnEachRead()
        Dim h As New TestHousehold
        Assert.Equal(h.Login.StfpID, h.Service.CurrentStfpID)
        h.Login.StfpID = Guid.NewGuid()
        Assert.Equal(h.Login.StfpID, h.Service.CurrentStfpID)
    End Sub

    ''' <summary>
    ''' Milk: 1 unit a container, equivalent 1, 3 issued. Cheese: 2 units a container, equivalent 2,
    ''' 2 issued, so 2 * 2 * 2 = 8 units. The rule's maximum of 4 is 4 / 1 / 1 = 4 milk containers
    ''' (4 units) and 4 / 2 / 2 = 1 cheese container (4 units).
    ''' </summary>
    <Fact>
    Public Sub AggregateFoodUnitsV4AddsUpTheHouseholdsFoodUnits()
        Dim h As New TestHousehold
        Dim unit = h.EconomicUnit()
        Dim milk = h.Container(1, 1)
        Dim cheese = h.Container(2, 2)
        Dim milkRule = h.Rule(4, 3, 1, 1, milk)
        Dim cheeseRule = h.Rule(4, 3, 1, 2, cheese)
        Dim woman = h.Profile("W", milkRule)
        Dim child = h.Profile("C", cheeseRule)
        h.Issuance(h.Participant(unit, "W", 300), woman, "F", TestHousehold.PastMonth, h.Food(milk, 3))
        h.Issuance(h.Participant(unit, "C", 30), child, "F", TestHousehold.PastMonth, h.Food(cheese, 2))

        h.Aggregate(TestHousehold.PastMonth)

        Dim newMilk = h.NewUnits(milk)
        Dim newCheese = h.NewUnits(cheese)
        Assert.Equal({3D, 1D, 1D, 3D, 4D, 4D}, {newMilk.IssuedQty, newMilk.UnitsPerContainer, newMilk.NutritionalEquivalent, newMilk.NewlyAddedUnits, newMilk.MaxFRAllowance, newMilk.TotalMaxFRAllowance})
        Assert.Equal({2D, 2D, 2D, 8D, 4D, 4D}, {newCheese.IssuedQty, newCheese.UnitsPerContainer, newCheese.NutritionalEquivalent, newCheese.NewlyAddedUnits, newCheese.MaxFRAllowance, newCheese.TotalMaxFRAllowance})
        Assert.Equal({3D, 4D}, {h.OldUnits(milk).IssuedUnits, h.OldUnits(milk).TotalMaxFRAllowance})
        Assert.Equal({8D, 4D}, {h.OldUnits(cheese).IssuedUnits, h.OldUnits(cheese).TotalMaxFRAllowance})
    End Sub

End Class
