' Declares string fields shared by this partial form class's other parts.
Namespace MMS
Partial Public Class MRP_PURA
    Inherits BaseForm

    Dim sTable As String = "@SJ_MMS800L"
    Dim sUpdateStr As String
    Dim sItemCode As String
    Dim sDocEntry As String

End Class
End Namespace
