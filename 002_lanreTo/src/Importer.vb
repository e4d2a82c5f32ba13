' Turns a CustumerProviders value into a new concrete IDataProvider, so callers work only through
' the interface. Each call to Create builds a fresh instance and caches nothing. Any value not
' matched by a Case, including an integer cast to the enum outside 0–12, gets a DTEmpty provider
' instead of Nothing.
Imports elveVo
Imports isiXGCOCore2017
Public Class Importer

    ''' <summary>
    ''' The explicit numbers decide which provider an integer selects through a cast to this enum,
    ''' so renumbering a member changes that mapping.
    ''' </summary>
    Enum CustumerProviders

        GenericVendasBusiness = 0
        CaltaVoEncMateriaPrima = 1
        CaltaVoEncProducao = 2
        RsTaltevikCompras = 3
        TellelioComprasVendas = 4
        MobileBusiness = 5
        DraroFen = 6
        MeldenoSaft = 7
        MeldenoControl = 8
        DaltanorEncFromPrimavera = 9
        QuavivoVendas = 10
        QuavivoCompras = 11
        PelletraIAB = 12

    End Enum

    ''' <summary>
    ''' For example, a value of 12 selects DTPelletraInventario (class name differs from the member
    ''' name), and 13 falls through to DTEmpty.
    ''' </summary>
    Public Function Create(custprov As CustumerProviders) As IDataProvider
        Dim _ret As IDataProvider = Nothing

        Select Case custprov
            Case CustumerProviders.GenericVendasBusiness
                _ret = New DTGenericVendasBusiness()

            Case CustumerProviders.CaltaVoEncMateriaPrima
                _ret = New DTCaltavoEncMatPrima()

            Case CustumerProviders.CaltaVoEncProducao
                _ret = New DTCaltavoEncProducao

            Case CustumerProviders.RsTaltevikCompras
                _ret = New DTRSTaltevikCompras

            Case CustumerProviders.TellelioComprasVendas
                _ret = New DTTellelio

            Case CustumerProviders.MobileBusiness
                _ret = New DTIsiMobileBusiness

            Case CustumerProviders.DraroFen
                _ret = New DTDraroFen

            Case CustumerProviders.MeldenoSaft
                _ret = New DTMeldenoSaft

            Case CustumerProviders.MeldenoControl
                _ret = New DTMeldenoControl

            Case CustumerProviders.DaltanorEncFromPrimavera
                _ret = New DTDaltanorEncFromPrimavera

            Case CustumerProviders.QuavivoVendas
                _ret = New DTQuavivoVendas

            Case CustumerProviders.QuavivoCompras
                _ret = New DTQuavivoCompras

            Case CustumerProviders.PelletraIAB
                _ret = New DTPelletraInventario()

            ' Callers always receive a non-Nothing provider, even for an unknown value.
            Case Else
                _ret = New DTEmpty

        End Select

        Return _ret
    End Function

    Public Sub Dispose(ByRef dt As IDataProvider)

    End Sub

End Class
