''' <summary>
''' Drives the ERP's session and hands its document, line, lot and serial-number objects to the
''' callers, who use them late-bound.
''' </summary>
Public Class BaseXGCOApi

    Public Enum VersoesGestaoEmpresarial
        XGCO2017 = 0
        Ver2017 = 0
        Prj_2017 = 0
        seNominal2017 = 0
        v2014 = 1
        Lince2014 = 1
        Vs2008 = 2
        Vs90 = 2
        M4 = 4
        M8 = 8
    End Enum

    Public Enum NextOrigemDocumento
        None = 0
        NaoDefinida = 0
        NaoAplicavel = 1
        Preparacao = 2
        Finalizado = 3
        Manual = 4
        Api = 5
        Ficheiro = 6
        Interno = 7
        OrigemInternaVenda = 8
        Transferencias = 9
        Transportes = 10
        Next_Importacao_SAFT = 11
    End Enum

    Public Enum NextTiposLinha
        Movimento = 1
        Informativo = 2
        ImpressaoDFZ = 3
    End Enum

    Public Enum EnumTipoPreco
        PorDefeito = 0
    End Enum

    Public Enum SimNao
        Nao = 0
    End Enum

End Class
