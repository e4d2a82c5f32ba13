''' <summary>
''' One line of an IsiDocComercial: what the providers read from their source and what
''' DocumentoComercial copies into the ERP document line.
''' </summary>
Public Class IsiDocComLine

    ''' <summary>
    ''' These are the values meant for TipoDeLinha. That property is an Integer, so it also accepts
    ''' values outside this enum.
    ''' </summary>
    Public Enum TipoDeLinhas
        Artigo = 1
        Extra = 2
    End Enum

    Public Property TipoDeLinha As Integer
    Public Property Armazem As String
    Public Property Artigo As String
    Public Property Descricao As String
    Public Property Unidade As String
    Public Property Quantidade As Double
    Public Property QuantidadeOriginal As Double
    Public Property PrecoUnitario As Double
    Public Property Desconto As String
    Public Property DescontoValor As Double
    Public Property TaxaDesconto As Double
    Public Property ValorDescontoLinha As Double
    Public Property TaxaIva As Double
    Public Property MotivoIsencao As String
    Public Property Factor As Double
    Public Property Vendedor As String
    Public Property Estado As Integer
    Public Property EcotaxaProcessada As Boolean

    ''' <summary>
    ''' These flags start False, like every Boolean property here. Unset strings start as Nothing
    ''' and numbers start at 0.
    ''' </summary>
    Public Property UseDefaultPrecoUnitario As Boolean
    Public Property UseDefaultDescricao As Boolean
    Public Property UseDefaultUnidade As Boolean
    Public Property UseDefaultTaxaIva As Boolean
    Public Property UseDefaultDesconto As Boolean

    Public Property NossoLote As String
    Public Property VossoLote As String
    ''' <summary>
    ''' The expiry date is stored as text. Nothing in this class parses or checks its format.
    ''' </summary>
    Public Property DataValidadeLote As String
    Public Property NumeroSerie As String

    Public Property OrDoc As String
    Public Property OrSerie As Integer
    Public Property OrNum As Integer
    Public Property OrAno As Integer
    Public Property LinhaOriginal As Integer
    Public Property LinhaRelacionada As Integer

    Public Property NumeroDaLinha As Integer
    Public Property NumeroDaLinhaIns As Integer
    Public Property NumeroOriginal As Integer
    Public Property LinhaDeContagem As Integer

    Public Property CaltaVoRolo As String
    Public Property CaltaVoLocal As String
    Public Property CaltaVoLocalDest As String

    Public Property StkUnEmbalagem As String
    Public Property StkUnTransporte As String
    Public Property StkFactorEmb As Double
    Public Property StkFactorTrp As Double
    Public Property StkArm As Double
    ''' <summary>
    ''' These are plain Integers with no enum attached. Their meaning comes from whatever code fills
    ''' them.
    ''' </summary>
    Public Property StkCtrlStock As Integer
    Public Property StkArtOuDesc As Integer

End Class

''' <summary>The state of a line read from a source: Estado1 is a read line.</summary>
Public Enum EstadoLinha
    ''' <summary>
    ''' The line's Estado property is an Integer, not EstadoLinha, so comparing it with Estado1 uses
    ''' the value 1.
    ''' </summary>
    Estado1 = 1
End Enum
