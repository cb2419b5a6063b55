''' <summary>
''' Pairs any value with a description; ToString returns the description, so list controls display
''' it.
''' </summary>
Public Class classMeuItemData
    Public pobjValor As Object
    Public pstrDescricao As String
    Public Sub New(ByVal aobjNovoValor As Object, ByVal astrNovaDescricao As String)
        pobjValor = aobjNovoValor
        pstrDescricao = astrNovaDescricao
    End Sub
    Public Overrides Function ToString() As String
        Return pstrDescricao
    End Function
End Class
