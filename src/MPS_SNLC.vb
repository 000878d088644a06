Imports SAPbouiCOM
Namespace MMS
''' <summary>
''' Imports SAPbouiCOM but declares no members that use it.
''' </summary>
Public Class MPS_SNLC

End Class
End Namespace
