' Declares the contract that every document data provider exposes to its caller. It carries
' connection settings for a source, for an XGCO target and for a database, plus document lists as
' DataTables and per-document operations. Per-document work goes through an IsiDocComercial
' object, while status calls take a plain string id.
Imports isiXGCOCore2017
Imports System.Data
Imports elveVo
Public Interface IDataProvider
    Property DataSource() As String
    Property InitialCatalog() As String
    Property Book() As String
    Property User() As String
    Property Password() As String

    Property XGCOPercWin() As String
    Property XGCOPercLog() As String
    Property XGCOEmpresa() As String
    Property XGCOLogin() As String
    Property XGCOPassword() As String
    Property XGCOLoginAlt() As String
    Property XGCOPasswordAlt() As String

    Property BDServer() As String
    Property BDDataBase() As String
    Property BDUser() As String
    Property BDPassword() As String

    Property DocumentosEquivalencias() As String()

    ReadOnly Property DocumentosParaImportar() As DataTable
    ReadOnly Property DocumentosTodos() As DataTable

    ''' <summary>
    ''' The IsiDocComercial returned here is the type that DocumentoPreProcessar, DocumentoImportar,
    ''' DocumentoPosProcessar and DocumentoCancelarProcessamento accept.
    ''' </summary>
    Function DocumentoParaImportar(docId As String) As IsiDocComercial
    Function DocumentoEmProcessamento(docId As String) As Result
    Function DocumentoCancelarProcessamento(isiDoc As IsiDocComercial) As Result
    Function DocumentoProcessado(docId As String) As Result
    Sub DocumentoPreProcessar(isiDoc As IsiDocComercial)
    Sub DocumentoImportar(isiDoc As IsiDocComercial)
    Sub DocumentoPosProcessar(isiDoc As IsiDocComercial)
    Function ConnectionsOpen() As Result
    Function ConnectionsClose() As Result
    Sub SysLog(texto As String, tipo As Logger.LogEntryType)

    ''' <summary>
    ''' The interface gives these eleven string parameters no meaning; their use is left to each
    ''' implementing class.
    ''' </summary>
    Property ExtraParam01() As String
    Property ExtraParam02() As String
    Property ExtraParam03() As String
    Property ExtraParam04() As String
    Property ExtraParam05() As String
    Property ExtraParam06() As String
    Property ExtraParam07() As String
    Property ExtraParam08() As String
    Property ExtraParam09() As String
    Property ExtraParam10() As String
    Property ExtraParam11() As String

End Interface
