' Resolves a returned formula's container into its product and food category and caches display
' and match data for it. SetInfo joins the shared lists of food categories, product containers and
' products to find one matching triple, then fills the category, subcategory, description, code,
' formula flag and validity fields. FoodRuleID and IDMatches expose the container ID and compare
' codes. FormulaTotalsByPart holds one part's quantities.
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Partial Public Class ReturnedFormulaViewPresenter
    Inherits ClinicServicePresenter(Of IReturnedFormulaView)

    Partial Public Class FormulaToReturn

        Private Sub SetInfo()
            ' Every food category is paired with the containers whose ID equals ContainerID, so
            ' the cross join is narrowed to this formula's container.
            Dim allFoodCat = _allFoodCategories.
            SelectMany(
                Function(foodCat) _allProductContainers,
                Function(foodCat, cont) New With {.foodCat = foodCat, .cont = cont}).
                Where(Function(e) e.cont.ID = ContainerID)
            ' A triple is kept only when the product is the container's product and belongs to
            ' that food category; FirstOrDefault gives Nothing when no product fits both.
            Dim prodWithFoodCont = allFoodCat.
            SelectMany(
                Function(e) _allProducts,
                Function(e, prod) New With {.e = e, .prod = prod}).
                Where(Function(e) e.prod.ID = e.e.cont.Prod_ID AndAlso e.e.foodCat.ID = e.prod.FC_ID).
                Select(Function(e) New Tuple(Of cProdContainerReadOnly, cProductReadOnly, cFoodCategoryReadOnly)(e.e.cont, e.prod, e.e.foodCat)).
                FirstOrDefault()

            If prodWithFoodCont IsNot Nothing Then
                _category = prodWithFoodCont.Item3.CategoryNr
                _subCat = prodWithFoodCont.Item2.SubCategoryNr
                _desc = prodWithFoodCont.Item1.FIDc.Trim
                ' For example, category 3, subcategory 12 and description "X" give "03-012 X", and
                ' the next line gives "03012".
                _display = _category.ToString("00") & "-" & _subCat.ToString("000") & " " & _desc
                _catSubCode = _category.ToString("00") & _subCat.ToString("000")
                ' True when FormulaIn is True; otherwise MedicalFoodIn, False when it is not set.
                _isFormula = If(prodWithFoodCont.Item3.FormulaIn = True, True, prodWithFoodCont.Item3.MedicalFoodIn).GetValueOrDefault()
                _isValid = True
            Else
                ' The other fields are left as they were.
                _isValid = False
            End If

        End Sub

        ''' <summary>
        ''' The food rule of a formula is its container, as for undistributed food.
        ''' </summary>
        Public ReadOnly Property FoodRuleID As Guid
            Get
                Return ContainerID
            End Get
        End Property

        ''' <summary>
        ''' True when the issued or adjusted food's "CCSSS" code is this formula's.
        ''' </summary>
        Public Function IDMatches(ByVal catSubCatCode As String) As Boolean
            ' A Nothing argument gives False, and only the argument is trimmed before comparing.
            Return catSubCatCode IsNot Nothing AndAlso catSubCatCode.Trim() = Me.CatSubCatCode
        End Function

    End Class

    Private Class FormulaTotalsByPart
        Public PartID As Guid
        Public MaxQtyReturnable As Decimal
        Public IssuedQty As Decimal
        Public ReturnedQty As Decimal
        Public PConID As Guid
        Public IsFoster As Boolean
        Public PreviousReturn As Decimal
    End Class

End Class
