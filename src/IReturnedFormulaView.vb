' Binds the partial presenter class to its view by passing the interface below as the base class's
' type argument; the interface lists the calls and the current record that the view exposes.
Option Explicit On

Imports TALMEBEX.CSViewModule
Imports Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports Infrastructure.Common
Imports TALMEBEX

Partial Public Class ReturnedFormulaViewPresenter
  Inherits ClinicServicePresenter(Of IReturnedFormulaView)

End Class

Public Interface IReturnedFormulaView
  Sub BindData()
  Sub SetFocus()
  Sub PrepareToSave()
  Sub BindParticipantHeaderData()
  Sub PrepareToClose()
  Sub RemoveZeroQuantityReturns()
  Sub FindEBTundistributedFood(ByVal aFormula As cReturnedFormula, ByVal addrow As Boolean, ByVal part As cParticipant)
  ''' <summary>
  ''' Read-only, so callers get the view's current record through this interface but can't replace
  ''' it.
  ''' </summary>
  ReadOnly Property CurrentReturnedFormula As cReturnedFormula
End Interface
