Imports System.IO
Imports System.Xml.Serialization

Namespace Global.ProductConfiguration

    ''' <summary>
    ''' The product settings kept in HyperVManagementSuiteConfiguration.xml.
    ''' </summary>
    Public Class ProductConfig
        ''' <summary>
        ''' The folder of the program's data (settings, databases, logs).
        ''' </summary>
        Public Property CommonAppPath As String = String.Empty
    End Class

    ''' <summary>
    ''' Reads and writes ProductConfig from and to mGlob.ConfigurationFilePath.
    ''' </summary>
    Public Class ConfigurationManager

        Public Shared Property ProductConfig As New ProductConfig

        Public Shared Sub Deserialize()
            Using reader As New StreamReader(Hyper_V_Suite_Common.mGlob.ConfigurationFilePath)
                ProductConfig = CType(New XmlSerializer(GetType(ProductConfig)).Deserialize(reader), ProductConfig)
            End Using
        End Sub

        Public Shared Sub Serialize()
            Using writer As New StreamWriter(Hyper_V_Suite_Common.mGlob.ConfigurationFilePath)
                Call New XmlSerializer(GetType(ProductConfig)).Serialize(writer, ProductConfig)
            End Using
        End Sub

    End Class

End Namespace
