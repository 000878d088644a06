Namespace MMS
''' <summary>
''' Has no members, so instances carry neither state nor behaviour.
''' </summary>
Public Class MPS_BTLC

End Class
End Namespace
