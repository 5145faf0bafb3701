Imports System.Data.OleDb

Namespace Pelvera.Hyper_V.UI
Partial Public Class pgEmailSettings
End Class
End Namespace
