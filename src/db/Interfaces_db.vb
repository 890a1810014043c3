' Declares a common data-access contract (insert, update, delete returning success flags; selects
' returning DataTables) and a one-value error enum.
Namespace db
Public Interface ICommonDBAccess

    Function Insert() As Boolean
    Function Update() As Boolean
    Function Delete() As Boolean
    Function SelectOne() As DataTable
    Function SelectAll() As DataTable
End Interface

Public Enum LLBLError
    AllOk
End Enum

End Namespace
