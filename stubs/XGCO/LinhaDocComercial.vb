' Stand-in for the ERP's document line, lot and serial-number objects (the ERP is a host program
' that is not rebuilt here).
Public Class LinhaDocComercial
    Public Property NumeroDaLinha As Integer
    Public Property TipoDeLinha As Integer
    Public Property Artigo As String = ""
    Public Property Descricao As String = ""
    Public Property Armazem As String = ""
    Public Property Unidade As String = ""
    Public Property Quantidade As Double
    Public Property QuantidadeOrigem As Double
    Public Property PrecoUnitario As Double
    Public Property PrecoUnitarioIntroduzido As Double
    Public Property TaxaDesconto As Double
    Public Property Desconto As String = ""
    Public Property TaxaIva As Double
    Public Property Factor As Double = 1
    Public Property Vendedor As String = ""
    Public Property MotivoIsencao As String = ""
    Public Property EcotaxaProcessada As Boolean
    Public Property Ordoc As String = ""
    Public Property Orserie As Integer
    Public Property Ornum As Long
    Public Property Orano As Integer
    Public Property LinhaOriginal As Integer
End Class

''' <summary>A lot movement of a document line.</summary>
Public Class LoteLinhaDocComercial
    Public ReadOnly Property Campos As New CamposLote
    Public Property QuantidadeMovimentada As Double
    Public Property NumeroLinhaDocComercial As Integer
End Class

Public Class CamposLote
    Public Property CodigoLote As String = ""
    Public Property Artigo As String = ""
    Public Property VossoLote As String = ""
    Public Property Armazem As String = ""
    Public Property DataEntrada As String = ""
    Public Property Fornecedor As String = ""
    Public Property DataValidade As String = ""
End Class

''' <summary>A serial number of a document line.</summary>
Public Class NumSerieLinhaDocComercial
    Public ReadOnly Property Campos As New CamposNumSerie
    Public Property NumeroLinhaDocComercial As Integer
    Public Property TipoDeLinha As Integer
End Class

Public Class CamposNumSerie
    Public Property Artigo As String = ""
    Public Property Armazem As String = ""
    Public Property Noserie As String = ""
End Class
