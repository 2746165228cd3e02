''' <summary>
''' The start: does the CAB host's part. Reads a household file, fills the stand-in services with
''' it, creates the service, sets its four dependency properties, calls Initialize and runs the jobs.
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 1 if the household file cannot be read or holds nothing, and 0 after all the jobs
    ''' have run.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        Dim household As Household
        Try
            ' A missing first argument also throws here, so it is reported like any unreadable
            ' file.
            household = JsonSerializer.Deserialize(Of Household)(File.ReadAllText(args(0)), New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
            ' Deserialize gives Nothing when the JSON is the literal null, so the check turns that
            ' case into an error the Catch reports.
            If household Is Nothing Then Throw New InvalidDataException("the file holds no household.")
        Catch ex As Exception
            Console.WriteLine("Cannot read the household file: " & ex.Message)
            Return 1
        End Try

        Dim dataModule As New ClinicServicesDataModuleService With {.BenefitFamily = household.BenefitFamily, .FIFoodItems = household.FIFoodItems}
        Dim service As New TALMEBEX.EBTReissuanceService.Services.EBTReissuanceService
        ' One FoodRules object serves as the rule service and also feeds the benefit service, so
        ' both read the same rules and products.
        service.FoodRuleService = household.FoodRules
        service.SystemParmService = New SystemParameterService With {.Parameters = household.SystemParameters}
        service.FoodBenefitsService = New FoodBenefitService(household.FoodRules)
        service.LoginService = New LoginService With {.StfpID = household.StfpID}
        service.Initialize(dataModule)

        ' With no selected economic unit, CurrentIncomeFamily is Nothing and "none" is printed.
        Console.WriteLine("Selected economic unit: " & If(dataModule.CurrentIncomeFamily Is Nothing, "none", dataModule.CurrentIncomeFamily.ID.ToString()))
        Console.WriteLine("EBT delivery mode: " & service.EBTDeliveryMode)
        Console.WriteLine("Online: " & service.IsOnline)
        Console.WriteLine("Staff ID: " & service.CurrentStfpID.ToString())
        Console.WriteLine("Current participants: " & service.CurrentBenefitFamily.CurrentParticipants.Count)
        Console.WriteLine("Issued food items: " & service.AllFoodItems.Count)
        ' False aggregates the family's current issuances rather than _benesToWrite.
        service.AggregateFoodUnitsV4(household.FirstDayOfPeriod, False)
        Console.WriteLine("AggregateFoodUnitsV4 ran for the period starting " & household.FirstDayOfPeriod.ToString("yyyy-MM-dd") & ".")
        ' Distinct queries each issuance code once, however many products share it.
        For Each code In household.FoodRules.Products.Select(Function(product) product.DecimalBasedIssuanceCd).Distinct()
            Console.WriteLine("Smallest quantity for " & code & ": " & service.GetSmallestQuantity(code))
        Next
        service.Dispose()
        Return 0
    End Function

End Module

''' <summary>
''' What a household file holds.
''' </summary>
Public Class Household
    ''' <summary>
    ''' The New initializers leave empty objects rather than Nothing when the file omits a key.
    ''' </summary>
    Public Property SystemParameters As New ClientList(Of cSystemParameter)
    Public Property StfpID As Guid
    Public Property FoodRules As New FoodRuleService
    Public Property BenefitFamily As New cBenefitFamily
    Public Property FIFoodItems As New ClientList(Of cFIFoodItem)
    Public Property FirstDayOfPeriod As DateTimeOffset
End Class
