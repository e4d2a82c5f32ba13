''' <summary>
''' The purchases counterpart of DTQuavivoVendas: the same files and steps, with the A record's
''' third party a supplier and the documents' movement "C".
''' </summary>
Public Class DTQuavivoCompras
   Inherits DTQuavivoVendas

   Protected Overrides ReadOnly Property TipoTerceiro As Integer
      Get
         Return elveVo.IsiDocComHeader.EnumTipoTerceiro.Fornecedor
      End Get
   End Property

   Protected Overrides ReadOnly Property TipoMovimento As String
      Get
         Return "C"
      End Get
   End Property

End Class
