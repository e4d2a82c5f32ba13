' Turns batches of mobile readings into commercial documents, acting as an IDataProvider over the
' BaseXGCOApi and the GcHlpDb helpers. ConnectionsOpen must run first: it copies the database
' settings into GcHlpDb, picks the module, creates the logger and starts the API.
' DocumentosParaImportar then fills the cached batch table that every id-based method searches.
' For one batch, the reading rows become an IsiDocComercial whose stock is checked, the original
' document is loaded, the header is completed and the document inserted, and the original's extra
' fields are copied. Per-document state in the m-prefixed fields lasts until post-processing or
' cancellation releases it.
Imports elveVo
Imports isiXGCOCore2017
Imports isiXGCOCore2017.Logger


''' <summary>
''' One instance handles one document at a time, because DocumentoPreProcessar overwrites mDocCom,
''' mDocOriginal, mDocOriginalLines and mDocOriginalCpLiv, and the import, post-processing and
''' cancel methods read them back.
''' </summary>
Public Class DTIsiMobileBusiness
    Implements IDataProvider

    Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    ''' <summary>
    ''' Filled with the batch id whenever DocToImportFindById finds no row in the cached batch
    ''' table; the status, load and cancel methods all share this message.
    ''' </summary>
    Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    ''' <summary>
    ''' {0} receives the batch's Terminal and DataSync joined by " / ", so one text names the batch
    ''' that produced no lines.
    ''' </summary>
    Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    ''' <summary>
    ''' Erro = A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}. 
    ''' </summary>
    Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    ''' <summary>
    ''' Heading put in front of the per-article shortage lines when at least one line fails the
    ''' stock check in DocumentoParaImportar.
    ''' </summary>
    Const errNoStkNoArmazem As String = "Não existe quantidade suficiente no armazém para os artigos:"
    ''' <summary>
    ''' Filled as article, requested quantity, stock on hand and warehouse; for example article X
    ''' needing 10 with 4 in warehouse W gives "X necessita de 10 existem 4 no armazem W. ".
    ''' </summary>
    Const errNoStkNoArtigo As String = "{0} necessita de {1} existem {2} no armazem {3}. "
    Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."
    Const ParametrosArmazemOrigem As String = "001"
    Const ParametrosArmazemDestino As String = "002"
    Const ParametrosTransTipoDoc As String = "TRF"
    Const ParametrosTransSerie As Integer = 1
    Const ParametrosTransSector As String = "ANS"

    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mExtraParam01 = value
        End Set
    End Property

    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mExtraParam02 = value
        End Set
    End Property

    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mExtraParam03 = value
        End Set
    End Property

    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mExtraParam04 = value
        End Set
    End Property

    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mExtraParam05 = value
        End Set
    End Property

    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mExtraParam06 = value
        End Set
    End Property

    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mExtraParam07 = value
        End Set
    End Property

    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mExtraParam08 = value
        End Set
    End Property

    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mExtraParam09 = value
        End Set
    End Property

    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mExtraParam10 = value
        End Set
    End Property

    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mExtraParam11 = value
        End Set
    End Property

    Public Property Book As String Implements IDataProvider.Book
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mBook = value
        End Set
    End Property

    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mDataSource = value
        End Set
    End Property

    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mInitialCatalog = value
        End Set
    End Property

    Public Property Password As String Implements IDataProvider.Password
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mPassword = value
        End Set
    End Property

    Public Property User As String Implements IDataProvider.User
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mUser = value
        End Set
    End Property

    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mXGCOLogin = value
        End Set
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mXGCOPassword = value
        End Set
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property


    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mBDServer = value
        End Set
    End Property

    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mBDDataBase = value
        End Set
    End Property

    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mBDUser = value
        End Set
    End Property

    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            mBDPassword = value
        End Set
    End Property

    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String())
            Dim equivs As String()
            Dim partesDocEquivalente As String()
            Dim partOrigem As String()
            Dim partDest As String()
            Dim i As Integer = 0
            Dim chvPar As IsiDocComKeyPar = Nothing

            ' Each assignment replaces the whole list, so pairs from an earlier assignment never
            ' survive.
            mDocsEquival.Clear()

            equivs = value
            ' Parsing starts at index 1, so the array's first element is never read; blank
            ' elements are skipped without error.
            For i = 1 To equivs.Length - 1
                If equivs(i) <> "" Then
                    ' Each element must be "origin;destination", with four comma-separated origin
                    ' parts (type, series, sector, direction) and five destination parts (type,
                    ' series, sector, finalises, prints). For example "A,1,X,e;B,,Y,S,n" gives
                    ' origin A, series 1, sector X, direction "E", and destination B, series 0,
                    ' sector Y, Finaliza True. Any other part count throws, naming the set's
                    ' index.
                    partesDocEquivalente = equivs(i).Split(";"c)
                    If partesDocEquivalente.Length <> 2 Then
                        Throw New Exception("Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    partOrigem = partesDocEquivalente(0).Split(","c)
                    partDest = partesDocEquivalente(1).Split(","c)
                    If partOrigem.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    If partDest.Length <> 5 Then
                        Throw New Exception("Documento destino do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    chvPar = New IsiDocComKeyPar
                    With chvPar
                        .Origem.TipoDocumento = partOrigem(0).Trim
                        ' A blank series becomes 0; otherwise the trimmed text is converted to the
                        ' Serie type on assignment, so non-numeric text fails there.
                        .Origem.Serie = IIf(partOrigem(1).Trim = "", 0, partOrigem(1).Trim)
                        .Origem.Sector = partOrigem(2).Trim
                        .Origem.DirecaoMovimento = partOrigem(3).ToUpper.Trim

                        .Destino.TipoDocumento = partDest(0).Trim
                        .Destino.Serie = IIf(partDest(1).Trim = "", 0, partDest(1).Trim)
                        .Destino.Sector = partDest(2).Trim
                        ' Only "S", in either case, sets Finaliza or Imprime; any other value
                        ' leaves the flag as the new IsiDocComKeyPar created it.
                        If partDest(3).Trim.ToUpper = "S" Then
                            .Destino.Finaliza = True
                        End If
                        If partDest(4).Trim.ToUpper = "S" Then
                            .Destino.Imprime = True
                        End If
                    End With

                    mDocsEquival.Add(chvPar)
                End If
            Next
        End Set
    End Property

    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Try
                ' Each read queries the database again and replaces the cached table that
                ' DocToImportFindById searches, so this property has to be read before any
                ' id-based method, or they search a stale or missing table.
                mDocToImport = GcHlpDb.GenericBusinessLeiturasNotImportedGet("'S','E'", GcHlpDb.EstadoLeitura.Importar)
            Catch ex As Exception
                ' On a failed query the cache becomes an empty table with the expected columns, so
                ' later lookups find no row and report errDocIdInvalido instead of throwing.
                mDocToImport = BuildDocumentsList()
            End Try
            Return mDocToImport
        End Get
    End Property

    ''' <summary>
    ''' Marks the batch as being processed; an unknown id and any exception are both returned as an
    ''' error Result, never thrown.
    ''' </summary>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim res As Result = New Result(Result.EnumResultType.sucesso, "")
        Dim drDoc As DataRow = Nothing

        Try
            drDoc = DocToImportFindById(id)

            If Not IsNothing(drDoc) Then
                ' The batch is keyed by its Terminal and Datasync values; the Result from the
                ' state update is returned as it is.
                res = GcHlpDb.GenericBusinessLeiturasEstadoSet(drDoc("Terminal"), drDoc("Datasync"), GcHlpDb.EstadoLeitura.EmProcessamento)
            Else
                res.Tipo = Result.EnumResultType.erro
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return res
    End Function
    ''' <summary>
    ''' Builds the document to import from the batch's reading rows and always returns it, with the
    ''' outcome copied into its Res. Each step runs only while res is still successful: lookup, line
    ''' loading, empty check, document-type settings and finally the stock check.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As IsiDocComercial Implements IDataProvider.DocumentoParaImportar

        Dim DocComercial As New IsiDocComercial
        Dim res As New Result(Result.EnumResultType.sucesso, "")
        Dim drDoc As DataRow = Nothing

        Try
            drDoc = DocToImportFindById(id)
            If IsNothing(drDoc) Then
                res.Tipo = Result.EnumResultType.erro
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            ' Set even when the id was not found, so the returned document still carries the id
            ' its error refers to.
            DocComercial.Header.ExternalId = id

            If res.Tipo = Result.EnumResultType.sucesso Then
                ' CustFile_GetLines also fills the header (type, series, third party) from the
                ' first reading row, which the document-type lookup below depends on.
                res = CustFile_GetLines(drDoc.Item("Terminal"), drDoc.Item("Datasync"), DocComercial)
            End If

            ' A batch whose readings gave no rows is turned into an error here, even though the
            ' line loading itself succeeded.
            If res.Tipo = Result.EnumResultType.sucesso And DocComercial.Lines.Count = 0 Then
                res.Tipo = Result.EnumResultType.erro
                res.Mensagem = String.Format(errNoValidLines, drDoc.Item("Terminal") & " / " & drDoc.Item("DataSync"))
            End If

            If res.Tipo = Result.EnumResultType.sucesso Then
                DocComercial.Header.SaidaDeStock = False
                ' Single quotes in the type code are doubled so the filter literal stays intact; a
                ' code O'K becomes 'O''K'.
                Dim dtDocs As DataTable = GcHlpDb.TiposDocumentoGet("CODIGO='" & Replace(DocComercial.Header.TipoDocumento, "'", "''") & "' ", "")

                If dtDocs.Rows.Count > 0 Then
                    Dim drDocEmp As DataRow = dtDocs.Rows.Item(0)
                    DocComercial.Header.ModeloImpressao = GcHlpDb.NotNull(drDocEmp.Item("Emissao1"), "")
                    ' Only TPFSTC 2 makes the document a stock exit; 0, 1, a null (read as 0) and
                    ' any other value keep the False set just above. A type code not found in the
                    ' table leaves it False too.
                    Select Case GcHlpDb.NotNull(drDocEmp.Item("TPFSTC"), 0)
                        Case Is = 0
                            DocComercial.Header.SaidaDeStock = False
                        Case Is = 1
                            DocComercial.Header.SaidaDeStock = False
                        Case Is = 2
                            DocComercial.Header.SaidaDeStock = True
                    End Select
                End If

            End If

            'Se não é Stocks Só valida Documento original e não valida Stock.
            If res.Tipo = Result.EnumResultType.sucesso And DocComercial.Header.SaidaDeStock Then
                Dim sErrores As String = String.Empty
                For Each Linha As IsiDocComLine In DocComercial.Lines
                    ' Only lines whose CtrlStock is -1 are checked, and all shortages are
                    ' collected before failing, so one message lists every article. A line asking
                    ' for 10 with StockArm 4 fails; asking for 4 passes.
                    If Linha.StkCtrlStock = -1 Then
                        If Linha.Quantidade > Linha.StkArm Then
                            sErrores = sErrores & String.Format(errNoStkNoArtigo, Linha.Artigo, Linha.Quantidade, Linha.StkArm, Linha.Armazem) & vbNewLine
                        End If
                    End If
                Next
                If Not sErrores = String.Empty Then
                    sErrores = errNoStkNoArmazem & vbNewLine & sErrores
                    res.Tipo = Result.EnumResultType.erro
                    res.Mensagem = sErrores
                End If
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
        ' Res is copied field by field onto the document, so the caller reads the outcome from the
        ' returned object rather than from a separate value.
        DocComercial.Res.Tipo = res.Tipo
        DocComercial.Res.Mensagem = res.Mensagem
        DocComercial.Res.Erro = res.Erro
        Return DocComercial
    End Function

    ''' <summary>
    ''' Marks the batch as processed. Unlike the other state changes, nothing here is caught, so a
    ''' failure in the lookup or in the state update reaches the caller as an exception.
    ''' </summary>
    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim drDoc As DataRow = Nothing
        Dim res As Result = New Result(Result.EnumResultType.sucesso, "")

        drDoc = DocToImportFindById(id)

        If Not IsNothing(drDoc) Then
            res = GcHlpDb.GenericBusinessLeiturasEstadoSet(drDoc("Terminal"), drDoc("Datasync"), GcHlpDb.EstadoLeitura.Processado)
        Else
            res.Tipo = Result.EnumResultType.erro
            res.Mensagem = String.Format(errDocIdInvalido, id)
        End If

        Return res
    End Function

    ''' <summary>
    ''' Prepares the per-document state the later steps use. A new DocumentoComercial is built over
    ''' mApiXGCO, so ConnectionsOpen must have run. Only the first entry of DocsOriginais is used.
    ''' </summary>
    Public Sub DocumentoPreProcessar(doc As IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Dim res As Result = New Result(Result.EnumResultType.sucesso, "")

        Try
            mDocCom = New DocumentoComercial(mApiXGCO)
            If Not IsNothing(doc) Then
                If doc.DocsOriginais.Count > 0 Then
                    ' Load reports failure through res; on failure the original's lines are not
                    ' read, but the error is written to doc.Res and the extra-field read below
                    ' still runs.
                    mDocOriginal = mDocCom.Load(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano, res)
                    If res.Tipo = Result.EnumResultType.sucesso Then
                        mDocOriginalLines = GcHlpDb.DocGcLinGenericGet(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano)
                    Else
                        doc.Res.Tipo = Result.EnumResultType.erro
                        doc.Res.Mensagem = res.Mensagem
                    End If
                    ' Kept in mDocOriginalCpLiv; DocumentoPosProcessar copies it to the new
                    ' document and DocumentoCancelarProcessamento uses its row count to decide
                    ' whether to delete that copy.
                    mDocOriginalCpLiv = GcHlpDb.DocGcCabCpLivresGet(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano)
                End If
            End If

        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.erro
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem = doc.Res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Completes the header, defaults blank warehouses, then inserts the document through the
    ''' DocumentoComercial built in DocumentoPreProcessar. The outcome goes to isiDoc.Res, with any
    ''' exception message prefixed by the method name.
    ''' </summary>
    Public Sub DocumentoImportar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoImportar
        Dim res As Result = New Result(Result.EnumResultType.sucesso, "")
        Try
            res = DocComercialBuildHeader(isiDoc)

            For Each Linha As IsiDocComLine In isiDoc.Lines
                ' Lines without a warehouse get mExtraParam03; this runs even when the header step
                ' failed, but the insert below does not.
                If Linha.Armazem = "" Then
                    Linha.Armazem = mExtraParam03
                End If
            Next

            If res.Tipo = Result.EnumResultType.sucesso Then
                ' mDocOriginalLines is Nothing when the batch has no original document or its load
                ' failed, and it is passed on as it is.
                res = mDocCom.InsertFromIsiDoc(isiDoc, mDocOriginalLines)
            End If
        Catch ex As Exception
            res.Tipo = Result.EnumResultType.erro
            res.Mensagem = "DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
        isiDoc.Res.Tipo = res.Tipo
        isiDoc.Res.Mensagem = res.Mensagem
    End Sub

    ''' <summary>
    ''' Copies the original document's extra-field row to the new document, then releases the
    ''' per-document state. Nothing is copied when pre-processing read no original or it had no such
    ''' row.
    ''' </summary>
    Public Sub DocumentoPosProcessar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim dtDocCpLivres As DataTable
        Dim drOriginal As DataRow
        Dim colCpLivres As DataColumn
        Try
            If Not IsNothing(mDocOriginalCpLiv) Then
                If mDocOriginalCpLiv.Rows.Count > 0 Then
                    ' Read only to obtain a table with the right columns for the new document's
                    ' key; the new row is built from that table's schema.
                    dtDocCpLivres = GcHlpDb.DocGcCabCpLivresGet(isiDoc.Header.TipoDocumento, isiDoc.Header.NossoNoDocumento, isiDoc.Header.Serie, isiDoc.Header.Ano)
                    drOriginal = dtDocCpLivres.NewRow
                    ' The loop walks the new document's columns and reads each one by name from
                    ' the original's first row, so every column of the target table has to exist
                    ' in the original's table.
                    For Each colCpLivres In dtDocCpLivres.Columns
                        drOriginal.Item(colCpLivres.ColumnName) = mDocOriginalCpLiv.Rows(0).Item(colCpLivres.ColumnName)
                    Next
                    ' The copied key columns are overwritten so that the row belongs to the new
                    ' document rather than to the original.
                    drOriginal.Item("TIPODOC") = isiDoc.Header.TipoDocumento
                    drOriginal.Item("SERIE") = isiDoc.Header.Serie
                    drOriginal.Item("NDOC") = isiDoc.Header.NossoNoDocumento
                    drOriginal.Item("ANO") = isiDoc.Header.Ano
                    GcHlpDb.DocGcCabCpLivresAdd(drOriginal)
                End If
            End If
            ' The release is reached only when the copy succeeds; after an exception the
            ' per-document structures stay until the next release.
            LibertarEstruturasEntreDocumentos()

        Catch ex As Exception
            isiDoc.Res.Tipo = Result.EnumResultType.erro
            isiDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                isiDoc.Res.Mensagem = isiDoc.Res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Undoes a partial import in this order: delete the created document, delete the
    ''' extra-field row copied from the original, then put the batch back to the aprovada state
    ''' so it can be picked up again. A document that was made and could not be deleted keeps its
    ''' extra fields and its batch out of the list, and that failure is returned; otherwise the
    ''' returned value reports the last step that ran.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(isiDoc As IsiDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim res As Result = New Result(Result.EnumResultType.sucesso, "")
        Dim drDoc As DataRow = Nothing
        Dim Header As IsiDocComHeader

        Try
            ' A zero number means no document was inserted, because DocComercialBuildHeader sets
            ' it to 0 before the insert assigns one; in that case nothing is deleted.
            If Not isiDoc.Header.NossoNoDocumento = 0 Then
                Header = isiDoc.Header
                res = mDocCom.Delete(Header.TipoDocumento, Header.NossoNoDocumento, Header.Serie, Header.Ano)
                Header = Nothing
            End If

            ' Both conditions are evaluated, since And does not short-circuit; IsNothing itself
            ' does not throw, so a missing table only skips the block.
            If Not IsNothing(mDocOriginalCpLiv) And res.Tipo = Result.EnumResultType.sucesso Then
                If mDocOriginalCpLiv.Rows.Count > 0 Then
                    res = GcHlpDb.DocGcCabCpLivresDel(isiDoc.Header.TipoDocumento, isiDoc.Header.NossoNoDocumento, isiDoc.Header.Serie, isiDoc.Header.Ano)
                End If
            End If

            ' The batch is looked up by the ExternalId set in DocumentoParaImportar, so the cached
            ' batch table must still hold it.
            drDoc = DocToImportFindById(isiDoc.Header.ExternalId)

            If Not IsNothing(drDoc) Then
                ' The reset also happens after a failed delete when CriouDocumento is False, as
                ' nothing was left behind; after a failed delete of a created document the batch
                ' keeps its state and the failure is returned.
                If res.Tipo = Result.EnumResultType.sucesso Or Not isiDoc.Header.CriouDocumento Then res = GcHlpDb.GenericBusinessLeiturasEstadoSet(drDoc("Terminal"), drDoc("Datasync"), GcHlpDb.EstadoLeitura.aprovada)
            Else
                res.Tipo = Result.EnumResultType.erro
                res.Mensagem = String.Format(errDocIdInvalido, isiDoc.Header.ExternalId)
            End If
            ' Releasing here makes the next DocumentoPreProcessar start from empty per-document
            ' state; the release is skipped if an earlier step throws.
            LibertarEstruturasEntreDocumentos()

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Must run before every other method: it fills the shared GcHlpDb connection fields, builds
    ''' the logger used by SysLog and starts the API that DocumentoPreProcessar needs.
    ''' </summary>
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword
        ' Compared in upper case, so "m6" selects "M6"; any other value leaves GcHlpDb.mModulo as
        ' it was. ExtraParam05 must have been set, because ToUpper is called on it.
        If mExtraParam05.ToUpper = "M5" Then
            GcHlpDb.mModulo = "M5"
        ElseIf mExtraParam05.ToUpper = "M6" Then
            GcHlpDb.mModulo = "M6"
        End If

        ' The logger source text carries the module chosen just above, for example "isiMobile M6".
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString(), "isiMobile " & GcHlpDb.mModulo, "Sistema")
        Return ApiInicializar()
    End Function

    ''' <summary>
    ''' Clears the equivalence pairs and ends the API session; the returned Result is always a
    ''' success, since ApiFinalizar builds it without checking Terminar.
    ''' </summary>
    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        If Not IsNothing(mDocsEquival) Then
            mDocsEquival.Clear()
        End If
        Return ApiFinalizar()
    End Function
    ''' <summary>
    ''' Writes through the logger created in ConnectionsOpen, so it needs that call to have run
    ''' first.
    ''' </summary>
    Public Sub SysLog(texto As String, tipo As LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

    ''' <summary>
    ''' Builds an empty table with the same columns as the batch list, used as the cache when the
    ''' batch query fails, so Select on it returns no rows.
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim dt As New DataTable
        Dim dcID As DataColumn = New DataColumn("ID", System.Type.GetType("System.String"))
        Dim dcNome As DataColumn = New DataColumn("FileName", System.Type.GetType("System.String"))
        Dim dcTerminal As DataColumn = New DataColumn("Terminal", System.Type.GetType("System.String"))
        Dim dcDataSync As DataColumn = New DataColumn("DataSync", System.Type.GetType("System.String"))
        Dim dcTerceiro As DataColumn = New DataColumn("Terceiro", System.Type.GetType("System.String"))
        Dim dcTerceiroNome As DataColumn = New DataColumn("TerceiroNome", System.Type.GetType("System.String"))
        Dim dcDocOrTipo As DataColumn = New DataColumn("DocOrTipo", System.Type.GetType("System.String"))
        Dim dcDocOrSerie As DataColumn = New DataColumn("DocOrSerie", System.Type.GetType("System.String"))
        Dim dcDocOrNumero As DataColumn = New DataColumn("DocOrNumero", System.Type.GetType("System.String"))
        Dim dcDocOrAno As DataColumn = New DataColumn("DocOrAno", System.Type.GetType("System.String"))
        Dim dcEstado As DataColumn = New DataColumn("Estado", System.Type.GetType("System.Int32"))

        dt.Columns.AddRange({dcID, dcNome, dcTerminal, dcDataSync, dcTerceiro, dcTerceiroNome, dcDocOrTipo, dcDocOrSerie, dcDocOrNumero, dcDocOrAno, dcEstado})

        Return dt
    End Function
    ''' <summary>
    ''' Completes the header before insertion. Date, origin and a zero number are always set; the
    ''' rest comes from the loaded original when the batch has one, or from the third party's record
    ''' and fixed defaults otherwise. Exceptions are returned as an error Result.
    ''' </summary>
    Private Function DocComercialBuildHeader(isiDoc As IsiDocComercial) As Result
        Dim res As New Result(Result.EnumResultType.sucesso, "")
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing

        Try
            With isiDoc.Header
                ' The document date is today as text in day-month-year form, for example
                ' "05-03-2024" style, regardless of the reading times.
                .Data = DateTime.Now.ToString("dd-MM-yyyy")
                .Origem = BaseXGCOApi.NextOrigemDocumento.Interno
                .NossoNoDocumento = 0

                ' When the batch names an original but its load failed, mDocOriginal is Nothing
                ' and no field is copied, so the header keeps what the reading rows set; the
                ' defaults in the other branch are not applied either.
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
                        ' A blank load date on the original means no load moment was recorded, so
                        ' one is computed; otherwise the original's date and time are copied
                        ' together.
                        If mDocOriginal.Cab.DataCarga = "" Then
                            .DataCarga = DateAdd("n", 30, Now).ToString("dd-MM-yyyy")
                            ' The load moment is the current time plus 30 minutes. At 23:45
                            ' this gives 00:15 on tomorrow's DataCarga.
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
                    ' The third-party code has its quotes doubled for the filter. A supplier gives
                    ' only the tax number; a client also gives the salesperson; when no record
                    ' matches, both keep the reading values.
                    If .TipoTerceiro = IsiDocComHeader.EnumTipoTerceiro.Fornecedor Then
                        dt = GcHlpDb.FornecedoresGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", GcHlpDb.Atributos.Todos)
                        If dt.Rows.Count > 0 Then
                            dr = dt.Rows.Item(0)
                            .NumeroContribuinte = dr.Item("NCONTRIB")
                        End If
                    ElseIf .TipoTerceiro = IsiDocComHeader.EnumTipoTerceiro.Cliente Then
                        dt = GcHlpDb.ClientesGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", GcHlpDb.Atributos.Todos)
                        If dt.Rows.Count > 0 Then
                            dr = dt.Rows.Item(0)
                            .Vendedor = dr.Item("VENDEDOR")
                            .NumeroContribuinte = dr.Item("NCONTRIB")
                        End If
                    End If
                    .DataCarga = DateAdd("n", 30, Now).ToString("dd-MM-yyyy")
                    .HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")
                    ' Fixed values for documents without an original: price type 6, currency EUR,
                    ' VAT not included, and all the reference and FE fields blank.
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
            End With
        Catch ex As Exception
            res.Tipo = Result.EnumResultType.erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Reads the batch's rows and adds one line per row, plus an associated-article line per row
    ''' when enabled; the first row also fills the header and the original document key. Any
    ''' exception, including a null in a column read without NotNull, becomes an error Result
    ''' prefixed with the method name.
    ''' </summary>
    Public Function CustFile_GetLines(sTerminal As String, sDataSync As String, isiDoc As IsiDocComercial) As Result
        Dim res As Result = New Result(Result.EnumResultType.sucesso, "")
        Dim newLn As IsiDocComLine = Nothing
        Dim newLnAssoc As IsiDocComLine = Nothing
        Dim dt As DataTable = Nothing
        Dim DocOriginais As IsiDocComKey = New IsiDocComKey
        Dim numLinha As Integer = 0

        Try
            dt = GcHlpDb.GenericBusinessLeiturasGet(sTerminal, sDataSync)
            'Colocar informação de contagens mobile no documento destino.

            For Each dr As DataRow In dt.Rows
                ' numLinha both numbers the lines and marks the first row, which is the only one
                ' whose header columns are read.
                numLinha += 1
                newLn = New IsiDocComLine
                With newLn
                    .Armazem = GcHlpDb.NotNull(dr.Item("Armazem"), "")
                    .Artigo = GcHlpDb.NotNull(dr.Item("Artigo"), "")
                    .Desconto = GcHlpDb.NotNull(dr.Item("DescLinTxt"), "")
                    .DescontoValor = 0
                    .Descricao = GcHlpDb.NotNull(dr.Item("Descricao"), "")
                    .Estado = GcHlpDb.NotNull(dr.Item("Estado"), 1)
                    .UseDefaultDescricao = False
                    .Factor = 1
                    .LinhaOriginal = 0
                    .LinhaRelacionada = 0
                    .NumeroDaLinha = GcHlpDb.NotNull(dr.Item("NumeroLinha"), 0)
                    .NumeroOriginal = GcHlpDb.NotNull(dr.Item("Ordenaca"), 0)
                    .OrDoc = GcHlpDb.NotNull(dr.Item("DocOrigTipo"), 0)
                    .OrAno = GcHlpDb.NotNull(dr.Item("DocOrigAno"), 0)
                    .OrNum = GcHlpDb.NotNull(dr.Item("DocOrigNumero"), 0)
                    .OrSerie = GcHlpDb.NotNull(dr.Item("DocOrigSerie"), 0)
                    .PrecoUnitario = GcHlpDb.NotNull(dr.Item("PrecoUnitario"), 0)
                    .UseDefaultPrecoUnitario = False
                    .Quantidade = GcHlpDb.NotNull(dr.Item("Quantidade"), 0)

                    .TaxaDesconto = GcHlpDb.NotNull(dr.Item("DescLin"), 0)
                    .UseDefaultDesconto = False
                    .TaxaIva = 0
                    .UseDefaultTaxaIva = True
                    .TipoDeLinha = GcHlpDb.NotNull(dr.Item("TpLinha"), 1)
                    .Unidade = GcHlpDb.NotNull(dr.Item("Unidade"), "")
                    .UseDefaultUnidade = False
                    .ValorDescontoLinha = 0
                    .Vendedor = ""
                    .NossoLote = GcHlpDb.NotNull(dr.Item("NossoLote"), "")
                    .VossoLote = GcHlpDb.NotNull(dr.Item("VossoLote"), "")
                    .DataValidadeLote = GcHlpDb.NotNull(dr.Item("DataValidade"), "")
                    .NumeroSerie = GcHlpDb.NotNull(dr.Item("NumeroSerie"), "")
                    .MotivoIsencao = ""
                    .LinhaDeContagem = numLinha
                    .EcotaxaProcessada = True
                    .CaltaVoRolo = ""
                    .CaltaVoLocal = ""
                    .CaltaVoLocalDest = ""
                    .StkUnEmbalagem = GcHlpDb.NotNull(dr.Item("UnEmbalagem"), "")
                    .StkUnTransporte = GcHlpDb.NotNull(dr.Item("UnTransporte"), "")
                    .StkFactorEmb = GcHlpDb.NotNull(dr.Item("FactorEmb"), 1)
                    .StkFactorTrp = GcHlpDb.NotNull(dr.Item("FactorTrp"), 1)
                    .StkArm = GcHlpDb.NotNull(dr.Item("StockArm"), 0)
                    .StkCtrlStock = GcHlpDb.NotNull(dr.Item("CtrlStock"), 0)
                    .StkArtOuDesc = GcHlpDb.NotNull(dr.Item("ArtOuDesc"), -1)

                    ' Header values come from the first row only, so later rows with different
                    ' TipoMov, Terceiro or Dest_ columns do not change the document.
                    If numLinha = 1 Then
                        'Copiar informação específica do Documento de stock para o destino
                        isiDoc.Header.TipoMovimento = dr.Item("TipoMov")
                        isiDoc.Header.TipoTerceiro = dr.Item("Tpterc")
                        isiDoc.Header.Terceiro = dr.Item("Terceiro")
                        isiDoc.Header.DescontoCabecalho = GcHlpDb.NotNull(dr.Item("DescCab"), 0)

                        isiDoc.Header.TipoDocumento = GcHlpDb.NotNull(dr.Item("Dest_TpDoc"), "")
                        isiDoc.Header.Serie = GcHlpDb.NotNull(dr.Item("Dest_Serie"), 0)
                        isiDoc.Header.Sector = GcHlpDb.NotNull(dr.Item("Dest_Sector"), "")
                        ' Each flag is True only for an exact "S"; a null is read as "N" and gives
                        ' False.
                        isiDoc.Header.Finaliza = IIf(GcHlpDb.NotNull(dr.Item("Dest_Finaliza"), "N") = "S", True, False)
                        isiDoc.Header.GeraMovContabilistico = IIf(GcHlpDb.NotNull(dr.Item("Dest_GeraCtb"), "N") = "S", True, False)
                        isiDoc.Header.Imprime = IIf(GcHlpDb.NotNull(dr.Item("Dest_Imprime"), "N") = "S", True, False)

                        ' The original key is added only when all four parts are set; a row with
                        ' OrAno 0 adds none, and DocComercialBuildHeader then takes its defaults
                        ' branch. At most one key is added, since only the first row reaches here.
                        If .OrAno <> 0 And .OrNum <> 0 And .OrSerie <> 0 And .OrDoc <> "" Then
                            DocOriginais.Ano = .OrAno
                            DocOriginais.Numero = .OrNum
                            DocOriginais.TipoDocumento = .OrDoc
                            DocOriginais.Serie = .OrSerie
                            isiDoc.DocsOriginais.Add(DocOriginais)
                        End If

                    End If

                End With

                isiDoc.Lines.Add(newLn)

                Dim strCodigoArtAssociado As String = GcHlpDb.NotNull(dr.Item("ArtAssoc"), "")

                ' Enabled by mExtraParam06 being "S" in either case; the extra line copies the
                ' warehouse, line numbers and quantity of its reading line and leaves price,
                ' description and unit to their defaults.
                If mExtraParam06.ToUpper = "S" And strCodigoArtAssociado <> "" Then
                    ' numLinha counts both read lines and associated lines. Example: row A with
                    ' an associated article and row B give LinhaDeContagem 1, 2 and 3.
                    numLinha += 1
                    newLnAssoc = New IsiDocComLine
                    With newLnAssoc
                        .Armazem = newLn.Armazem
                        .Artigo = strCodigoArtAssociado
                        .Desconto = ""
                        .DescontoValor = 0
                        .UseDefaultDescricao = True
                        .Factor = 1
                        .LinhaOriginal = 0
                        .LinhaRelacionada = 0
                        .NumeroDaLinha = newLn.NumeroDaLinha
                        .NumeroOriginal = newLn.NumeroOriginal
                        .LinhaDeContagem = numLinha
                        .UseDefaultPrecoUnitario = True
                        .Quantidade = newLn.Quantidade
                        .TaxaDesconto = 0
                        .UseDefaultDesconto = False
                        .TaxaIva = 0
                        .UseDefaultTaxaIva = True
                        .TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                        .UseDefaultUnidade = True
                        .ValorDescontoLinha = 0
                        .Vendedor = newLn.Vendedor
                    End With
                    isiDoc.Lines.Add(newLnAssoc)
                End If

            Next

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.erro
            res.Mensagem = "CustFile_GetLines :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Searches the cached batch table filled by DocumentosParaImportar, doubling quotes in the id
    ''' for the filter; it returns the first matching row or Nothing.
    ''' </summary>
    Private Function DocToImportFindById(id As String) As DataRow
        Dim dataRowRes As DataRow = Nothing
        Dim drsRes() As DataRow
        Dim i As Integer

        Dim whereClause As String = "Id ='" & Replace(id, "'", "''") & "'"
        drsRes = mDocToImport.Select(whereClause)

        ' With no match the upper bound is -1, so the loop does not run and Nothing is returned;
        ' with several matches only the first is kept.
        For i = 0 To drsRes.GetUpperBound(0)
            dataRowRes = drsRes(i)
            Exit For
        Next

        Return dataRowRes
    End Function

    ''' <summary>
    ''' The API object is created once and reused on later calls, with the 2017 version set only
    ''' when the module is "M6" at creation; Inicializar runs on every call with the stored
    ''' credentials.
    ''' </summary>
    Private Function ApiInicializar() As Result
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
            If GcHlpDb.mModulo = "M6" Then
                mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.Prj_2017
            End If
        End If
        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function

    ''' <summary>
    ''' Needs the API object created by ApiInicializar; the Result is built as success before
    ''' Terminar runs and is not changed by it.
    ''' </summary>
    Private Function ApiFinalizar() As Result
        Dim nRes As Result = New Result(Result.EnumResultType.sucesso, "")
        mApiXGCO.Terminar()
        Return nRes
    End Function

    ''' <summary>
    ''' Releases the loaded original through mDocCom and clears and disposes both tables, setting
    ''' each field to Nothing so later checks see no per-document state. The Result is always a
    ''' success.
    ''' </summary>
    Private Function LibertarEstruturasEntreDocumentos() As Result
        Dim res As New Result(Result.EnumResultType.sucesso, "")

        If Not IsNothing(mDocOriginal) Then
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

        Return res
    End Function

    Private Function LibertarEstruturasEntreExecucoes() As Result

        Dim res As New Result(Result.EnumResultType.sucesso, "")

        Return res
    End Function

    Private mBook As String
    Private mDataSource As String
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String

    Private mBDServer As String
    Private mBDDataBase As String
    Private mBDUser As String
    Private mBDPassword As String
    Private mXGCOPercWin As String
    Private mXGCOPercLog As String
    Private mXGCOEmpresa As String
    Private mXGCOLogin As String
    Private mXGCOPassword As String
    Private mXGCOLoginAlt As String
    Private mXGCOPasswordAlt As String

    Private mExtraParam01 As String
    Private mExtraParam02 As String
    ''' <summary>
    ''' Set through ExtraParam03; the warehouse given to document lines that arrive without one in
    ''' DocumentoImportar.
    ''' </summary>
    Private mExtraParam03 As String
    Private mExtraParam04 As String
    ''' <summary>
    ''' Set through ExtraParam05; "M5" or "M6" selects the GcHlpDb module and, for "M6", the 2017
    ''' API version.
    ''' </summary>
    Private mExtraParam05 As String
    ''' <summary>
    ''' Set through ExtraParam06; "S" turns on the extra lines for associated articles in
    ''' CustFile_GetLines.
    ''' </summary>
    Private mExtraParam06 As String
    Private mExtraParam07 As String
    Private mExtraParam08 As String
    Private mExtraParam09 As String
    Private mExtraParam10 As String
    Private mExtraParam11 As String

    Private mApiXGCO As BaseXGCOApi
    ''' <summary>
    ''' Cache of batches awaiting import, replaced on each read of DocumentosParaImportar and
    ''' searched by every id-based method.
    ''' </summary>
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Filled by the DocumentosEquivalencias setter and cleared by ConnectionsClose.
    ''' </summary>
    Private mDocsEquival As List(Of IsiDocComKeyPar) = New List(Of IsiDocComKeyPar)
    ''' <summary>
    ''' Rebuilt for each document in DocumentoPreProcessar; it inserts, deletes and releases
    ''' documents for the later steps.
    ''' </summary>
    Private mDocCom As DocumentoComercial = Nothing

    ''' <summary>
    ''' Declared as Object, so the header fields copied in DocComercialBuildHeader are resolved late
    ''' and a missing member fails only at run time.
    ''' </summary>
    Private mDocOriginal As Object
    Private mDocOriginalLines As DataTable
    Private mDocOriginalCpLiv As DataTable
    Private mAlterouLinhasOriginal As Boolean = False
    Private mSysLog As Logger = Nothing
End Class
