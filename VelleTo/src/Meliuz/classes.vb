' Plain data holders for affiliate identifiers and product categories, with every value stored as
' a string.
Namespace Meliuz

Public Class Affiliate
    #Region "Declares Variables"
    Public Property order_id As String
    Public partner_id, branch_id, employee_id As String
    Public Property terminal_id As String
    #End Region
End Class

Public Class Category
    #Region "Declares Variables"
    Public Property category_id As String
    Public Property category_name As String
    #End Region
End Class

End Namespace
