' Imports the importer's data types and the database and logging helpers used to move reading
' documents into the management system. The class implements IDataProvider: it lists pending
' documents, builds one IsiDocComercial per id from the stored reading rows, creates any missing
' customer, supplier or article from base records, maps the origin document type to a destination
' type through the equivalence list, and inserts the document through DocumentoComercial. State is
' shared through fields: mDocToImport must be loaded by reading DocumentosParaImportar before any
' id lookup, mDocsEquival comes from the DocumentosEquivalencias setter, mApiXGCO and mSysLog come
' from ConnectionsOpen, and mDocCom is created by DocumentoPreProcessar and later used by
' DocumentoImportar and DocumentoCancelarProcessamento. Results are returned as Result values or
' written into the document's Res, and exceptions are caught and turned into error messages,
' except where a method has no Try block.
Imports elveVo
Imports isiXGCOCore2017

Public Class DTTellelio
    Implements IDataProvider
    ''' <summary>
    ''' Message templates for String.Format. Each {n} placeholder is replaced in order by the
    ''' arguments given at the call. errDocIdInvalido is the error used whenever an id is not found
    ''' in mDocToImport.
    ''' </summary>
    Private Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Private Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    Private Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Private Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Private Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Private Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Private Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Private Const errNoStkNoArmazem As String = "Não existe quantidade suficiente no armazém para os artigos:"
    Private Const errNoStkNoArtigo As String = "{0} necessita de {1} existem {2} no armazem {3}. "
    Private Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

    Private Const ParametrosArmazemOrigem As String = "001"
    Private Const ParametrosArmazemDestino As String = "002"
    Private Const ParametrosTransTipoDoc As String = "TRF"
    Private Const ParametrosTransSerie As Integer = 1
    Private Const ParametrosTransSector As String = "ANS"

    ''' <summary>
    ''' mDataSource, mBook, mUser and mPassword become the "Source" connection in ConnectionsOpen,
    ''' while the BD* fields become the main database connection held by GcHlpDb.
    ''' </summary>
    Dim mBook As String
    Dim mDataSource As String
    Dim mInitialCatalog As String
    Dim mUser As String
    Dim mPassword As String
    Dim mBDServer As String
    Dim mBDDataBase As String
    Dim mBDUser As String
    Dim mBDPassword As String
    Dim mXGCOPercWin As String
    Dim mXGCOPercLog As String
    Dim mXGCOEmpresa As String
    Dim mXGCOLogin As String
    Dim mXGCOPassword As String
    Dim mXGCOLoginAlt As String
    Dim mXGCOPasswordAlt As String
    ''' <summary>
    ''' Roles of the extra parameters, as used below. 01 and 02 are split on ';' for the
    ''' pending-document query, and 09 is passed to that query as well. 03 is the warehouse for
    ''' every line. 05 and 06 are the base customer and supplier codes. 07 and 08 are the base sales
    ''' and purchase article codes. 10 holds "lote,sector" pairs. 11 selects M4 or M8.
    ''' </summary>
    Dim mExtraParam01 As String
    Dim mExtraParam02 As String
    Dim mExtraParam03 As String
    Dim mExtraParam04 As String
    Dim mExtraParam05 As String
    Dim mExtraParam06 As String
    Dim mExtraParam07 As String
    Dim mExtraParam08 As String
    Dim mExtraParam09 As String
    Dim mExtraParam10 As String
    Dim mExtraParam11 As String
    ''' <summary>
    ''' Created once by ApiInicializar and reused on later opens. ApiFinalizar calls Terminar on it,
    ''' so ConnectionsClose needs a prior ConnectionsOpen.
    ''' </summary>
    Dim mApiXGCO As BaseXGCOApi
    'Tabela de documentos para importar de momento é independente da origem
    '(ver implementação dos diferentes projectos)
    Dim mDocToImport As DataTable 'DataTable com definição dos documentos a importar 
    ''' <summary>
    ''' Rebuilt by the DocumentosEquivalencias setter and cleared by ConnectionsClose.
    ''' DocComercialBuildHeader takes the first entry whose origin type, series and sector match.
    ''' </summary>
    Dim mDocsEquival As New List(Of IsiDocComKeyPar) 'Lista de Doctos de Equivalência para efectuar a importação (Origem/Destino)
    ''' <summary>
    ''' A new instance is created at the start of each DocumentoPreProcessar call, so
    ''' DocumentoImportar and DocumentoCancelarProcessamento act through the instance from the
    ''' latest pre-processing.
    ''' </summary>
    Dim mDocCom As DocumentoComercial = Nothing
    ''' <summary>
    ''' Declared As Object, so the .Cab and .Cliente accesses in DocComercialBuildHeader are
    ''' late-bound. When it is set, header fields are copied from it, and
    ''' LibertarEstruturasEntreDocumentos releases it and sets it back to Nothing.
    ''' </summary>
    Dim mDocOriginal As Object 'Documento {Vendas/Producao} Original 
    ''' <summary>
    ''' Passed to InsertFromIsiDoc with each document, then cleared and disposed between documents.
    ''' </summary>
    Dim mDocOriginalLines As DataTable 'Linhas do Documento {Vendas/Producao} Original 
    ''' <summary>
    ''' When it holds rows, cancelling a document also deletes the free header fields of the created
    ''' document.
    ''' </summary>
    Dim mDocOriginalCpLiv As DataTable 'Campos Livres do Cabeçalho do Documento {Vendas/Producao} Original (Best Seller)
    Dim mAlterouLinhasOriginal As Boolean = False 'Indica se alterou as linhas do documento original
    ''' <summary>
    ''' Created in ConnectionsOpen. SysLog dereferences it directly, so logging needs an open
    ''' connection first.
    ''' </summary>
    Private mSysLog As isiXGCOCore2017.Logger = Nothing
#Region "Propriedades"
    ''' <summary>
    ''' Plain stored settings. Each property only keeps its value for later use by ConnectionsOpen,
    ''' the queries and the validation methods.
    ''' </summary>
    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
            Return mExtraParam01
        End Get
        Set(value As String)
            mExtraParam01 = value
        End Set
    End Property
    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
            Return mExtraParam02
        End Get
        Set(value As String)
            mExtraParam02 = value
        End Set
    End Property
    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
            Return mExtraParam03
        End Get
        Set(value As String)
            mExtraParam03 = value
        End Set
    End Property
    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
            Return mExtraParam04
        End Get
        Set(value As String)
            mExtraParam04 = value
        End Set
    End Property
    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
            Return mExtraParam05
        End Get
        Set(value As String)
            mExtraParam05 = value
        End Set
    End Property
    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
            Return mExtraParam06
        End Get
        Set(value As String)
            mExtraParam06 = value
        End Set
    End Property
    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
            Return mExtraParam07
        End Get
        Set(value As String)
            mExtraParam07 = value
        End Set
    End Property

    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
            Return mExtraParam08
        End Get
        Set(value As String)
            mExtraParam08 = value
        End Set
    End Property
    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
            Return mExtraParam09
        End Get
        Set(value As String)
            mExtraParam09 = value
        End Set
    End Property
    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
            Return mExtraParam10
        End Get
        Set(value As String)
            mExtraParam10 = value
        End Set
    End Property
    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
            Return mExtraParam11
        End Get
        Set(value As String)
            mExtraParam11 = value
        End Set
    End Property
    Public Property Book As String Implements IDataProvider.Book
        Get
            Return mBook
        End Get
        Set(value As String)
            mBook = value
        End Set
    End Property

    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Return mDataSource
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property


    ''' <summary>
    ''' Always returns Nothing. This provider exposes only the pending list through
    ''' DocumentosParaImportar.
    ''' </summary>
    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Return Nothing
        End Get
    End Property

    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get
            Return mInitialCatalog
        End Get
        Set(value As String)
            mInitialCatalog = value
        End Set
    End Property

    Public Property Password As String Implements IDataProvider.Password
        Get
            Return mPassword
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property

    Public Property User As String Implements IDataProvider.User
        Get
            Return mUser
        End Get
        Set(value As String)
            mUser = value
        End Set
    End Property

    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Return mXGCOPercWin
        End Get
        Set(value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Return mXGCOPercLog
        End Get
        Set(value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Return mXGCOEmpresa
        End Get
        Set(value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Return mXGCOLogin
        End Get
        Set(value As String)
            mXGCOLogin = value
        End Set
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
            Return mXGCOPassword
        End Get
        Set(value As String)
            mXGCOPassword = value
        End Set
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Return mXGCOLoginAlt
        End Get
        Set(value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Return mXGCOPasswordAlt
        End Get
        Set(value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property

    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
            Return mBDServer
        End Get
        Set(value As String)
            mBDServer = value
        End Set
    End Property

    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Return mBDDataBase
        End Get
        Set(value As String)
            mBDDataBase = value
        End Set
    End Property

    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
            Return mBDUser
        End Get
        Set(value As String)
            mBDUser = value
        End Set
    End Property

    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Return mBDPassword
        End Get
        Set(value As String)
            mBDPassword = value
        End Set
    End Property

    ''' <summary>
    ''' The getter always returns Nothing. The setter parses text sets of the form
    ''' "type,series,sector,direction;type,series,sector,finish,print,accounting". For example,
    ''' "FT,1,,E;TRF,2,ANS,S,N,S" gives origin FT/1/""/E and destination TRF/2/ANS with Finaliza and
    ''' GeraMovContabilisticos set and Imprime left False.
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Return Nothing
        End Get
        Set(value As String())
            Dim stA() As String
            Dim stD() As String
            Dim i As Integer = 0
            Dim k As IsiDocComKeyPar = Nothing

            ' Previous sets are discarded, so each assignment fully replaces the equivalence list.
            mDocsEquival.Clear()
            ' Reading starts at index 1, so value(0) is never parsed, and empty strings are
            ' skipped. There is no Try block, so a malformed set throws to whoever assigns the
            ' property.
            For i = 1 To value.Length - 1
                Dim st As String = value(i)
                If st = "" Then Continue For
                stA = st.Split(";")
                ' Exactly one ';' is required to split origin from destination. The error names
                ' the set index i.
                If stA.Length <> 2 Then
                    Throw New Exception("Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                End If
                stD = stA(0).Split(",")
                Dim stD1() As String = stA(1).Split(",")
                ' The origin part needs exactly four comma fields and the destination part exactly
                ' six. Any other count throws with the set number.
                If stD.Length <> 4 Then
                    Throw New Exception("Documento origem do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                End If
                If stD1.Length <> 6 Then
                    Throw New Exception("Documento destino do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                End If
                k = New IsiDocComKeyPar
                k.Origem.TipoDocumento = stD(0).Trim.ToUpper
                ' An empty series becomes 0. Type, sector and direction are trimmed and
                ' upper-cased so that later comparisons ignore case.
                k.Origem.Serie = IIf(stD(1).Trim = "", 0, stD(1).Trim)
                k.Origem.Sector = stD(2).Trim.ToUpper
                k.Origem.DirecaoMovimento = stD(3).ToUpper.Trim
                k.Destino.TipoDocumento = stD1(0).Trim.ToUpper
                k.Destino.Serie = IIf(stD1(1).Trim = "", 0, stD1(1).Trim)
                k.Destino.Sector = stD1(2).Trim.ToUpper
                ' Only "S", after trimming and upper-casing, turns a destination flag on. Any
                ' other text leaves the flag at its default.
                If stD1(3).Trim.ToUpper = "S" Then
                    k.Destino.Finaliza = True
                End If
                If stD1(4).Trim.ToUpper = "S" Then
                    k.Destino.Imprime = True
                End If
                If stD1(5).Trim.ToUpper = "S" Then
                    k.Destino.GeraMovContabilisticos = True
                End If
                mDocsEquival.Add(k)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Every read queries again and replaces mDocToImport. If any step throws, the result is an
    ''' empty table with the expected columns, so a failed query shows up as no pending documents
    ''' instead of an error.
    ''' </summary>
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Try
                GcHlpDb.TellelioCriarHistoricoDocumentos()
                ' The two parameters are split on ';' into arrays for the query. If either
                ' parameter is Nothing, Split throws and the empty-table fallback is used.
                Dim param1() As String = mExtraParam01.Split(";")
                Dim param2() As String = mExtraParam02.Split(";")
                mDocToImport = GcHlpDb.TellelioDocumentosParaImportar(param1, param2, mExtraParam09)
            Catch ex As Exception
                mDocToImport = BuildDocumentsList()
            End Try
            Return mDocToImport
        End Get
    End Property
    ''' <summary>
    ''' Marks the row as Importando in the in-memory table only. No database state is written here.
    ''' </summary>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim res As New Result(Result.EnumResultType.Ok)
        Dim rw As DataRow = Nothing
        Try
            rw = DocToImportFindById(id)
            If Not IsNothing(rw) Then
                rw("Estado") = GcHlpDb.EstadoLeitura.Importando
            Else
                res.Tipo = Result.EnumResultType.Erro
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If
        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem + vbCrLf + ex.InnerException.Message
            End If
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Builds the transfer object for one pending id: it fills the header from the interface row
    ''' and the lines from the stored readings, and reports any problem through isiDoc.Res instead
    ''' of throwing.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As IsiDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim isiDoc As New IsiDocComercial
        Dim r As New Result(Result.EnumResultType.Ok)
        Dim row As DataRow = Nothing
        Try
            row = DocToImportFindById(id)
            ' A missing id sets an error result; only a found row fills the header.
            If IsNothing(row) Then
                'Erro!
                r.Tipo = Result.EnumResultType.Erro
                r.Mensagem = String.Format(errDocIdInvalido, id)
            End If
            'Construir o cabeçalho -> extrair do Documento Original
            isiDoc.Header.ExternalId = id
            If r.Tipo = Result.EnumResultType.Ok Then
                ' The date is the first ten characters of DataSync's text form. A shorter value
                ' makes Substring throw, which is reported through the Catch.
                isiDoc.Header.Data = row.Item("DataSync").ToString.Substring(0, 10)
                isiDoc.Header.NossoNoDocumento = row.Item("DocOrNumero")
            End If
            'Construir as linhas
            If r.Tipo = Result.EnumResultType.Ok Then
                ' Fills isiDoc.Lines and, from the first reading row, also sets the header
                ' Terceiro (still prefixed) and TipoTerceiro.
                r = CustFile_GetLines(row.Item("DocOrTipo").ToString, row.Item("DocOrSerie").ToString, row.Item("DocOrNumero").ToString, row.Item("DescontoLinhas").ToString, isiDoc)
            End If
            ' A document with no lines is an error even when reading succeeded. The message lists
            ' type, series and number separated by " / ".
            If r.Tipo = Result.EnumResultType.Ok AndAlso isiDoc.Lines.Count = 0 Then
                r.Tipo = Result.EnumResultType.Erro
                r.Mensagem = String.Format(errNoValidLines, row.Item("DocOrTipo").ToString + " / " + row.Item("DocOrSerie").ToString + " / " + row.Item("DocOrNumero").ToString + " / ")
            End If
        Catch ex As Exception
            r.Tipo = Result.EnumResultType.Erro
            r.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                r.Mensagem = r.Mensagem + vbCrLf + ex.InnerException.Message
            End If
        End Try
        ' The result is always copied into isiDoc.Res. Callers must check Res, since this method
        ' never throws.
        isiDoc.Res.Tipo = r.Tipo
        isiDoc.Res.Mensagem = r.Mensagem
        isiDoc.Res.Erro = r.Erro
        Return isiDoc
    End Function
    ''' <summary>
    ''' Requires that DocumentoImportar has already stored the destination keys in the row. It
    ''' writes state 1 with the origin and destination keys to the database, then marks the row
    ''' Importado. There is no Try block, so database errors propagate.
    ''' </summary>
    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim rw As DataRow = Nothing
        Dim r As New Result(Result.EnumResultType.Ok)

        rw = DocToImportFindById(id)
        If Not IsNothing(rw) Then
            GcHlpDb.TellelioDocumentoSetEstado(rw.Item("DocOrTipo").ToString, rw.Item("DocOrSerie").ToString, rw.Item("DocOrNumero").ToString, 1, rw.Item("DocDtTipo").ToString, rw.Item("DocDtSerie").ToString, rw.Item("DocDtAno").ToString, rw.Item("DocDtNumero").ToString)
            rw.Item("Estado") = GcHlpDb.EstadoLeitura.Importado 'Alterou o estado do documento no datatable
        Else
            r.Tipo = Result.EnumResultType.Erro
            r.Mensagem = String.Format(errDocIdInvalido, id)
        End If
        Return r
    End Function
    Public Sub DocumentoPreProcessar(doc As IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Dim r As New Result(Result.EnumResultType.Ok)
        Dim isVenda As Boolean

        Try
            ' Created before the Nothing check, so even a call with no document leaves a
            ' DocumentoComercial for the later import and cancel steps.
            mDocCom = New DocumentoComercial(mApiXGCO)
            If IsNothing(doc) Then Exit Sub
            'Efectuar as validações necessárias
            'Validar criação dos terceiros e artigos baseados nas tabelas criadas na API
            isVenda = (doc.Header.Terceiro.Substring(0, 1).ToUpper = "C")
            r = CustFile_ValidarTerceiro(doc.Header)
            If r.Tipo = Result.EnumResultType.Ok Then
                ' Validation stops at the first line that fails. Articles already created for
                ' earlier lines stay in the database.
                For Each ln As IsiDocComLine In doc.Lines
                    r = CustFile_ValidarArtigos(isVenda, ln)
                    If r.Tipo <> Result.EnumResultType.Ok Then
                        doc.Res.Tipo = r.Tipo
                        doc.Res.Mensagem = r.Mensagem
                        Exit For
                    End If
                Next
            Else
                doc.Res.Tipo = r.Tipo
                doc.Res.Mensagem = r.Mensagem
            End If
        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.Erro
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem = doc.Res.Mensagem + vbCrLf + ex.InnerException.Message
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Turns the prepared document into a real one: it builds the header from the equivalences,
    ''' fixes the per-line default flags, inserts the document, and records the destination keys in
    ''' the interface row.
    ''' </summary>
    Public Sub DocumentoImportar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoImportar
        Dim r As New Result(Result.EnumResultType.Ok)
        Try
            'Criar um documento
            'Cabeçalho
            r = DocComercialBuildHeader(isiDoc)
            ' Runs even if the header failed. Price, description and discount keep the values read
            ' from the file, while VAT and unit fall back to defaults. Lots are cleared only after
            ' DocComercialBuildHeader has already used the first line's NossoLote to choose the
            ' sector.
            For Each ln As IsiDocComLine In isiDoc.Lines
                ln.UseDefaultDesconto = False
                ln.UseDefaultDescricao = False
                ln.UseDefaultPrecoUnitario = False
                ln.UseDefaultTaxaIva = True
                ln.UseDefaultUnidade = True
                ln.NossoLote = ""
                ln.VossoLote = ""
            Next
            If r.Tipo = Result.EnumResultType.Ok Then
                'Inserir um documento nas tabelas a partir do objecto isiDoc
                'Nas fases iniciais temos isiDoc e docOriginal
                'O objecto isiDoc foi preenchido ao nível da Base de Dados
                'Eventuais alterações devem ser feitas neste módulo (programação de XGCO BUS Objects)
                r = mDocCom.InsertFromIsiDoc(isiDoc, mDocOriginalLines)
            End If
            If r.Tipo = Result.EnumResultType.Ok Then
                'Update Interface Table
                Dim row As DataRow = DocToImportFindById(isiDoc.Header.ExternalId)
                row.Item("DocDtTipo") = isiDoc.Header.TipoDocumento
                row.Item("DocDtSerie") = isiDoc.Header.Serie.ToString
                row.Item("DocDtNumero") = isiDoc.Header.NossoNoDocumento.ToString
                row.Item("DocDtAno") = isiDoc.Header.Ano.ToString
            End If
        Catch ex As Exception
            r.Tipo = Result.EnumResultType.Erro
            r.Mensagem = "DocumentoImportar Erro: " + ex.Message
            If Not IsNothing(ex.InnerException) Then
                r.Mensagem = r.Mensagem + vbCrLf + ex.InnerException.Message
            End If
        End Try
        isiDoc.Res.Tipo = r.Tipo
        isiDoc.Res.Mensagem = r.Mensagem
    End Sub

    ''' <summary>
    ''' Only frees per-document structures. The returned Result is ignored, and isiDoc.Res changes
    ''' only if an exception is thrown.
    ''' </summary>
    Public Sub DocumentoPosProcessar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim r As New Result(Result.EnumResultType.Ok)
        Try
            'Libertar estruturas entre execuções a cada documento processado
            r = LibertarEstruturasEntreDocumentos()
        Catch ex As Exception
            isiDoc.Res.Tipo = Result.EnumResultType.Erro
            isiDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                isiDoc.Res.Mensagem = isiDoc.Res.Mensagem + vbCrLf + ex.InnerException.Message
            End If
        End Try
    End Sub

    Public Function DocumentoCancelarProcessamento(isiDoc As IsiDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim r As New Result(Result.EnumResultType.Ok)
        Dim row As DataRow = Nothing

        Try
            ' The created document is deleted only when it has a non-zero number and the header
            ' says it was created, so a failure before insertion leaves nothing to delete.
            If isiDoc.Header.NossoNoDocumento <> 0 AndAlso
                isiDoc.Header.CriouDocumento Then
                'Caso o Documento tenha sido criado...
                With isiDoc.Header
                    r = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If
            'Campos Livres
            If Not IsNothing(mDocOriginalCpLiv) AndAlso mDocOriginalCpLiv.Rows.Count > 0 Then
                r = GcHlpDb.DocGcCabCpLivresDel(isiDoc.Header.TipoDocumento, isiDoc.Header.NossoNoDocumento, isiDoc.Header.Serie, isiDoc.Header.Ano)
            End If
            ' Puts the row back to Obtido in the in-memory table. A missing id gives an error
            ' result.
            row = DocToImportFindById(isiDoc.Header.ExternalId)
            If Not IsNothing(row) Then
                row.Item("Estado") = GcHlpDb.EstadoLeitura.Obtido
            Else
                r.Tipo = Result.EnumResultType.Erro
                r.Mensagem = String.Format(errDocIdInvalido, isiDoc.Header.ExternalId)
            End If
            'Libertar estruturas entre execuções a cada documento processado
            LibertarEstruturasEntreDocumentos()
        Catch ex As Exception
            r.Tipo = Result.EnumResultType.Erro
            r.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                r.Mensagem = r.Mensagem + vbCrLf + ex.InnerException.Message
            End If
        End Try
        Return r
    End Function

    '--------------------------------------------------------------------------------------------------------------
    '- Connections
    '--------------------------------------------------------------------------------------------------------------
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        ' The connection settings are assigned to members of GcHlpDb, accessed through its name,
        ' so the helper's queries use them after this point.
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword
        'Desta forma já pode atacar várias BD's, uma GC e outras "Source"
        GcHlpDb.mDbServerSource = mDataSource
        GcHlpDb.mDbDataBaseSource = mBook
        GcHlpDb.mDbUserIdSource = mUser
        GcHlpDb.mDbPasswordSource = mPassword
        'verificação da versão da API a abrir
        If mExtraParam11.ToUpper = "M4" Then
            GcHlpDb.mModulo = "M4"
        ElseIf mExtraParam11.ToUpper = "M8" Then
            GcHlpDb.mModulo = "M8"
        End If
        ' A backslash is added only when missing, so "C:\Logs" and "C:\Logs\" both give
        ' "C:\Logs\isiBatchImporter.TXT".
        GcHlpDb.mLogFile = IIf(Right(mXGCOPercLog, 1) = "\", mXGCOPercLog, mXGCOPercLog + "\") & "isiBatchImporter.TXT"
        ' Must come after the fields above, because the logger's connection string is built from
        ' them.
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString,
                             "Tellelio",
                             "Sistema")
        ' The result of opening the management API is the result of the whole connect call.
        Return ApiInicializar()
    End Function
    ''' <summary>
    ''' Clears the equivalences, so the DocumentosEquivalencias setter must run again after
    ''' reconnecting.
    ''' </summary>
    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        If Not IsNothing(mDocsEquival) Then
            mDocsEquival.Clear()
        End If
        Return ApiFinalizar()
    End Function
    ''' <summary>
    ''' Writes through the logger created in ConnectionsOpen, passing True as the third argument of
    ''' WriteEntry.
    ''' </summary>
    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub
    ''' <summary>
    ''' Empty fallback table with the columns the pending list is expected to have. Estado is typed
    ''' Integer to hold EstadoLeitura values.
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim dt As New DataTable
        With dt.Columns
            .Add("ID", GetType(String))
            .Add("FileName", GetType(String))
            .Add("Terminal", GetType(String))
            .Add("DataSync", GetType(String))
            .Add("Terceiro", GetType(String))
            .Add("TerceiroNome", GetType(String))
            .Add("DocOrTipo", GetType(String))
            .Add("DocOrSerie", GetType(String))
            .Add("DocOrNumero", GetType(String))
            .Add("DocOrAno", GetType(String))
            .Add("Estado", GetType(Integer))
        End With
        Return dt
    End Function
#End Region


#Region "Importacao - Doc Comercial - Cabecalho"
    ''' <summary>
    ''' Sets the destination header through the equivalence matching the origin row. When an
    ''' original document object is present it copies that document's header; otherwise it fills
    ''' fixed values and third-party data.
    ''' </summary>
    Private Function DocComercialBuildHeader(isiDoc As IsiDocComercial) As Result
        Dim res As New Result(Result.EnumResultType.Ok)
        Dim dp As IsiDocComKeyPar = Nothing
        Dim tpDocOrgP1 As String = String.Empty
        Dim tpSerieOrgP2 As Integer = 0
        Dim tpDocOrgP3 As String = String.Empty
        Dim dtTerc As DataTable = Nothing
        Dim rwTerc As DataRow = Nothing

        Try
            ' The origin type is trimmed and upper-cased to match the parsed equivalences. The
            ' series text is assigned to an Integer variable. If no row is found, the type stays
            ' empty and the series stays 0.
            Dim row As DataRow = DocToImportFindById(isiDoc.Header.ExternalId)
            If Not IsNothing(row) Then
                tpDocOrgP1 = row.Item("DocOrTipo").ToString.ToUpper.Trim
                tpSerieOrgP2 = row.Item("DocOrSerie").ToString
                ' The origin sector is always empty here, so only equivalences defined with an
                ' empty origin sector can match. For example, row " ft "/"1" matches only the set
                ' "FT,1,,...".
                tpDocOrgP3 = ""
            End If
            dp = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = tpDocOrgP1 AndAlso
                                               x.Origem.Serie = tpSerieOrgP2 AndAlso
                                               x.Origem.Sector = tpDocOrgP3)
            If IsNothing(dp) Then
                res.Tipo = Result.EnumResultType.Erro
                res.Mensagem = String.Format(errNoEqvParaDoc, isiDoc.Header.ExternalId)
                ' Leaves the Try with the error. The header stays unchanged and the error is
                ' returned.
                Exit Try
            End If
            With isiDoc.Header
                ' External numbering is switched on for every imported document.
                .NumeracaoExterna = True
                .TipoDocumento = dp.Destino.TipoDocumento
                .Serie = dp.Destino.Serie
                .Sector = ""
                ' A destination sector in the equivalence takes priority. Otherwise the sector
                ' comes from mExtraParam10 pairs such as "A1,ANS;B2,XYZ": a first line with
                ' NossoLote "B2" gives sector "XYZ". This needs at least one line, which
                ' DocumentoParaImportar ensures.
                If dp.Destino.Sector.Length > 0 Then
                    .Sector = dp.Destino.Sector
                Else
                    Dim arrKeys() As String = mExtraParam10.Split(";")
                    For i10 As Integer = 0 To arrKeys.Length - 1
                        If arrKeys(i10).Length > 0 Then
                            Dim arrKey() As String = arrKeys(i10).Split(",")
                            If arrKey(0).Trim = isiDoc.Lines(0).NossoLote.Trim Then
                                .Sector = arrKey(1).Trim
                                Exit For
                            End If
                        End If
                    Next
                    ' When no pair matches, the error is recorded, but the rest of the header is
                    ' still filled before returning.
                    If .Sector = "" Then
                        res.Tipo = Result.EnumResultType.Erro
                        res.Mensagem = String.Format("Não foi encontrado sector para o documento {0}.", isiDoc.Header.ExternalId)
                    End If
                End If
                .Finaliza = dp.Destino.Finaliza
                .GeraMovContabilistico = dp.Destino.GeraMovContabilisticos
                .Origem = BaseXGCOApi.NextOrigemDocumento.Manual
                '_______________________________________________________________________________________________
                'DADOS FIXOS DO CABECALHO (DEPENDENTE DO NEGOCIO DO Cliente)
                If isiDoc.DocsOriginais.Count > 0 Then
                    If Not IsNothing(mDocOriginal) Then
                        .CodigoPostalDescarga = mDocOriginal.Cab.CodigoPostalDescarga
                        .MoradaDescarga = mDocOriginal.Cab.MoradaDescarga
                        .LocalDescarga = mDocOriginal.Cab.LocalDescarga
                        .PaisDescarga = mDocOriginal.Cab.PaisDescarga
                        .Observacoes = mDocOriginal.Cab.Observacoes
                        .OndeCobrar = mDocOriginal.Cab.OndeCobrar
                        .OndeEntregarDoc = mDocOriginal.Cab.OndeEntregarDoc
                        .OndeEnviarDoc = mDocOriginal.Cab.OndeEnviarDoc
                        .TipoTerceiro = mDocOriginal.Cab.TipoTerceiro
                        .Moeda = mDocOriginal.Cab.Moeda
                        .RegimeIva = mDocOriginal.Cliente.REGIVA
                        .VossoNoDocumento = mDocOriginal.Cab.VossoNoDocumento
                        .DescontoCabecalho = mDocOriginal.Cab.DescontoCabecalho
                        .Vendedor = mDocOriginal.Cab.Vendedor
                        .NumeroContribuinte = mDocOriginal.Cab.NumeroContribuinte
                        'Se a Carga estiver vazia usar a data actual 
                        If mDocOriginal.Cab.DataCarga = "" Then
                            ' With no load date, the load moment is now plus 30 minutes, formatted
                            ' dd-MM-yyyy. After 23:30 this gives the next day's date.
                            .DataCarga = DateAdd("n", 30, Now).ToString("dd-MM-yyyy")
                            ' When the original has no load date, the load moment is now plus 30
                            ' minutes.
                            .HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")
                        Else
                            .DataCarga = mDocOriginal.Cab.DataCarga
                            .HoraCarga = mDocOriginal.Cab.HoraCarga
                        End If
                        .IVAIncluido = mDocOriginal.Cab.IvaIncluido
                        .Matricula = mDocOriginal.Cab.Matricula
                        .MatriculaReboque = mDocOriginal.Cab.MatriculaReboque
                        .MeioDeTransporte = mDocOriginal.Cab.MeioDeTransporte
                        .ModoExpedicao = mDocOriginal.Cab.ModoExpedicao
                        .TipoPreco = mDocOriginal.Cab.TipoPreco
                        .Processo = mDocOriginal.Cab.Processo
                    End If
                Else
                    'Não tem doc original de referência, seguir as informações do terceiro dos campos extra
                    If .TipoTerceiro = IsiDocComHeader.EnumTipoTerceiro.Fornecedor Then
                        dtTerc = GcHlpDb.FornecedoresGenericQuery("CODIGO='" + SqlTexto(.Terceiro) + "'", "", GcHlpDb.Atributos.All)
                        If dtTerc.Rows.Count > 0 Then
                            rwTerc = dtTerc.Rows(0)
                            Dim sdesconto As String = rwTerc.Item("DESCCOM")
                            ' TryParse writes the parsed value or 0 straight into the header. The
                            ' assignment from the row's DescontoCab below then replaces it, so the
                            ' final discount is DescontoCab, or 0 when it is null.
                            If Not Double.TryParse(sdesconto, .DescontoCabecalho) Then
                                .DescontoCabecalho = 0
                            End If
                            .NumeroContribuinte = rwTerc.Item("NCONTRIB")

                            .DescontoCabecalho = GcHlpDb.NotNull(Of Object)(row.Item("DescontoCab"), 0)
                        End If
                    ElseIf .TipoTerceiro = IsiDocComHeader.EnumTipoTerceiro.Cliente Then
                        dtTerc = GcHlpDb.ClientesGenericQuery("CODIGO='" + SqlTexto(.Terceiro) + "'", "", GcHlpDb.Atributos.All)
                        If dtTerc.Rows.Count > 0 Then
                            rwTerc = dtTerc.Rows(0)
                            Dim sdesconto As String = rwTerc.Item("DESCCOMP")
                            If Not Double.TryParse(sdesconto, .DescontoCabecalho) Then
                                .DescontoCabecalho = 0
                            End If
                            .Vendedor = rwTerc.Item("VENDEDOR")
                            .NumeroContribuinte = rwTerc.Item("NCONTRIB")

                            .DescontoCabecalho = GcHlpDb.NotNull(Of Object)(row.Item("DescontoCab"), 0)
                        End If
                    End If
                    'CAB
                    .DataCarga = .Data
                    .HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")
                    .TipoPreco = GcHlpDb.GcEnumTipoPreco.PrecoBase
                    .Moeda = "EUR"
                    .IVAIncluido = 0
                End If
            End With
        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem + vbCrLf + ex.InnerException.Message
            End If
        End Try

        Return res
    End Function
#End Region

#Region "Validação dos Dados"
    ''' <summary>
    ''' Makes sure the document's customer or supplier exists, creating it from a base record when
    ''' missing, and leaves the stripped code in the header.
    ''' </summary>
    Public Function CustFile_ValidarTerceiro(docheader As IsiDocComHeader) As Result
        Dim r As New Result(Result.EnumResultType.Ok)

        Try
            ' 1) Analiza o terceiro dentro do doc header e cria o mesmo na GC caso não 
            '    exista... usando os defaults de Clientes e Fornecedores (VSB).
            'Esta verificação e criação pode ainda não ser necessário
            'Do Cliente só é obrigatório o Terceiro, nunca terá zero, logo...
            'Pode não ser obrigatório o cliente a partir de um ficheiro de integração
            'Como na leitura dos Doc Originais no ExtFile ja foi criado o documento em interface
            '(tanto Clientes como Fornecedores) apenas é necessário obter o ultimo número
            'Após obter o ultimo número, o mesmo será inserido com base no Cliente/Fornecedor
            'Default (os valores das linhas do documento como Nome, Morada... ficarão vazias)
            'Este processo difere daquele que é adoptado nas integrações com Base de Dados
            Dim dtTerc As DataTable = Nothing
            ' The first character decides customer ("C") or supplier, and is removed along with
            ' one leading zero. For example, "C0123" becomes "123" and "F45" becomes "45". A
            ' one-character code leaves an empty string, and Substring throws into the Catch.
            Dim stTerceiro As String = docheader.Terceiro
            Dim isVenda As Boolean = (docheader.Terceiro.Substring(0, 1).ToUpper = "C")
            stTerceiro = stTerceiro.Substring(1)
            If stTerceiro.Substring(0, 1) = "0" Then
                stTerceiro = stTerceiro.Substring(1)
            End If
            If isVenda Then
                dtTerc = GcHlpDb.ClientesGenericQuery("CODIGO='" + SqlTexto(stTerceiro) + "'", "", GcHlpDb.Atributos.All)
            Else
                dtTerc = GcHlpDb.FornecedoresGenericQuery("CODIGO='" + SqlTexto(stTerceiro) + "'", "", GcHlpDb.Atributos.All)
            End If
            ' No existing record: the base customer (mExtraParam05) or base supplier
            ' (mExtraParam06) row serves as the template for the new one.
            If dtTerc.Rows.Count = 0 Then
                'Decidimos criar o terceiro nas tabelas baseando os campos no Cliente Base
                'O Nome, Moradas... das linhas serão sempre os que são lidos do ficheiro
                If isVenda Then
                    dtTerc = GcHlpDb.ClientesGenericQuery("CODIGO='" + SqlTexto(mExtraParam05) + "'", "", GcHlpDb.Atributos.All)
                Else
                    dtTerc = GcHlpDb.FornecedoresGenericQuery("CODIGO='" + SqlTexto(mExtraParam06) + "'", "", GcHlpDb.Atributos.All)
                End If
                If dtTerc.Rows.Count = 0 Then
                    r.Tipo = Result.EnumResultType.Erro
                    r.Mensagem = "CustFile_ValidarTerceiro Erro: " & "Não foi possivel criar o " & IIf(isVenda, "Cliente", "Fornecedor") & " <" & stTerceiro & ">. Não existe o " & IIf(isVenda, "Cliente Base", "Fornecedor Base") & " <" & IIf(isVenda, mExtraParam05, mExtraParam06) & ">."
                Else
                    Dim row As DataRow = dtTerc.Rows(0)
                    'Ir buscar dados da tabela de terceiros criada para guardar os fixos das lojas
                    Dim dtTerceiro As DataTable = GcHlpDb.TellelioTerceiroGet(docheader.Terceiro)
                    If dtTerceiro.Rows.Count > 0 Then
                        Dim rwTerceiro As DataRow = dtTerceiro.Rows(0)
                        row.Item("NOME") = rwTerceiro.Item("NOME")
                        row.Item("TELEF") = rwTerceiro.Item("TELEFONE")
                        row.Item("FAX") = rwTerceiro.Item("FAX")
                        row.Item("MORADA") = rwTerceiro.Item("MORADA")
                        row.Item("EMAIL") = rwTerceiro.Item("EMAIL")
                        row.Item("NCONTRIB") = rwTerceiro.Item("N_CONTRIBUINTE")
                        row.Item("LOCAL") = rwTerceiro.Item("LOCALIDADE")
                        row.Item("CDPOSTAL") = rwTerceiro.Item("CODIGOPOSTAL")
                        row.Item("TELEX") = rwTerceiro.Item("TELEMOVEL")
                        row.Item("NIB") = rwTerceiro.Item("NIB")
                    End If
                    'Número de Terceiro (isto baseia-se no máximo Numero a TRD_CLI ou TRF_FOR + 1)
                    Dim dtNumero As DataTable = GcHlpDb.TerceirosUltimoNumero(isVenda)
                    Dim num As Integer = 0
                    If dtNumero.Rows.Count > 0 Then
                        Dim r2 As DataRow = dtNumero.Rows(0)
                        Integer.TryParse(r2.Item("MAXIMO").ToString, num)
                    End If
                    num = num + 1
                    row.Item("Numero") = num 'Valor existente a TRD_CLI ou TRF_FOR + 1
                    ' Both CODIGO and SUFCT get the stripped code, so later lookups by CODIGO find
                    ' the new record.
                    row.Item("CODIGO") = stTerceiro
                    row.Item("SUFCT") = stTerceiro
                    'Inserir cliente/Fornecedor na BD
                    GcHlpDb.TerceirosInsereNovo(row, isVenda)
                End If
            End If
            'Doc Header
            docheader.Terceiro = stTerceiro
        Catch ex As Exception
            r.Tipo = Result.EnumResultType.Erro
            r.Mensagem = "CustFile_ValidarTerceiro Erro: " + ex.Message
            If Not IsNothing(ex.InnerException) Then
                r.Mensagem = r.Mensagem + vbCrLf + ex.InnerException.Message
            End If
        End Try

        Return r
    End Function
    ''' <summary>
    ''' Checks that the line's article code exists and, if not, creates it from the base sales
    ''' article (mExtraParam07) or base purchase article (mExtraParam08).
    ''' </summary>
    Public Function CustFile_ValidarArtigos(isVenda As Boolean, ln As IsiDocComLine) As Result
        Dim r As New Result(Result.EnumResultType.Ok)

        Try
            ' Analiza o Artigo dentro das Linhas e cria o mesmo na GC caso não exista... 
            ' deverá criar se não existir com base no parametro <DefaultArtigo1>/<DefaultArtigo2>.
            'Estes parâmetros devem ser o código do Artigo Base usado para as duplicações dos artigos 
            'Esta validação de criação dos artigos poderá ser alterada no sentido de ser considerado um defeito do processo
            'Pode ser relevante para o cliente ter um Artigo Base de Vendas e outro de Compras, neste caso esta porção de programação poderá
            'ser alterada para reflectir este novo comportamento
            Dim dtArt As DataTable
            'VENDAS OU COMPRAS
            If isVenda Then
                ' Both branches run the same lookup by trimmed code. isVenda only affects which
                ' base article is used.
                dtArt = GcHlpDb.ArtigosGenericQuery("CODIGO='" + SqlTexto(ln.Artigo.Trim) + "'", "", GcHlpDb.Atributos.All)
            Else
                dtArt = GcHlpDb.ArtigosGenericQuery("CODIGO='" + SqlTexto(ln.Artigo.Trim) + "'", "", GcHlpDb.Atributos.All)
            End If
            If dtArt.Rows.Count = 0 Then
                'Decidimos criar o artigo nas tabelas baseando os campos do Artigos Base
                'O Nome, Descrições... das linhas serão sempre os que são lidos do ficheiro
                'VENDAS OU COMPRAS
                Dim stArtigoEx As String = IIf(isVenda, mExtraParam07, mExtraParam08)
                dtArt = GcHlpDb.ArtigosGenericQuery("CODIGO='" + SqlTexto(stArtigoEx.Trim) + "'", "", GcHlpDb.Atributos.All)
                If dtArt.Rows.Count = 0 Then
                    r.Tipo = Result.EnumResultType.Erro
                    r.Mensagem = "CustFile_ValidarArtigos Erro: " & "O artigo base de " & IIf(isVenda, "Vendas <" + mExtraParam07 + "> ", "Compras <" + mExtraParam08 + "> ") & ". Não existe."
                Else
                    Dim rwArtEx As DataRow = dtArt.Rows(0)
                    'Número de Artigo (isto baseia-se no máximo Numero a ARTIGO + 1)
                    Dim dtNumero As DataTable = GcHlpDb.ArtigosUltimoNumero()
                    Dim num As Integer = 0
                    If dtNumero.Rows.Count > 0 Then
                        Dim rwNum As DataRow = dtNumero.Rows(0)
                        Integer.TryParse(rwNum.Item("MAXIMO").ToString, num)
                    End If
                    num = num + 1

                    rwArtEx.Item("NUMERO") = num 'Valor existente a ARTIGO + 1
                    rwArtEx.Item("CODBARRA") = num.ToString
                    rwArtEx.Item("CODIGO") = ln.Artigo.Trim
                    ' Classification comes from character positions in the code. For example,
                    ' "A12B345" gives GRUPO "A", FAMILIA "12" and SUBFAMIL "B". Shorter codes keep
                    ' the base article's values for the missing levels.
                    If ln.Artigo.Length >= 1 Then rwArtEx.Item("GRUPO") = ln.Artigo.Substring(0, 1)
                    If ln.Artigo.Length >= 3 Then rwArtEx.Item("FAMILIA") = ln.Artigo.Substring(1, 2)
                    If ln.Artigo.Length >= 4 Then rwArtEx.Item("SUBFAMIL") = ln.Artigo.Substring(3, 1)
                    ' VossoLote, which holds codIntrastat from the reading, becomes the tariff
                    ' code and is then cleared on the line.
                    rwArtEx.Item("CODPAUTA") = ln.VossoLote.Trim
                    ln.VossoLote = ""
                    ' The name is capped at 80 characters.
                    If ln.Descricao.Trim.Length > 80 Then
                        rwArtEx.Item("NOME") = ln.Descricao.Substring(0, 80)
                    Else
                        rwArtEx.Item("NOME") = ln.Descricao.Trim
                    End If
                    'Inserir artigo na BD
                    GcHlpDb.ArtigosInsereNovo(rwArtEx)
                End If
            End If
        Catch ex As Exception
            r.Tipo = Result.EnumResultType.Erro
            r.Mensagem = "CustFile_ValidarArtigos Erro: " + ex.Message
            If Not IsNothing(ex.InnerException) Then
                r.Mensagem = r.Mensagem + vbCrLf + ex.InnerException.Message
            End If
        End Try

        Return r
    End Function
#End Region

#Region "Escrever na GC"
    ''' <summary>
    ''' Reads the stored reading rows of one origin document and appends one line per row to isiDoc.
    ''' The first row also sets the header's third party. It stops at the first row whose article
    ''' cannot be resolved.
    ''' </summary>
    Public Function CustFile_GetLines(ByVal tpdoc As String, ByVal serie As String, ByVal numdoc As String, ByVal deslinhas As String, ByVal isiDoc As IsiDocComercial) As Result
        Dim res As New Result(Result.EnumResultType.Ok)
        Dim objd As IsiDocComLine = Nothing
        Dim dt As DataTable = Nothing
        Dim i As Integer = 0
        Dim stDesc As String = String.Empty
        Dim stCliente As String = String.Empty

        Try
            dt = GcHlpDb.TellelioLeiturasGet(tpdoc, serie, numdoc)
            For Each row As DataRow In dt.Rows
                i += 1
                objd = New IsiDocComLine
                With objd
                    ' Every line goes to the warehouse given in mExtraParam03.
                    .Armazem = mExtraParam03
                    'Decidir se as vendas ou compras se por referencia ou refererencia_fabricante
                    stCliente = GcHlpDb.NotNull(Of Object)(row.Item("doc"), "")
                    ' For doc "FA" or "NC", the article is ref and the description is descritivo
                    ' plus estacao. For any other doc, the article is ref_fabricante and the
                    ' description also includes cor.
                    If stCliente.ToUpper.Trim = "FA" Or stCliente.ToUpper.Trim = "NC" Then
                        .Artigo = GcHlpDb.NotNull(Of Object)(row.Item("ref"), "")
                        stDesc = GcHlpDb.NotNull(Of Object)(row.Item("descritivo"), "") & " " & GcHlpDb.NotNull(Of Object)(row.Item("estacao"), "")
                    Else
                        .Artigo = GcHlpDb.NotNull(Of Object)(row.Item("ref_fabricante"), "")
                        stDesc = GcHlpDb.NotNull(Of Object)(row.Item("descritivo"), "") & " " & GcHlpDb.NotNull(Of Object)(row.Item("cor"), "") & " " & GcHlpDb.NotNull(Of Object)(row.Item("estacao"), "")
                    End If
                    ' Descriptions are cut to 80 characters. For example, a 95-character text
                    ' keeps its first 80.
                    .Descricao = stDesc.Substring(0, IIf(stDesc.Length > 80, 80, stDesc.Length))
                    .UseDefaultDescricao = False
                    .Desconto = 0
                    .DescontoValor = 0
                    .Estado = EstadoLinha.Estado1
                    .Factor = 1
                    .LinhaOriginal = 0
                    .LinhaRelacionada = 0
                    .NumeroDaLinha = i
                    .NumeroOriginal = i
                    .OrDoc = 0
                    .OrAno = 0
                    .OrNum = 0
                    .OrSerie = 0
                    ' Price, quantity and VAT come from the row, with 0 when null.
                    .PrecoUnitario = GcHlpDb.NotNull(Of Object)(row.Item("pr_unit"), 0)
                    .UseDefaultPrecoUnitario = False
                    .Quantidade = GcHlpDb.NotNull(Of Object)(row.Item("quant"), 0)
                    'Override desconto por linha
                    Dim d As Double = 0
                    Double.TryParse(deslinhas, d)
                    .TaxaDesconto = d
                    .Desconto = d
                    .UseDefaultDesconto = False
                    .TaxaIva = GcHlpDb.NotNull(Of Object)(row.Item("txiva"), 0)
                    .UseDefaultTaxaIva = True
                    .TipoDeLinha = GcHlpDb.DocGcLinType.Produto
                    .Unidade = ""
                    .UseDefaultUnidade = True
                    .ValorDescontoLinha = 0
                    .Vendedor = ""
                    ' NossoLote (iniEstacao) is later used to choose the destination sector, and
                    ' VossoLote (codIntrastat) to fill a new article's tariff code.
                    .NossoLote = GcHlpDb.NotNull(Of Object)(row.Item("iniEstacao"), "")
                    .VossoLote = GcHlpDb.NotNull(Of Object)(row.Item("codIntrastat"), "")
                    .DataValidadeLote = ""
                    .NumeroSerie = ""
                    .MotivoIsencao = ""
                    .LinhaDeContagem = i
                    '--------------------------------------------------------------------------
                    'Campos Extra AST                
                    .EcotaxaProcessada = True
                    .CaltaVoRolo = ""
                    .CaltaVoLocal = ""
                    .CaltaVoLocalDest = ""
                    .StkUnEmbalagem = ""
                    .StkUnTransporte = ""
                    .StkFactorEmb = 1
                    .StkFactorTrp = 1
                    .StkArm = 0
                    'Se o artigo controla Stock fica a '1', senão fica a '0'
                    'Quando for criar o documento verifica se o artigo existe e aborta com RESULT = erro.. se não tem stocks ou artigo não existe
                    .StkCtrlStock = 0
                    '-1 o documento usa o artigo, senão descrição lançada manualmente
                    .StkArtOuDesc = -1
                    ' The third party and its type come from the first row only. A code starting
                    ' with "C" gives a customer, any other first character a supplier.
                    If i = 1 Then
                        isiDoc.Header.Terceiro = row.Item("cliente")
                        isiDoc.Header.TipoTerceiro = IIf(isiDoc.Header.Terceiro.Substring(0, 1).ToUpper = "C", GcHlpDb.GcEnumTiposTerceiros.Cliente, GcHlpDb.GcEnumTiposTerceiros.Fornecedor)
                    End If
                End With
                'Validar linha lida do ficheiro, caso não exista referencia usar a referencia fabricante
                If objd.Artigo.Trim.Length = 0 Then
                    'Verificar lote 
                    Dim stRef As String = GcHlpDb.NotNull(Of Object)(row.Item("ref_fabricante"), "")
                    Dim stCor As String = GcHlpDb.NotNull(Of Object)(row.Item("cor"), "")
                    Dim stColecao As String = GcHlpDb.NotNull(Of Object)(row.Item("coleccao"), "")
                    ' Recovery is tried only when the lots, ref_fabricante, cor and coleccao are
                    ' all empty. The article is then looked up by ref and replaced by that entry's
                    ' ref_fabricante. Every other case is an error.
                    If objd.NossoLote = "" And objd.VossoLote = "" And stRef = "" And stCor = "" And stColecao = "" Then
                        '_________________________________
                        'como parece não existir... vamos procurar?
                        Dim r1 As String = GcHlpDb.NotNull(Of Object)(row.Item("ref"), "")
                        Dim dtr As DataTable = GcHlpDb.TellelioArtigoExGet(r1)
                        If dtr.Rows.Count > 0 Then
                            stRef = GcHlpDb.NotNull(Of Object)(dtr.Rows(0).Item("ref_fabricante"), "")
                            If stRef = "" Then
                                'INTEGRACAO PARADA + 1
                                res.Tipo = Result.EnumResultType.Erro
                                res.Mensagem = "CustFile_GetLines :: Artigo inválido, não tem código. No documento Tipo <" + tpdoc + "> Serie <" + serie + "> Numero <" + numdoc + ">." + vbCrLf + "Para a referência <" + r1 + "> em AmostrasTodasEstacoes, o campo ref_fabricante está vazio."
                                ' Exit For stops reading with an error. Lines added before this
                                ' row stay in isiDoc.Lines, but the caller sees Erro.
                                Exit For
                            Else
                                objd.Artigo = stRef
                            End If
                        Else
                            'INTEGRACAO PARADA + 1
                            res.Tipo = Result.EnumResultType.Erro
                            res.Mensagem = "CustFile_GetLines :: Artigo inválido, não tem código. No documento Tipo <" + tpdoc + "> Serie <" + serie + "> Numero <" + numdoc + ">." + vbCrLf + "Não existe em AmostrasTodasEstacoes a referência <" + r1 + ">."
                            Exit For
                        End If
                        '_________________________________
                    Else
                        'INTEGRACAO PARADA + 1
                        res.Tipo = Result.EnumResultType.Erro
                        res.Mensagem = "CustFile_GetLines :: Artigo inválido, não tem código. No documento Tipo <" + tpdoc + "> Serie <" + serie + "> Numero <" + numdoc + ">."
                        Exit For
                    End If
                End If
                ''Adicionar as linhas á lista
                isiDoc.Lines.Add(objd)
            Next
        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_GetLines :: " + ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem + vbCrLf + ex.InnerException.Message
            End If
        End Try
        Return res
    End Function
#End Region

#Region "Funções Auxiliares"
    ''' <summary>
    ''' Returns the first row whose Id equals the given text, or Nothing when none matches. The
    ''' Select expression quotes id directly, and mDocToImport must already be loaded.
    ''' </summary>
    Private Function DocToImportFindById(id As String) As DataRow
        Dim o As DataRow = Nothing
        Dim FindExpr As String = "Id ='" + id + "'"
        Dim drDoc() As DataRow = mDocToImport.Select(FindExpr)
        For i As Integer = 0 To drDoc.GetUpperBound(0)
            o = drDoc(i)
            Exit For
        Next
        Return o
    End Function
    ''' <summary>
    ''' Doubles single quotes for use inside SQL string literals. For example, "AB'C" becomes
    ''' "AB''C", and Nothing becomes "".
    ''' </summary>
    Private Shared Function SqlTexto(valor As String) As String
        Return If(valor, "").Replace("'", "''")
    End Function
    ''' <summary>
    ''' The API object is created only on the first call, with the version set by GcHlpDb.mModulo.
    ''' Any other module value keeps the object's default version. Inicializar runs on every call.
    ''' </summary>
    Private Function ApiInicializar() As Result
        ' Objecto que conecta ao Gestão para importar automaticamente 
        ' os documentos processados , criar a tabela dos artigos e 
        ' tabelas de terceiros (Cliente e Fornecedores) caso não existam.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
            If GcHlpDb.mModulo = "M8" Then
                mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.M8
            ElseIf GcHlpDb.mModulo = "M4" Then
                mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.M4
            End If
        End If
        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function
    ''' <summary>
    ''' Always returns Ok. Only Terminar is called.
    ''' </summary>
    Private Function ApiFinalizar() As Result
        Dim r As New Result(Result.EnumResultType.Ok)
        mApiXGCO.Terminar()
        Return r
    End Function
    ''' <summary>
    ''' Frees the per-document original data. Each step first checks for Nothing, so a second call
    ''' in a row does nothing. The original object is released through mDocCom before being dropped.
    ''' </summary>
    Private Function LibertarEstruturasEntreDocumentos() As Result
        Dim r As New Result(Result.EnumResultType.Ok)
        If Not IsNothing(mDocOriginal) Then mDocCom.Release(mDocOriginal)
        mDocOriginal = Nothing
        If Not IsNothing(mDocOriginalCpLiv) Then
            mDocOriginalCpLiv.Clear()
            mDocOriginalCpLiv.Dispose()
            mDocOriginalCpLiv = Nothing
        End If
        If Not IsNothing(mDocOriginalLines) Then
            mDocOriginalLines.Clear()
            mDocOriginalLines.Dispose()
            mDocOriginalLines = Nothing
        End If
        Return r
    End Function
    Private Function LibertarEstruturasEntreExecucoes() As Result
        Dim r As New Result(Result.EnumResultType.Ok)
        Return r
    End Function
#End Region

End Class
