Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Xunit

''' <summary>
''' Round-trips a new ProdutosDataSet through BinaryFormatter and checks that the copy keeps its
''' DataSetName and Namespace.
''' </summary>
Public Class ProdutosDataSetTests
    <Fact>
    Public Sub SerializedWithItsSchemaItKeepsItsNameAndNamespace()
        Dim stream As New MemoryStream()
        Dim formatter As New BinaryFormatter()
        formatter.Serialize(stream, New ProdutosDataSet())
        ' Deserialize reads from the current position, so the stream is rewound to 0 first.
        stream.Position = 0
        Dim copy As ProdutosDataSet = CType(formatter.Deserialize(stream), ProdutosDataSet)
        Assert.Equal("ProdutosDataSet", copy.DataSetName)
        Assert.Equal("http://tempuri.org/ProdutosDataSet.xsd", copy.Namespace)
    End Sub
End Class
