''' <summary>
''' Shares the PVPO document type text as a module constant, usable anywhere without qualification.
''' </summary>
Module modPVC
 Public Const PVC_ORDER_DOC_TYPE As String = "PVPO"
End Module
