Namespace HyperVSuiteDomainScanner
''' <summary>
''' Settings frmFindProgressDialog reads on its first activation: whether Cancel is enabled, whether
''' the second label shows, and the method it then calls on DataCollectorObject.
''' </summary>
Public Class FindProcessingDialog
    Public Property CancelButtonEnabled As Boolean = True
    Public Property CurrentProgressLabelVisible As Boolean
    Public Property CallBackProcedureName As String
    Public Property DataCollectorObject As Object
End Class
End Namespace
