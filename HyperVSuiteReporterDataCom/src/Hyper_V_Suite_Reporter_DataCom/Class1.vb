' Declares an empty public class with no members or behavior.
Imports System.Management
Imports Pelvera.Hyper_VSuite.Common


Namespace Hyper_V_Suite_Reporter_DataCom
Public Class Class1

End Class

End Namespace
