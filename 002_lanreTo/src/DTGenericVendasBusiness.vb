' Turns readings synced from terminals into commercial documents through the XGCO API, carrying
' out the IDataProvider steps for each reading. ConnectionsOpen sets the shared elveVo.GcHlpDb
' database fields, the logger and the API session. DocumentosParaImportar then fills mDocToImport,
' and every method that takes an id looks the reading up there to get its Terminal and Datasync
' keys. For each document, DocumentoParaImportar builds lines from the reading,
' DocumentoPreProcessar creates mDocCom and loads the original document into shared fields, and
' DocumentoImportar maps the header through the equivalence pairs and inserts.
' DocumentoPosProcessar or DocumentoCancelarProcessamento then finish the document and release
' those fields, so they hold one document's data at a time. The reading's state is moved to
' Processamento, Processado or back to Importar, and ConnectionsClose clears the pairs and ends
' the API session.
Imports isiXGCOCore2017
Imports elveVo.GcHlpDb

Public Class DTGenericVendasBusiness
    Implements IDataProvider

    Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    ''' <summary>
    ''' First line of the stock message in DocumentoParaImportar, placed above one errNoStkNoArtigo
    ''' line per short article.
    ''' </summary>
    Const errNoStkNoArmazem As String = "Não existe quantidade suficiente no armazém para os artigos:"
    ''' <summary>
    ''' Filled as article, quantity needed, quantity in stock and warehouse; for example an article
    ''' A1 needing 5 with 3 in warehouse 001 gives "A1 necessita de 5 existem 3 no armazem 001. ".
    ''' </summary>
    Const errNoStkNoArtigo As String = "{0} necessita de {1} existem {2} no armazem {3}. "
    ''' <summary>
    ''' Used by DocComercialBuildHeader when no equivalence pair matches; {0} is the reading id held
    ''' in the header's ExternalId.
    ''' </summary>
    Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

    Const ParametrosArmazemOrigem As String = "001"
    Const ParametrosArmazemDestino As String = "002"
    Const ParametrosTransTipoDoc As String = "TRF"
    Const ParametrosTransSerie As Integer = 1
    Const ParametrosTransSector As String = "ANS"

#Region "Private Vars"

#Region "Interface"
    Private mBook As String
    Private mDataSource As String
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String


    ''' <summary>
    ''' Database connection values, copied into the shared elveVo.GcHlpDb fields by ConnectionsOpen
    ''' before the logger or any query needs them.
    ''' </summary>
    Private mBDServer As String
    Private mBDDataBase As String
    Private mBDUser As String
    Private mBDPassword As String

    ''' <summary>
    ''' XGCO session values, passed in this order to Inicializar by ApiInicializar.
    ''' </summary>
    Private mXGCOPercWin As String
    Private mXGCOPercLog As String
    Private mXGCOEmpresa As String
    Private mXGCOLogin As String
    Private mXGCOPassword As String
    Private mXGCOLoginAlt As String
    Private mXGCOPasswordAlt As String

    Private mExtraParam01 As String
    Private mExtraParam02 As String
    Private mExtraParam03 As String
    Private mExtraParam04 As String
    Private mExtraParam05 As String
    Private mExtraParam06 As String
    Private mExtraParam07 As String
    Private mExtraParam08 As String
    Private mExtraParam09 As String
    Private mExtraParam10 As String
    Private mExtraParam11 As String

#End Region

    ''' <summary>
    ''' Created by ApiInicializar only when still Nothing, so a later ConnectionsOpen reuses the
    ''' same object after Terminar; ConnectionsOpen must run before ConnectionsClose,
    ''' DocumentoPreProcessar or any insert.
    ''' </summary>
    Private mApiXGCO As elveVo.BaseXGCOApi
    ''' <summary>
    ''' Last list returned by DocumentosParaImportar; DocToImportFindById searches it, so that
    ''' property must be read before any method that takes an id.
    ''' </summary>
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Equivalence pairs built by the DocumentosEquivalencias setter and searched by
    ''' DocComercialBuildHeader; cleared by ConnectionsClose, so the setter must run again before
    ''' the next session imports.
    ''' </summary>
    Private mDocsEquival As New List(Of elveVo.IsiDocComKeyPar)
    ''' <summary>
    ''' Made anew for each document in DocumentoPreProcessar and used afterwards by
    ''' DocumentoImportar, DocumentoCancelarProcessamento and LibertarEstruturasEntreDocumentos.
    ''' </summary>
    Private mDocCom As elveVo.DocumentoComercial = Nothing
    ''' <summary>
    ''' Declared As Object, so its Cab and Cliente members are resolved at run time in
    ''' DocComercialBuildHeader; a member that does not exist throws there and becomes a Warning.
    ''' </summary>
    Private mDocOriginal As Object
    ''' <summary>
    ''' Lines of the original document, passed to InsertFromIsiDoc; Nothing when there is no
    ''' original or its load failed.
    ''' </summary>
    Private mDocOriginalLines As DataTable
    ''' <summary>
    ''' Free fields of the original's header; a row here is what makes DocumentoPosProcessar copy
    ''' them and DocumentoCancelarProcessamento delete the copy.
    ''' </summary>
    Private mDocOriginalCpLiv As DataTable
    Private mAlterouLinhasOriginal As Boolean = False
    ''' <summary>
    ''' Built in ConnectionsOpen, so SysLog can only be used after that call.
    ''' </summary>
    Private mSysLog As isiXGCOCore2017.Logger = Nothing

#End Region

#Region "Interface"
    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam01 = value
        End Set
    End Property
    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam02 = value
        End Set
    End Property
    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam03 = value
        End Set
    End Property
    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam04 = value
        End Set
    End Property
    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam05 = value
        End Set
    End Property
    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam06 = value
        End Set
    End Property
    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam07 = value
        End Set
    End Property
    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam08 = value
        End Set
    End Property
    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam09 = value
        End Set
    End Property
    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam10 = value
        End Set
    End Property
    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam11 = value
        End Set
    End Property

    Public Property Book As String Implements IDataProvider.Book
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBook = value
        End Set
    End Property
    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property
    ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mInitialCatalog = value
        End Set
    End Property
    Public Property Password As String Implements IDataProvider.Password
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property
    Public Property User As String Implements IDataProvider.User
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mUser = value
        End Set
    End Property

    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOLogin = value
        End Set
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPassword = value
        End Set
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property

    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDServer = value
        End Set
    End Property

    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDDataBase = value
        End Set
    End Property

    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDUser = value
        End Set
    End Property

    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Each entry holds "type,series,sector,direction;type,series,sector,finaliza": the origin
    ''' document key and movement direction before the semicolon, the destination document after it.
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String())
            Dim sConjuntoDocEquivOrigDest() As String
            Dim sDocOrigem() As String
            Dim iConj As Integer = 0
            Dim x As elveVo.IsiDocComKeyPar = Nothing

            ' Clearing first makes each assignment replace the previous pairs instead of adding to
            ' them.
            mDocsEquival.Clear()

            sConjuntoDocEquivOrigDest = value
            ' The loop starts at index 1, so the first element is never parsed; an array of one
            ' element or an empty array leaves the list empty.
            For iConj = 1 To sConjuntoDocEquivOrigDest.Length - 1
                If sConjuntoDocEquivOrigDest(iConj) = "" Then
                    Continue For
                End If
                ' Anything other than exactly one semicolon throws, naming the set by its index,
                ' and the pairs parsed before it stay in the list.
                sDocOrigem = sConjuntoDocEquivOrigDest(iConj).Split(";")
                If sDocOrigem.Length <> 2 Then
                    Throw New Exception("Conjunto " & iConj.ToString() & " de equivalência de documentos está mal definido.")
                End If
                Dim aCamposDocOrig() As String = sDocOrigem(0).Split(",")
                Dim aCamposDocDest() As String = sDocOrigem(1).Split(",")
                If aCamposDocOrig.Length <> 4 Then
                    Throw New Exception("Documento origem do Conjunto " & iConj.ToString() & " de equivalência de documentos está mal definido.")
                End If
                If aCamposDocDest.Length <> 4 Then
                    Throw New Exception("Documento destino do Conjunto " & iConj.ToString() & " de equivalência de documentos está mal definido.")
                End If
                ' For example "A,1,X,s;B,,X,S" gives origin A, series 1, sector X, direction "S",
                ' and destination B, series 0, sector X, Finaliza True.
                x = New elveVo.IsiDocComKeyPar
                x.Origem.TipoDocumento = aCamposDocOrig(0).Trim()
                ' A blank series is stored as 0, which is the value DocComercialBuildHeader uses
                ' for a missing original.
                x.Origem.Serie = IIf(aCamposDocOrig(1).Trim() = "", 0, aCamposDocOrig(1).Trim())
                x.Origem.Sector = aCamposDocOrig(2).Trim()
                ' Upper-cased so it matches the upper-cased TipoMovimento in
                ' DocComercialBuildHeader.
                x.Origem.DirecaoMovimento = aCamposDocOrig(3).ToUpper().Trim()

                x.Destino.TipoDocumento = aCamposDocDest(0).Trim()
                x.Destino.Serie = IIf(aCamposDocDest(1).Trim() = "", 0, aCamposDocDest(1).Trim())
                x.Destino.Sector = aCamposDocDest(2).Trim()
                ' Only "S", in any case, sets Finaliza; any other value leaves the destination's
                ' default.
                If aCamposDocDest(3).Trim().ToUpper() = "S" Then
                    x.Destino.Finaliza = True
                End If
                mDocsEquival.Add(x)
            Next
        End Set
    End Property

#End Region

#Region "Properties"

    ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            ' Passed as a quoted list together with EstadoLeitura.Importar to the readings query.
            Const strFilterByStatus As String = "'S','E'"

            ' Não adianta manter o datatable preenchido pois é filtrado por estado de importado
            Try
                mDocToImport = GenericBusinessLeiturasNotImportedGet(strFilterByStatus, EstadoLeitura.Importar)
            Catch ex As Exception
                ' On any query error the error is not reported; the caller gets an empty table
                ' with the expected columns, and later id lookups find no row instead of failing
                ' on a missing table.
                mDocToImport = BuildDocumentsList()
                Exit Try
            End Try

            Return mDocToImport
        End Get
    End Property

    ''' <summary>
    ''' Marks the reading behind the id as Processamento; an id absent from the last
    ''' DocumentosParaImportar list gives a Warning with errDocIdInvalido.
    ''' </summary>
    Public Function DocumentoEmProcessamento(ByVal id As String) As isiXGCOCore2017.Result Implements IDataProvider.DocumentoEmProcessamento
        Dim resultado As New isiXGCOCore2017.Result(Result.EnumResultType.Exito, "")
        Dim rDoc As DataRow = Nothing

        Try
            rDoc = DocToImportFindById(id)
            If Not IsNothing(rDoc) Then
                ' Terminal and Datasync together identify the reading in the readings store; the
                ' returned Result is whatever the state update reports.
                resultado = GenericBusinessLeiturasEstadoSet(rDoc.Item("Terminal"), rDoc.Item("Datasync"), EstadoLeitura.Processamento)
            Else
                resultado.Tipo = Result.EnumResultType.Warning
                resultado.Mensagem = String.Format(errDocIdInvalido, id)
            End If
        Catch ex As Exception
            resultado.Tipo = Result.EnumResultType.Warning
            resultado.Mensagem = ex.Message()
            If Not IsNothing(ex.InnerException) Then
                resultado.Mensagem = resultado.Mensagem & ControlChars.CrLf & ex.InnerException.Message()
            End If
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Builds the document to import from the reading's lines and returns it with the outcome in
    ''' Res, so it is returned even when a step fails.
    ''' </summary>
    Public Function DocumentoParaImportar(ByVal id As String) As elveVo.IsiDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim velvovoDoc As New elveVo.IsiDocComercial
        Dim resultJob As New Result(Result.EnumResultType.Exito, "")
        Dim rDoc As DataRow = Nothing

        Try
            rDoc = DocToImportFindById(id)
            If IsNothing(rDoc) Then
                resultJob.Tipo = Result.EnumResultType.Warning
                resultJob.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            ' Set before any check so that later steps, such as DocumentoCancelarProcessamento,
            ' can find the reading again from the document.
            velvovoDoc.Header.ExternalId = id

            ' The line fetch runs only when the id was found, since rDoc is Nothing otherwise.
            If resultJob.Tipo = Result.EnumResultType.Exito Then
                resultJob = CustFile_GetLines(rDoc.Item("Terminal"), rDoc.Item("Datasync"), velvovoDoc)
            End If

            If resultJob.Tipo = Result.EnumResultType.Exito Then
                ' A reading with no rows still returns Exito from CustFile_GetLines, so an empty
                ' document is turned into a Warning here.
                If velvovoDoc.Lines.Count = 0 Then
                    resultJob.Tipo = Result.EnumResultType.Warning
                    resultJob.Mensagem = String.Format(errNoValidLines, rDoc.Item("Terminal") & " / " & rDoc.Item("DataSync"))
                End If
            End If

            ' Verificar se existe quant suficiente em todos os artigos, nos armazens de origem
            Dim impArtigo As elveVo.IsiDocComLine
            ' TipoMovimento comes from the first reading row, and only a value of exactly "S"
            ' triggers the stock check; this check runs even after an earlier Warning and its
            ' message replaces that one when any article is short.
            If velvovoDoc.Header.TipoMovimento = "S" Then
                Dim msgErro As String = String.Empty
                For Each impArtigo In velvovoDoc.Lines
                    ' Only lines whose CtrlStock column was -1 are checked; a missing value
                    ' defaults to 0 in CustFile_GetLines and skips the check.
                    If impArtigo.StkCtrlStock = -1 Then
                        If impArtigo.Quantidade > impArtigo.StkArm Then
                            msgErro &= String.Format(errNoStkNoArtigo, impArtigo.Artigo, impArtigo.Quantidade, impArtigo.StkArm, impArtigo.Armazem) & ControlChars.CrLf
                        End If
                    End If
                Next
                ' For example one short line gives errNoStkNoArmazem, a line break, then that
                ' article's line, and the whole text becomes the Warning message.
                If msgErro <> String.Empty Then
                    msgErro = errNoStkNoArmazem & ControlChars.CrLf & msgErro
                    resultJob.Tipo = Result.EnumResultType.Warning
                    resultJob.Mensagem = msgErro
                End If
            End If

        Catch ex As Exception
            resultJob.Tipo = Result.EnumResultType.Warning
            resultJob.Mensagem = ex.Message()
            If Not IsNothing(ex.InnerException) Then
                resultJob.Mensagem = resultJob.Mensagem & ControlChars.CrLf & ex.InnerException.Message()
            End If
        End Try
        ' The outcome, including any exception caught above, is copied into the document rather
        ' than thrown.
        velvovoDoc.Res.Tipo = resultJob.Tipo
        velvovoDoc.Res.Mensagem = resultJob.Mensagem
        velvovoDoc.Res.Erro = resultJob.Erro

        Return velvovoDoc
    End Function

    ''' <summary>
    ''' Marks the reading as Processado; this method has no handler, so a lookup failure, such as
    ''' mDocToImport still being Nothing, reaches the caller as an exception.
    ''' </summary>
    Public Function DocumentoProcessado(ByVal id As String) As isiXGCOCore2017.Result Implements IDataProvider.DocumentoProcessado
        Dim rDoc As DataRow = Nothing
        Dim resultado As New Result(Result.EnumResultType.Exito, "")

        rDoc = DocToImportFindById(id)
        If Not IsNothing(rDoc) Then
            resultado = GenericBusinessLeiturasEstadoSet(rDoc.Item("Terminal"), rDoc.Item("Datasync"), EstadoLeitura.Processado)
        Else
            resultado.Tipo = Result.EnumResultType.Warning
            resultado.Mensagem = String.Format(errDocIdInvalido, id)
        End If

        Return resultado
    End Function

    ''' <summary>
    ''' Loads the first original document listed in doc, its lines and its free fields into the
    ''' shared fields used by the import, post-processing and cancel steps; only the first original
    ''' is used.
    ''' </summary>
    Public Sub DocumentoPreProcessar(doc As elveVo.IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Dim resultado As New Result(Result.EnumResultType.Exito, "")

        Try
            ' mDocCom is created even when there is no original, because DocumentoImportar and the
            ' cancel step call it for every document.
            mDocCom = New elveVo.DocumentoComercial(mApiXGCO)
            If Not IsNothing(doc) AndAlso doc.DocsOriginais.Count > 0 Then
                ' On a failed load resultado holds the reason, and it is passed on as a Warning in
                ' doc.Res while mDocOriginalLines stays Nothing.
                mDocOriginal = mDocCom.Load(doc.DocsOriginais.Item(0).TipoDocumento, doc.DocsOriginais.Item(0).Numero, doc.DocsOriginais.Item(0).Serie, doc.DocsOriginais.Item(0).Ano, resultado)
                If resultado.Tipo = Result.EnumResultType.Exito Then
                    mDocOriginalLines = DocGcLinGenericGet(doc.DocsOriginais.Item(0).TipoDocumento, doc.DocsOriginais.Item(0).Numero, doc.DocsOriginais.Item(0).Serie, doc.DocsOriginais.Item(0).Ano)
                Else
                    doc.Res.Tipo = Result.EnumResultType.Warning
                    doc.Res.Mensagem = resultado.Mensagem
                End If
                ' The free fields are fetched whether or not the load above succeeded.
                mDocOriginalCpLiv = DocGcCabCpLivresGet(doc.DocsOriginais.Item(0).TipoDocumento, doc.DocsOriginais.Item(0).Numero, doc.DocsOriginais.Item(0).Serie, doc.DocsOriginais.Item(0).Ano)
            End If
        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.Warning
            doc.Res.Mensagem = ex.Message()
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem = doc.Res.Mensagem & ControlChars.CrLf & ex.InnerException.Message()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header from the equivalence pairs, sets each line's default flags and inserts the
    ''' document through mDocCom, so DocumentoPreProcessar must have run first.
    ''' </summary>
    Public Sub DocumentoImportar(velvovoDoc As elveVo.IsiDocComercial) Implements IDataProvider.DocumentoImportar
        Dim resultado As New Result(Result.EnumResultType.Exito, "")

        Try
            ' A missing equivalence pair gives a Warning here, and the insert below is then
            ' skipped.
            resultado = DocComercialBuildHeader(velvovoDoc)

            For Each l As elveVo.IsiDocComLine In velvovoDoc.Lines
                ' With an original document, discount and unit price are not defaulted, and the
                ' original's lines are given to the insert; without one they take defaults.
                l.UseDefaultDesconto = velvovoDoc.DocsOriginais.Count = 0
                l.UseDefaultDescricao = True
                l.UseDefaultPrecoUnitario = velvovoDoc.DocsOriginais.Count = 0
                l.UseDefaultTaxaIva = True
                ' The unit is never defaulted, so the unit read from the reading is kept.
                l.UseDefaultUnidade = False
            Next
            If resultado.Tipo = Result.EnumResultType.Exito Then
                resultado = mDocCom.InsertFromIsiDoc(velvovoDoc, mDocOriginalLines)
            End If

        Catch ex As Exception
            resultado.Tipo = Result.EnumResultType.Warning
            resultado.Mensagem = "DocumentoImportar Erro: " & ex.Message()
            If Not IsNothing(ex.InnerException) Then
                resultado.Mensagem = resultado.Mensagem & ControlChars.CrLf & ex.InnerException.Message()
            End If
        End Try

        velvovoDoc.Res.Tipo = resultado.Tipo
        velvovoDoc.Res.Mensagem = resultado.Mensagem

    End Sub

    Public Sub DocumentoPosProcessar(velvovoDoc As elveVo.IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar

        Try
            'Copiar os campos livres do documento original.
            If Not IsNothing(mDocOriginalCpLiv) AndAlso mDocOriginalCpLiv.Rows.Count > 0 Then
                ' The new document's free-field table is read only to get its column layout for
                ' NewRow.
                Dim oCampos As DataTable = DocGcCabCpLivresGet(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano)
                Dim dr As DataRow = oCampos.NewRow()

                For Each c As DataColumn In oCampos.Columns
                    ' Columns are copied by name from the original's first row, so the two tables
                    ' must have the same column names or the copy throws and is reported in Res.
                    dr.Item(c.ColumnName) = mDocOriginalCpLiv.Rows(0).Item(c.ColumnName)
                Next
                ' The key columns are overwritten last so the copied row belongs to the new
                ' document and not to the original.
                dr.Item("TIPODOC") = velvovoDoc.Header.TipoDocumento
                dr.Item("SERIE") = velvovoDoc.Header.Serie
                dr.Item("NDOC") = velvovoDoc.Header.NossoNoDocumento
                dr.Item("ANO") = velvovoDoc.Header.Ano
                DocGcCabCpLivresAdd(dr)
            End If
            LibertarEstruturasEntreDocumentos()

        Catch ex As Exception
            velvovoDoc.Res.Tipo = Result.EnumResultType.Warning
            velvovoDoc.Res.Mensagem = ex.Message()
            If Not IsNothing(ex.InnerException) Then
                velvovoDoc.Res.Mensagem = velvovoDoc.Res.Mensagem & ControlChars.CrLf & ex.InnerException.Message()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes what the import created, returns the reading to Importar and releases the shared
    ''' fields, reporting the first failure in the returned Result.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(velvovoDoc As elveVo.IsiDocComercial) As isiXGCOCore2017.Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim resultado As New Result(Result.EnumResultType.Exito, "")
        Dim rDoc As DataRow = Nothing

        Try
            ' A header number of 0 means no document was created, because DocComercialBuildHeader
            ' resets it to 0 before the insert.
            If velvovoDoc.Header.NossoNoDocumento <> 0 Then
                With velvovoDoc.Header
                    resultado = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If

            'Apagar Campos Livres
            If resultado.Tipo = Result.EnumResultType.Exito AndAlso Not IsNothing(mDocOriginalCpLiv) AndAlso mDocOriginalCpLiv.Rows.Count > 0 Then
                ' Free fields are deleted only when the original had some, since only then did
                ' DocumentoPosProcessar copy them.
                resultado = DocGcCabCpLivresDel(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano)
            End If

            ' Found through ExternalId, which DocumentoParaImportar set to the reading id.
            rDoc = DocToImportFindById(velvovoDoc.Header.ExternalId)
            If Not IsNothing(rDoc) Then
                ' Resetting the state to Importar makes the reading appear again in
                ' DocumentosParaImportar. A document that was made and could not be deleted keeps
                ' its reading out of the list, and the caller sees that failure.
                If resultado.Tipo = Result.EnumResultType.Exito Or Not velvovoDoc.Header.CriouDocumento Then resultado = GenericBusinessLeiturasEstadoSet(rDoc.Item("Terminal"), rDoc.Item("Datasync"), EstadoLeitura.Importar)
            Else
                resultado.Tipo = Result.EnumResultType.Warning
                resultado.Mensagem = String.Format(errDocIdInvalido, velvovoDoc.Header.ExternalId)
            End If

            ' Runs whether or not the delete and state reset succeeded, unless an exception skips
            ' it.
            LibertarEstruturasEntreDocumentos()

        Catch ex As Exception
            resultado.Tipo = Result.EnumResultType.Warning
            resultado.Mensagem = ex.Message()
            If Not IsNothing(ex.InnerException) Then
                resultado.Mensagem = resultado.Mensagem & ControlChars.CrLf & ex.InnerException.Message()
            End If
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Sets the shared database fields first, because the logger's connection string is built from
    ''' them, then starts the XGCO session.
    ''' </summary>
    Public Function ConnectionsOpen() As isiXGCOCore2017.Result Implements IDataProvider.ConnectionsOpen
        elveVo.GcHlpDb.mDbServer = mBDServer
        elveVo.GcHlpDb.mDbDataBase = mBDDataBase
        elveVo.GcHlpDb.mDbUserId = mBDUser
        elveVo.GcHlpDb.mDbPassword = mBDPassword
        ' ApiInicializar checks this module value to set the management version, so it must be set
        ' before that call.
        elveVo.GcHlpDb.mModulo = "M1"

        mSysLog = New isiXGCOCore2017.Logger(elveVo.GcHlpDb.DbSysBuildConnectionString(), "Vendas Business", "Sistema")

        ' The session's own Result is returned, so a failed login reaches the caller here.
        Return ApiInicializar()
    End Function

    ''' <summary>
    ''' Clears the equivalence pairs and ends the API session; a later session needs the pairs set
    ''' again.
    ''' </summary>
    Public Function ConnectionsClose() As isiXGCOCore2017.Result Implements IDataProvider.ConnectionsClose
        If Not IsNothing(mDocsEquival) Then
            mDocsEquival.Clear()
        End If

        ' Always returns Exito; ConnectionsOpen must have created mApiXGCO before this call.
        Return ApiFinalizar()
    End Function

    ''' <summary>
    ''' Needs mSysLog, which exists only after ConnectionsOpen.
    ''' </summary>
    Public Sub SysLog(texto As String, tipo As isiXGCOCore2017.Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

#End Region

#Region "Funções Privadas"

    ''' <summary>
    ''' Empty table with the reading list's columns, returned when the readings query fails;
    ''' DataTable column lookups ignore case, so "Id" and "Datasync" used elsewhere find "ID" and
    ''' "DataSync".
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim dtDocuments As New DataTable
        With dtDocuments
            .Columns.Add("ID", GetType(String))
            .Columns.Add("FileName", GetType(String))
            .Columns.Add("Terminal", GetType(String))
            .Columns.Add("DataSync", GetType(String))
            .Columns.Add("Terceiro", GetType(String))
            .Columns.Add("TerceiroNome", GetType(String))
            .Columns.Add("DocOrTipo", GetType(String))
            .Columns.Add("DocOrSerie", GetType(String))
            .Columns.Add("DocOrNumero", GetType(String))
            .Columns.Add("DocOrAno", GetType(String))
            .Columns.Add("Estado", GetType(Integer))
        End With
        Return dtDocuments
    End Function

    ''' <summary>
    ''' Fills the document header: the pair matching the original's type, series and sector plus the
    ''' movement direction decides the destination type, series and sector, then other fields come
    ''' from the original document or from the third party.
    ''' </summary>
    Private Function DocComercialBuildHeader(velvovoDoc As elveVo.IsiDocComercial) As isiXGCOCore2017.Result
        Dim resultado As New Result(Result.EnumResultType.Exito, "")
        Dim par As elveVo.IsiDocComKeyPar = Nothing
        Dim docOriTipoDoc As String = String.Empty
        Dim docOriSerie As Integer = 0
        Dim docOriSector As String = String.Empty
        Dim docOriMovtoSt As String = String.Empty
        Dim dtTerceiro As DataTable = Nothing
        Dim drTerceiro As DataRow = Nothing

        Try
            With velvovoDoc

                ' With no original these keep their initial values, so only a pair whose origin
                ' type and sector were left blank and whose series is 0 can match.
                If .DocsOriginais.Count > 0 Then
                    docOriTipoDoc = .DocsOriginais.Item(0).TipoDocumento
                    docOriSerie = .DocsOriginais.Item(0).Serie
                    docOriSector = .DocsOriginais.Item(0).Sector
                End If
                ' Upper-cased to match the upper-cased direction stored by the
                ' DocumentosEquivalencias setter.
                docOriMovtoSt = .Header.TipoMovimento.ToUpper()

                ' The first matching pair in the order they were set is used.
                par = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = docOriTipoDoc AndAlso x.Origem.Serie = docOriSerie AndAlso x.Origem.Sector = docOriSector AndAlso x.Origem.DirecaoMovimento = docOriMovtoSt)
                With .Header
                    ' No match leaves the header untouched and returns errNoEqvParaDoc as a
                    ' Warning, which stops the insert in DocumentoImportar.
                    If IsNothing(par) Then
                        resultado.Tipo = Result.EnumResultType.Warning
                        resultado.Mensagem = String.Format(errNoEqvParaDoc, .ExternalId)
                    Else
                        .TipoDocumento = par.Destino.TipoDocumento
                        .Serie = par.Destino.Serie
                        .Sector = par.Destino.Sector
                        .Finaliza = par.Destino.Finaliza
                        ' The document date is today's date, formatted day-month-year.
                        .Data = Date.Now().ToString("dd-MM-yyyy")
                        .Origem = elveVo.BaseXGCOApi.NextOrigemDocumento.None
                        ' Reset to 0 before the insert; DocumentoCancelarProcessamento reads 0 as
                        ' "nothing created".
                        .NossoNoDocumento = 0

                        If velvovoDoc.DocsOriginais.Count > 0 Then
                            ' mDocOriginal is Nothing when the load in DocumentoPreProcessar
                            ' failed, and then only the equivalence fields above are set.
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
                                ' VAT regime is taken from the original's customer, not from its
                                ' header.
                                .RegimeIva = mDocOriginal.Cliente.REGIVA
                                .VossoNoDocumento = mDocOriginal.Cab.VossoNoDocumento
                                .DescontoCabecalho = mDocOriginal.Cab.DescontoCabecalho
                                .Vendedor = mDocOriginal.Cab.Vendedor
                                .NumeroContribuinte = mDocOriginal.Cab.NumeroContribuinte
                                If mDocOriginal.Cab.DataCarga = "" Then
                                    ' With no load date on the original, loading is set to
                                    ' 30 minutes from now. For example, 14:50 gives "15:20".
                                    ' At 23:45 it gives "00:15" on tomorrow's date.
                                    .DataCarga = DateAdd("n", 30, Now).ToString("dd-MM-yyyy")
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
                                .DOCREFNUMBERCODE_ORIGINAL = mDocOriginal.cab.DocRefNumberCodeOriginal
                                .DOCREFNUMBER_ORIGINAL = mDocOriginal.cab.DocRefNumberOriginal
                                .FEGLNEMPRESA = mDocOriginal.cab.FEGLNEmpresa
                                .FEIDDEPTERCEIRO = mDocOriginal.cab.FEIdDepTerceiro
                                .FETPDOCOUTRO = mDocOriginal.cab.FETpDocOutro
                                .DTPRESTACAO = mDocOriginal.cab.DtPrestacao
                            End If
                        Else
                            If .TipoTerceiro = elveVo.IsiDocComHeader.EnumTipoTerceiro.Fornecedor Then
                                ' Quotes in the code are doubled so the code can sit inside the
                                ' quoted filter; no matching supplier leaves discount and taxpayer
                                ' number unchanged.
                                dtTerceiro = FornecedoresGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", Atributos.Nenhum)
                                If dtTerceiro.Rows.Count > 0 Then
                                    drTerceiro = dtTerceiro.Rows(0)
                                    ' A value that does not parse as a Double gives a discount of
                                    ' 0.
                                    If Not Double.TryParse(drTerceiro.Item("DESCCOM"), .DescontoCabecalho) Then
                                        .DescontoCabecalho = 0
                                    End If
                                    .NumeroContribuinte = drTerceiro.Item("NCONTRIB")
                                End If

                            ElseIf .TipoTerceiro = elveVo.IsiDocComHeader.EnumTipoTerceiro.Cliente Then
                                dtTerceiro = ClientesGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", Atributos.Nenhum)
                                If dtTerceiro.Rows.Count > 0 Then
                                    drTerceiro = dtTerceiro.Rows(0)
                                    If Not Double.TryParse(drTerceiro.Item("DESCCOMP"), .DescontoCabecalho) Then
                                        .DescontoCabecalho = 0
                                    End If
                                    .Vendedor = drTerceiro.Item("VENDEDOR")
                                    .NumeroContribuinte = drTerceiro.Item("NCONTRIB")

                                End If
                            End If
                            ' Without an original the load time is always 30 minutes from now, as
                            ' in the branch above, and fixed values are used for price type,
                            ' currency and VAT-included.
                            .DataCarga = DateAdd("n", 30, Now).ToString("dd-MM-yyyy")
                            .HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")
                            .TipoPreco = 6
                            .Moeda = "EUR"
                            .IVAIncluido = 0
                            .DOCREFNUMBERCODE_ORIGINAL = ""
                            .DOCREFNUMBER_ORIGINAL = ""
                            .FEGLNEMPRESA = ""
                            .FEIDDEPTERCEIRO = ""
                            .FETPDOCOUTRO = ""
                            .DTPRESTACAO = ""
                        End If
                    End If
                End With
            End With
        Catch ex As Exception
            resultado.Tipo = Result.EnumResultType.Warning
            resultado.Mensagem = ex.Message()
            If Not IsNothing(ex.InnerException) Then
                resultado.Mensagem = resultado.Mensagem & ControlChars.CrLf & ex.InnerException.Message()
            End If
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Reads the reading rows stored for the terminal and sync keys and appends one line per row to
    ''' the document; the first row also sets the header's movement type, third party and original
    ''' document.
    ''' </summary>
    Public Function CustFile_GetLines(ByVal sTerminal As String, ByVal sDataSync As String, velvovoDoc As elveVo.IsiDocComercial) As isiXGCOCore2017.Result
        Dim resultJob As New Result(Result.EnumResultType.Exito, "")
        Dim impArtigo As elveVo.IsiDocComLine = Nothing
        Dim dtLeituras As DataTable = Nothing
        Dim doc As New elveVo.IsiDocComKey
        Dim nRow As Integer = 0

        Try
            ' Preencher tabela de leituras.
            ' Aqui é que vai se buscar as linhas de documento criadas pelo XSync.
            dtLeituras = GenericBusinessLeiturasGet(sTerminal, sDataSync)

            ' Lines are appended as they are read, so after an error the document keeps the lines
            ' added before it.
            For Each rLeitura As DataRow In dtLeituras.Rows
                nRow += 1
                impArtigo = New elveVo.IsiDocComLine
                With impArtigo
                    .Armazem = NotNull(rLeitura.Item("Armazem"), "")
                    .Artigo = NotNull(rLeitura.Item("Artigo"), "")
                    .Desconto = ""
                    .DescontoValor = 0
                    .Descricao = ""
                    ' Each NotNull call takes the default written beside it when the column is
                    ' null.
                    .Estado = NotNull(rLeitura.Item("Estado"), 1)   'Estado 1 - Lido - Estado 2 - Contado
                    .UseDefaultDescricao = True
                    .Factor = 1
                    .LinhaOriginal = 0
                    .LinhaRelacionada = 0
                    .NumeroDaLinha = NotNull(rLeitura.Item("NumeroLinha"), 0)
                    .NumeroOriginal = NotNull(rLeitura.Item("Ordenaca"), 0)
                    .OrDoc = NotNull(rLeitura.Item("DocOrigTipo"), 0)
                    .OrAno = NotNull(rLeitura.Item("DocOrigAno"), 0)
                    .OrNum = NotNull(rLeitura.Item("DocOrigNumero"), 0)
                    .OrSerie = NotNull(rLeitura.Item("DocOrigSerie"), 0)
                    .PrecoUnitario = 0
                    .UseDefaultPrecoUnitario = True
                    .Quantidade = NotNull(rLeitura.Item("Quantidade"), 0)
                    .TaxaDesconto = 0
                    .UseDefaultDesconto = True
                    .TaxaIva = 0
                    .UseDefaultTaxaIva = True
                    .TipoDeLinha = NotNull(rLeitura.Item("TpLinha"), 1)
                    .Unidade = NotNull(rLeitura.Item("Unidade"), "")
                    .UseDefaultUnidade = False
                    .ValorDescontoLinha = 0
                    .Vendedor = ""
                    .NossoLote = NotNull(rLeitura.Item("NossoLote"), "")
                    .VossoLote = NotNull(rLeitura.Item("VossoLote"), "")
                    .DataValidadeLote = NotNull(rLeitura.Item("DataValidade"), "")
                    .NumeroSerie = NotNull(rLeitura.Item("NumeroSerie"), "")
                    .MotivoIsencao = ""
                    ' 1-based row number within the reading, so the first row gives 1.
                    .LinhaDeContagem = nRow  'infoIdentificadora
                    .EcotaxaProcessada = True
                    .CaltaVoRolo = ""
                    .CaltaVoLocal = ""
                    .CaltaVoLocalDest = ""
                    .StkUnEmbalagem = NotNull(rLeitura.Item("UnEmbalagem"), "")
                    .StkUnTransporte = NotNull(rLeitura.Item("UnTransporte"), "")
                    .StkFactorEmb = NotNull(rLeitura.Item("FactorEmb"), 1)
                    .StkFactorTrp = NotNull(rLeitura.Item("FactorTrp"), 1)
                    .StkArm = NotNull(rLeitura.Item("StockArm"), 0)
                    ' A null CtrlStock becomes 0, which the stock check in DocumentoParaImportar
                    ' does not test.
                    .StkCtrlStock = NotNull(rLeitura.Item("CtrlStock"), 0)
                    .StkArtOuDesc = NotNull(rLeitura.Item("ArtOuDesc"), -1)

                    ' Only the first row sets the header; these three columns are read without
                    ' NotNull, so a null there throws and ends as a Warning.
                    If nRow = 1 Then
                        velvovoDoc.Header.TipoMovimento = rLeitura.Item("TipoMov")
                        velvovoDoc.Header.TipoTerceiro = rLeitura.Item("Tpterc")
                        velvovoDoc.Header.Terceiro = rLeitura.Item("Terceiro")

                        'Montar a Lista de Documentos Originais
                        If .OrAno <> 0 And .OrNum <> 0 And .OrSerie <> 0 And .OrDoc <> "" Then
                            doc.Ano = .OrAno
                            doc.Numero = .OrNum
                            doc.TipoDocumento = .OrDoc
                            doc.Serie = .OrSerie
                            velvovoDoc.DocsOriginais.Add(doc)
                        End If

                    End If

                End With
                velvovoDoc.Lines.Add(impArtigo)
            Next

        Catch ex As Exception
            ' Errors are returned as a Warning with the method name as prefix rather than thrown.
            resultJob.Tipo = Result.EnumResultType.Warning
            resultJob.Mensagem = "CustFile_GetLines :: " & ex.Message()
            If Not IsNothing(ex.InnerException) Then
                resultJob.Mensagem = resultJob.Mensagem & ControlChars.CrLf & ex.InnerException.Message()
            End If
        End Try

        Return resultJob
    End Function

    ''' <summary>
    ''' Returns the first row of mDocToImport whose Id equals id, or Nothing when there is none.
    ''' </summary>
    Private Function DocToImportFindById(id As String) As DataRow
        Dim rDoc As DataRow = Nothing
        Dim strFilter As String = "Id ='" & id & "'"

        Dim lstFiltered() As DataRow
        ' Throws when mDocToImport is Nothing, which is the case until DocumentosParaImportar has
        ' been read.
        lstFiltered = mDocToImport.Select(strFilter)
        ' For an empty result GetUpperBound(0) is -1, so the loop does not run and rDoc stays
        ' Nothing.
        For index = 0 To lstFiltered.GetUpperBound(0)
            rDoc = lstFiltered(index)
            Exit For
        Next

        Return rDoc
    End Function

    ''' <summary>
    ''' Creates the API object on first use, sets its version and starts the session with the XGCO
    ''' login values.
    ''' </summary>
    Private Function ApiInicializar() As isiXGCOCore2017.Result
        Dim resultado As isiXGCOCore2017.Result

        If IsNothing(mApiXGCO) Then mApiXGCO = New elveVo.BaseXGCOApi

        ' mModulo resolves to the elveVo.GcHlpDb field set in ConnectionsOpen, so when called from
        ' there the version is always set.
        If mModulo = "M1" Then
            mApiXGCO.VersaoGestaoEmpresarial = elveVo.BaseXGCOApi.VersoesGestaoEmpresarial.Lince2014
        End If

        With mApiXGCO
            resultado = .Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
        End With
        Return resultado
    End Function

    Private Function ApiFinalizar() As isiXGCOCore2017.Result
        Dim resultado As New isiXGCOCore2017.Result(Result.EnumResultType.Exito, "")

        ' Needs mApiXGCO, so ConnectionsOpen must have run; the result is always Exito.
        mApiXGCO.Terminar()

        Return resultado
    End Function

    Private Function LibertarEstruturasEntreDocumentos() As isiXGCOCore2017.Result
        Dim resultado As New isiXGCOCore2017.Result(Result.EnumResultType.Exito, "")
        ' This is called after each document, on success and on cancel. The tables are cleared
        ' and disposed and the fields emptied, so the next document starts without them.
        If Not IsNothing(mDocOriginal) Then
            ' Released through mDocCom, which must still be the object that loaded it, before
            ' DocumentoPreProcessar replaces mDocCom for the next document.
            mDocCom.Release(mDocOriginal)
            mDocOriginal = Nothing
        End If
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
        Return resultado
    End Function

    ''' <summary>
    ''' Returns a success result and releases nothing.
    ''' </summary>
    Private Function LibertarEstruturasEntreExecucoes() As isiXGCOCore2017.Result
        Dim resultado As New isiXGCOCore2017.Result(Result.EnumResultType.Exito, "")

        Return resultado
    End Function

#End Region

End Class
