' Declares paging state: current page, page size, page count and total result count.
Namespace Pager

  Public Interface IPager
    Property PageIndex() As Integer
    Property PageSize() As Integer
    Property PageCount() As Integer
    Property ResultCount() As Integer
  End Interface
End Namespace
