Imports TALMEBEX.EBTReissuanceService.Interface.Services
Imports TALMEBEX.EBTReissuanceService.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.LoginController.Interface.Services
Imports System.Globalization
Imports TALMEBEX.Infrastructure.Interface.Common

#Region " EBTReissuanceService "

''' <summary>
''' EBT Reissuance Service class.
''' </summary>
''' <remarks></remarks>
Partial Public Class EBTReissuanceService
    Implements IEBTReissuanceService, IDisposable

#Region " Interface Implementation"

#Region "FoodRule Related"

    ''' <summary>
    ''' the ConsumptionCategory units max allowed by rule for this profile. If more than one rule applies, the most restrictive is used (i.e., the smallest number of units)
    ''' </summary>
    ''' <param name="rules"></param>
    ''' <returns>Dictionary(Of string, Decimal) where index can be F, 1 or 2.</returns>
    ''' <remarks></remarks>
    Private Function GetFoodMaxQty(ByVal PConID As System.Guid, ByVal rules As ClientList(Of cFoodRuleForProfile)) As Dictionary(Of String, Decimal)
        Dim foodMaxDict As Dictionary(Of String, Decimal) = New Dictionary(Of String, Decimal)
        Dim unitsPerContainer As Decimal = 1
        Dim nutritionalEquivalentNr As Decimal = 1
        Dim filteredProdCont = ProductContainers.Where(Function(prodContainer) prodContainer.ID = PConID)
        ' Get 1 nonformula product container
        Dim cProdCont As FoodRuleController.Interface.BusinessEntities.cProdContainerReadOnly = filteredProdCont.FirstOrDefault

        ' Decimal.MaxValue means no limit yet. It stays that way for every key if none of the
        ' rules names this product.
        foodMaxDict.Add("F", Decimal.MaxValue)
        foodMaxDict.Add("1", Decimal.MaxValue)
        foodMaxDict.Add("2", Decimal.MaxValue)

        If Not cProdCont Is Nothing Then
            Dim product As cProductReadOnly = _foodRulesService.GetProduct(cProdCont.Prod_ID)
            ' PreparedSizeNr takes precedence over UnitsPerContainerNr when it has a value.
            If cProdCont.PreparedSizeNr.HasValue Then
                unitsPerContainer = cProdCont.PreparedSizeNr.Value
            Else
                unitsPerContainer = cProdCont.UnitsPerContainerNr
            End If

            'find the product of the food rule. 
            For Each rule As cFoodRuleForProfile In rules
                Dim found As Boolean = False
                For Each prodFR As FoodRuleController.Interface.BusinessEntities.cFRProdReadOnly In product.cFRProdReadOnlyList
                    If prodFR.FDR_ID = rule.FoodRuleID Then
                        ' This value is only used when found is True, so a leftover value from
                        ' an earlier rule is never applied.
                        nutritionalEquivalentNr = prodFR.NutritionalEqNr
                        found = True
                        Exit For
                    End If
                Next

                If found Then
                    'The max qty rule could be stated differently for this container and others. Rules need to be converted to stated measuring units -> retail unit value
                    If (rule.MaxConstraintNr / unitsPerContainer / nutritionalEquivalentNr) < foodMaxDict("F") Then
                        ' Converts the rule amount into containers. For example, a rule of 96
                        ' with a container of 12 and a nutritional equivalent of 1 gives 8. A
                        ' zero container size or zero equivalent throws DivideByZeroException.
                        foodMaxDict("F") = rule.MaxConstraintNr / unitsPerContainer / nutritionalEquivalentNr
                        foodMaxDict("1") = rule.Partial1ConstraintNr / unitsPerContainer / nutritionalEquivalentNr
                        foodMaxDict("2") = rule.Partial2ConstraintNr / unitsPerContainer / nutritionalEquivalentNr
                    End If
                End If
            Next
        Else
            ' With no matching container, every limit is 1 instead of unlimited.
            foodMaxDict("F") = 1
            foodMaxDict("1") = 1
            foodMaxDict("2") = 1
        End If
        Return foodMaxDict
    End Function

    ''' <summary>
    ''' Returns the nutritional equivalent of the food rule on the product of the given container, 0 when there is none
    ''' </summary>
    Private Function FoodRuleNutritionalEqNumber(ByVal foodRuleId As Guid, ByVal containerId As Guid) As Decimal
        Return (From prodContainer In Me.ProductContainers
                Where prodContainer.ID = containerId
                From product In Me.AllProducts
                Where product.ID = prodContainer.Prod_ID
                From prodRule In product.cFRProdReadOnlyList
                Where prodRule.FDR_ID = foodRuleId
                Select prodRule.NutritionalEqNr).FirstOrDefault
    End Function

#End Region 'FoodRule Related

    ''' <summary>
    ''' Returns all infant formulas (or medical foods) given full list of food units
    ''' </summary>
    ''' <param name="unitsList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFormulaOrMedicalFoods(ByVal unitsList As ClientList(Of FoodUnitsV4)) As ClientList(Of FoodUnitsV4)
        Dim ctg As Byte
        Dim formulaFoodUnits As New ClientList(Of FoodUnitsV4)

        ' The outer loop only decides whether any bundled category is formula or medical food.
        ' Each unit is then judged by its own container's category.
        For Each ctg In _bundledCategoryNrs.Keys
            If IsCategoryFormulaOrMedicalFood(ctg) Then
                ' This filter does not depend on ctg. Every formula category rescans the same
                ' units, which is why the Contains check below is needed to keep each unit
                ' once.
                Dim foodUnitList = unitsList.Where(Function(foodUnit) FoodRuleNutritionalEqNumber(foodUnit.FoodRuleId, foodUnit.ContainerId))
                If foodUnitList IsNot Nothing AndAlso foodUnitList.Count <> 0 Then
                    For Each formulaFoodUnit In foodUnitList
                        ' there could be duplicate items, so add only if not already in the list
                        If IsFormulaOrMedicalFood(formulaFoodUnit) AndAlso Not formulaFoodUnits.Contains(formulaFoodUnit) Then
                            formulaFoodUnits.Add(formulaFoodUnit)
                        End If
                    Next
                End If
            End If
        Next

        Return formulaFoodUnits
    End Function

    ''' <summary>
    '''Returns True if the food item belonging to given container has an infant formula (or medical food) in it
    ''' </summary>
    ''' <param name="prodContainerID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsFoodInfantFormula(ByVal prodContainerID As Guid) As Boolean
        Dim infantFormulaOrMedicalFood As Boolean = False

        Dim filterValuesProdContainer As New Hashtable
        Dim filterValuesProduct As New Hashtable
        Dim filterValuesCategory As New Hashtable

        filterValuesProdContainer.Add("ID", prodContainerID)
        Dim prodContainer As cProdContainerReadOnly = ProductContainers.FindFirstInTheList(filterValuesProdContainer)

        If Not prodContainer Is Nothing Then
            filterValuesCategory.Add("ID", prodContainer.FoodCategoryID)
            Dim foodCategory As cFoodCategoryReadOnly = AllFoodCategories.FindFirstInTheList(filterValuesCategory)

            ' If Medical Food was not identified explicitly, use the default value of False
            Dim isCategoryInfantMedicalFood As Boolean = False
            ' A null MedicalFoodIn counts as False rather than unknown.
            If foodCategory IsNot Nothing AndAlso foodCategory.MedicalFoodIn IsNot Nothing Then
                isCategoryInfantMedicalFood = CBool(foodCategory.MedicalFoodIn)
            End If

            If Not foodCategory Is Nothing Then
                filterValuesProduct.Add("ID", prodContainer.Prod_ID)
                Dim product As cProductReadOnly = AllProducts.FindFirstInTheList(filterValuesProduct)

                If Not product Is Nothing Then
                    ' This needs both the product's InfantFoodIn and the category's FormulaIn,
                    ' unless the category is medical food. The container's own product is
                    ' tested.
                    If (product.InfantFoodIn = True AndAlso foodCategory.FormulaIn) OrElse isCategoryInfantMedicalFood Then
                        infantFormulaOrMedicalFood = True
                    End If
                End If
            End If
        End If

        Return infantFormulaOrMedicalFood
    End Function

    Private Function IsFormulaOrMedicalFood(ByVal foodUnit As FoodUnitsV4) As Boolean
        Dim infantFormulaOrMedicalFood As Boolean = False

        Dim filterValuesProdContainer As New Hashtable
        Dim filterValuesCategory As New Hashtable

        filterValuesProdContainer.Add("ID", foodUnit.ContainerId)
        Dim prodContainer As cProdContainerReadOnly = ProductContainers.FindFirstInTheList(filterValuesProdContainer)

        If Not prodContainer Is Nothing Then
            filterValuesCategory.Add("ID", prodContainer.FoodCategoryID)
            Dim foodCategory As cFoodCategoryReadOnly = AllFoodCategories.FindFirstInTheList(filterValuesCategory)

            If Not foodCategory Is Nothing Then
                ' If Medical Food was not identified explicitly, use the default value of False
                Dim isCategoryInfantMedicalFood As Boolean = False
                If foodCategory.MedicalFoodIn IsNot Nothing Then
                    isCategoryInfantMedicalFood = CBool(foodCategory.MedicalFoodIn)
                End If

                ' This is judged by the category alone. Unlike IsFoodInfantFormula, it does
                ' not check the product's InfantFoodIn.
                If foodCategory.FormulaIn OrElse isCategoryInfantMedicalFood Then
                    infantFormulaOrMedicalFood = True
                End If
            End If
        End If

        Return infantFormulaOrMedicalFood
    End Function

    ''' <summary>
    ''' Checks if the Category (provided the number of it) has any infant formulas (or medical foods)) in it.
    ''' </summary>
    ''' <param name="ctgNr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsCategoryFormulaOrMedicalFood(ByVal ctgNr As Byte) As Boolean
        Dim infantFormulaOrMedicalFood As Boolean = False
        Dim filterValuesCategoryNr As New Hashtable

        filterValuesCategoryNr.Add("CategoryNr", ctgNr)
        Dim foodCategory As cFoodCategoryReadOnly = AllFoodCategories.FindFirstInTheList(filterValuesCategoryNr)

        If Not foodCategory Is Nothing Then
            ' If Medical Food was not identified explicitly, use the default value of False
            Dim isCategoryInfantMedicalFood As Boolean = False
            If foodCategory.MedicalFoodIn IsNot Nothing Then
                isCategoryInfantMedicalFood = CBool(foodCategory.MedicalFoodIn)
            End If

            If foodCategory.FormulaIn OrElse isCategoryInfantMedicalFood Then
                infantFormulaOrMedicalFood = True
            End If
        End If

        Return infantFormulaOrMedicalFood
    End Function

    ''' <summary>
    ''' Builds and returns the FoodFIQty object given category number, subcategory number and quantity.
    ''' </summary>
    ''' <param name="cat"></param>
    ''' <param name="subCat"></param>
    ''' <param name="qty"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BuildFoodFIQty(ByVal cat As Byte, ByVal subCat As Short, ByVal qty As Decimal) As FIFoodQty
        Dim quantity As FIFoodQty = New FIFoodQty

        quantity.CategoryNr = cat
        quantity.SubCategoryNr = subCat
        quantity.ItemQuantityDecimal = qty

        ' The container must be resolved before the product lookup, which filters on
        ' ContainerID.
        quantity.ContainerID = GetContainerID(quantity.CategoryNr, quantity.SubCategoryNr)

        Dim filteredprodCont = ProductContainers.Where(Function(prodCont) prodCont.ID = quantity.ContainerID)
        Dim filteredProducts = filteredprodCont.SelectMany(
                                        Function(prodContainer) AllProducts,
                                            Function(prodContainer, product) New With {prodContainer, product}). _
                                                Where(Function(lst) lst.product.ID = lst.prodContainer.Prod_ID)
        'Get 1 product, from the above dataset, before quantity adjustment
        Dim cProd As FoodRuleController.Interface.BusinessEntities.cProductReadOnly = filteredProducts.Select(Function(lst) lst.product).FirstOrDefault

        If cProd IsNot Nothing Then
            quantity.DecimalIssuanceCd = cProd.DecimalBasedIssuanceCd
        End If

        Return quantity
    End Function

    ''' <summary>
    ''' Returns the Container GUID given Category and Subcategory numbers.
    ''' </summary>
    ''' <param name="ctg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetContainerID(ByVal ctg As Int32, ByVal subCtg As Int32) As Guid
        Dim Id As Guid = Guid.Empty
        ' This throws OverflowException when ctg is outside 0 to 255.
        Dim itemNr As Byte = System.Convert.ToByte(ctg)
        Dim itemSubNr As Int16 = System.Convert.ToInt16(subCtg)
        Dim foundPC As Boolean = False

        ' The issued food items are checked first, and the first match on category and
        ' subcategory wins.
        For Each foodItem As ClinicServicesDataModule.Interface.BusinessEntities.cFIFoodItem In AllFoodItems
            If foodItem.CategoryNr = itemNr AndAlso foodItem.SubcategoryNr = itemSubNr Then
                Id = foodItem.ContainerID
                foundPC = True
                Exit For
            End If
        Next

        If foundPC = False Then
            Dim prod As Guid = Guid.Empty
            For Each product As cProductReadOnly In AllProducts
                ' As a fallback, the first product in the current category with this
                ' subcategory is used.
                If subCtg = product.SubCategoryNr AndAlso CurrentFoodCategoryID(itemNr) = product.FC_ID Then
                    prod = product.ID
                    Dim filterValues As New Hashtable
                    filterValues.Add("Prod_ID", prod)
                    Dim cProdCont As FoodRuleController.Interface.BusinessEntities.cProdContainerReadOnly = ProductContainers.FindFirstInTheList(filterValues)
                    ' If that product has no container, the next product is tried.
                    If cProdCont Is Nothing Then
                        Continue For
                    Else
                        Id = cProdCont.ID
                        Exit For
                    End If
                End If
            Next
        End If

        ' Guid.Empty means no container was found.
        Return Id
    End Function

    ''' <summary>
    ''' Returns food category and subcategory given container ID 
    ''' </summary>
    ''' <param name="cntnr_ID">Container ID of the food item</param>
    ''' <returns>an array containing food category and subcategory</returns>
    Private Function GetCtgAndSubCtgForContainer(ByVal cntnr_ID As Guid) As Short()

        ' Index 0 holds the category and index 1 the subcategory. Both stay 0 when the
        ' container or its product is not found.
        Dim ctgSubCtg() As Short = {0, 0}

        ' Containers are loaded once and reused on later calls.
        If _allContainers Is Nothing Then
            _allContainers = _foodRulesService.GetContainers(False, False)
        End If
        For Each cntnr As FoodRuleController.Interface.BusinessEntities.cProdContainerReadOnly In _allContainers
            If cntnr.ID = cntnr_ID Then
                For Each prod As FoodRuleController.Interface.BusinessEntities.cProductReadOnly In AllProducts
                    If cntnr.Prod_ID = prod.ID Then
                        ctgSubCtg(1) = prod.SubCategoryNr
                        For Each ctg As FoodRuleController.Interface.BusinessEntities.cFoodCategoryReadOnly In AllFoodCategories
                            If ctg.ID = prod.FC_ID Then
                                ctgSubCtg(0) = ctg.CategoryNr
                                Exit For
                            End If
                        Next
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next
        Return ctgSubCtg

    End Function

    ''' <summary>
    ''' Returns Food Category ID for the given category number
    ''' </summary>
    ''' <param name="ctgNr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CurrentFoodCategoryID(ByVal ctgNr As Byte) As Guid

        ' This reads FoodCategories, not AllFoodCategories. When there is no match,
        ' FirstOrDefault returns Guid.Empty.
        Dim filteredFoodCategories = FoodCategories.Where(Function(ctg) ctg.CategoryNr = ctgNr)
        Return filteredFoodCategories.Select(Function(ctg) ctg.ID).FirstOrDefault
    End Function

    ''' <summary>
    ''' Adjusts the First Use Date and the Last Use Dates depending on the cycle type (calendar/rolling quarter).
    ''' </summary>
    ''' <param name="cycleType"></param>
    ''' <param name="firstUseDt"></param>
    ''' <param name="lastUseDt"></param>
    ''' <remarks></remarks>
    Private Sub AdjustUseDates(ByVal cycleType As String, ByRef firstUseDt As Date, ByRef lastUseDt As Date, ByVal firstTime As Boolean)

        ' The comparison ignores case and surrounding spaces. Any other cycle type leaves both
        ' dates unchanged, and a Nothing cycleType throws.
        If cycleType.Trim.ToLower = "calendar" Then     'calendar basis
            ' AddMonths clamps to the month's last day. For example, Jan 31 becomes Feb 28 or
            ' 29, and the next line then moves it to day 1.
            If firstTime = False Then firstUseDt = firstUseDt.AddMonths(1)
            ' Moves to the 1st of the month. For example, the 17th minus 16 days is the 1st.
            firstUseDt = firstUseDt.AddDays(firstUseDt.Day * -1 + 1)
            lastUseDt = firstUseDt
            Dim intDaysInMonth As Integer = DateTime.DaysInMonth(lastUseDt.Year, lastUseDt.Month)
            ' The last use date is the final day of the same month. For example, Feb 1 plus 27
            ' days is Feb 28 in a non-leap year.
            lastUseDt = lastUseDt.AddDays(intDaysInMonth - 1)

        ElseIf cycleType.Trim.ToLower = "rolling" Then  'rolling basis
            If firstTime = False Then
                ' Days above 28 are pinned to 28 so that monthly steps do not drift as short
                ' months clamp the day. For example, Jan 30 becomes Jan 28 and then Feb 28.
                If firstUseDt.Day > 28 Then
                    firstUseDt = New Date(firstUseDt.Year, firstUseDt.Month, 28)
                    firstUseDt = firstUseDt.AddMonths(1)
                Else
                    firstUseDt = firstUseDt.AddMonths(1)
                End If
            End If
            lastUseDt = firstUseDt
            ' The end date uses the same clamp. For example, a first use of Jan 31 gives Jan
            ' 28, then Feb 28, then Feb 27, so the cycle ends one day before the next start.
            If lastUseDt.Day > 28 Then
                lastUseDt = New Date(lastUseDt.Year, lastUseDt.Month, 28)
            End If
            lastUseDt = lastUseDt.AddMonths(1)
            lastUseDt = lastUseDt.AddDays(-1)
        End If
    End Sub


#End Region

End Class

#End Region
