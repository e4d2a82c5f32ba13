' Imports a commercial document described by an IsiDocComercial into the XGCO API.
' InsertFromIsiDoc either allocates and fills a new document header or reads an existing document,
' then walks the input lines and adds item, informative, lot and serial-number entries through the
' private DocNxt helpers. Consecutive lines for the same article and warehouse are merged into one
' document line when they carry serial numbers or lots, and quantities can be drawn from a table
' of original-document lines. After the lines, rebates and optional SAF-T total adjustments are
' applied, then the document is finalized and optionally posted to accounting. Load, Release and
' Delete pass straight through to the same API instance.
Imports isiXGCOCore2017

''' <summary>
''' Holds only an API handle and an optional adjustment article code, so each InsertFromIsiDoc call
''' works only on the document it allocates or reads.
''' </summary>
Public Class DocumentoComercial

    ''' <summary>
    ''' API instance used for every allocation, read, finalization and release in this class; the
    ''' class never creates one itself.
    ''' </summary>
    Private mXGCOApi As BaseXGCOApi
    ''' <summary>
    ''' Article code for total-adjustment lines; while empty, DocNxtLinAjusteAdd adds a generic
    ''' movement line described by text instead of an article line.
    ''' </summary>
    Public Property CodArtAjustes As String

    ''' <summary>
    ''' CodArtAjustes starts empty, so adjustment lines stay generic until a caller assigns an
    ''' article code.
    ''' </summary>
    Public Sub New(ByVal xApi As BaseXGCOApi)
        mXGCOApi = xApi
        CodArtAjustes = ""
    End Sub

    ''' <summary>
    ''' Returns the final Result and also copies Tipo and Mensagem into isidoc.Res on the normal
    ''' path. oDocOriginal may be Nothing, in which case line quantities are used as given;
    ''' otherwise its NUMLINHA/QUANT rows are consumed and decremented in place.
    ''' </summary>
    Public Function InsertFromIsiDoc(ByVal isidoc As IsiDocComercial, ByVal oDocOriginal As DataTable) As Result
        Dim mResult As New Result(Result.EnumResultType.NoError, String.Empty)
        Dim mResultAux As New Result(Result.EnumResultType.NoError, String.Empty)
        Dim docCom As Object = Nothing
        Dim docLin As IsiDocComLine = Nothing
        Dim strDocOriginal As String = String.Empty
        ' Tells DocComercialFinalizar whether the document was allocated here (True) or read with
        ' DocComercialLer (False).
        Dim criandoDoc As Boolean = False
        Try

            ' A zero document number or external numbering builds a new document; any other number
            ' is read as an existing document and extended. With external numbering the supplied
            ' NossoNoDocumento is copied into the new header.
            If isidoc.Header.NossoNoDocumento = 0 Or isidoc.Header.NumeracaoExterna = True Then
                docCom = mXGCOApi.DocComercialAlocar()
                ' A Nothing allocation means the API failed; its Estado becomes the result and
                ' each later step is skipped by its NoError check.
                If IsNothing(docCom) Then
                    mResult = mXGCOApi.Estado
                End If
                If mResult.Tipo = Result.EnumResultType.NoError Then
                    criandoDoc = True
                    With isidoc.Header
                        docCom.cab.TipoDocumento = .TipoDocumento
                        docCom.cab.Sector = .Sector

                        docCom.cab.Serie = .Serie
                        docCom.cab.Data = .Data
                        docCom.cab.NossoNoDocumento = .NossoNoDocumento
                        docCom.Cab.CodigoPostalDescarga = .CodigoPostalDescarga
                        docCom.Cab.MoradaDescarga = .MoradaDescarga
                        docCom.Cab.LocalDescarga = .LocalDescarga
                        docCom.Cab.PaisDescarga = .PaisDescarga
                        docCom.Cab.Observacoes = .Observacoes
                        docCom.Cab.OndeCobrar = .OndeCobrar
                        docCom.Cab.OndeEntregarDoc = .OndeEntregarDoc
                        docCom.Cab.OndeEnviarDoc = .OndeEnviarDoc
                        docCom.cab.TipoTerceiro = .TipoTerceiro
                        docCom.cab.Moeda = .Moeda
                        docCom.cab.RegimeIva = .RegimeIva
                        docCom.cab.Terceiro = .Terceiro
                        docCom.cab.VossoNoDocumento = .VossoNoDocumento
                        docCom.cab.DescontoCabecalho = .DescontoCabecalho
                        docCom.cab.Vendedor = .Vendedor
                        docCom.cab.NumeroContribuinte = .NumeroContribuinte

                        docCom.Cab.DataCarga = .DataCarga
                        docCom.Cab.HoraCarga = .HoraCarga
                        docCom.Cab.IvaIncluido = .IVAIncluido
                        docCom.Cab.Matricula = .Matricula
                        docCom.Cab.MatriculaReboque = .MatriculaReboque
                        docCom.Cab.MeioDeTransporte = .MeioDeTransporte
                        docCom.Cab.ModoExpedicao = .ModoExpedicao
                        docCom.Cab.TipoPreco = .TipoPreco
                        docCom.Cab.Processo = .Processo

                        ' A missing or empty original reference code is stored as 0 rather than
                        ' left unset.
                        If IsNothing(.DOCREFNUMBERCODE_ORIGINAL) Then
                            docCom.cab.DocRefNumberCodeOriginal = 0
                        ElseIf .DOCREFNUMBERCODE_ORIGINAL = "" Then
                            docCom.cab.DocRefNumberCodeOriginal = 0
                        Else
                            docCom.cab.DocRefNumberCodeOriginal = .DOCREFNUMBERCODE_ORIGINAL
                        End If
                        ' Missing optional header texts are stored as empty strings.
                        docCom.cab.DocRefNumberOriginal = IIf(IsNothing(.DOCREFNUMBER_ORIGINAL), "", .DOCREFNUMBER_ORIGINAL)
                        docCom.cab.FEGLNEmpresa = IIf(IsNothing(.FEGLNEMPRESA), "", .FEGLNEMPRESA)
                        docCom.cab.FEIdDepTerceiro = IIf(IsNothing(.FEIDDEPTERCEIRO), "", .FEIDDEPTERCEIRO)
                        docCom.cab.FETpDocOutro = IIf(IsNothing(.FETPDOCOUTRO), "", .FETPDOCOUTRO)
                        docCom.cab.DtPrestacao = IIf(IsNothing(.DTPRESTACAO), "", .DTPRESTACAO)
                        ' This Origem is provisional: it is overwritten below from the series
                        ' configuration.
                        docCom.Origem = .Origem

                        docCom.Validar()

                    End With
                    ' A series with ORIGEM = 1 chooses Finalizado under external numbering and
                    ' Preparacao otherwise; any other series gets NaoAplicavel. The value is
                    ' written back to isidoc.Header.Origem because that header field, not
                    ' docCom.Origem, is what DocComercialFinalizar receives.
                    If DocNextIsCertificado(docCom.cab.TipoDocumento, docCom.cab.Serie) = True Then
                        If isidoc.Header.NumeracaoExterna = True Then
                            docCom.Origem = BaseXGCOApi.NextOrigemDocumento.Finalizado
                            isidoc.Header.Origem = BaseXGCOApi.NextOrigemDocumento.Finalizado
                        Else
                            docCom.Origem = BaseXGCOApi.NextOrigemDocumento.Preparacao
                            isidoc.Header.Origem = BaseXGCOApi.NextOrigemDocumento.Preparacao
                        End If
                    Else
                        docCom.Origem = BaseXGCOApi.NextOrigemDocumento.NaoAplicavel
                        isidoc.Header.Origem = BaseXGCOApi.NextOrigemDocumento.NaoAplicavel
                    End If
                    ' Credit notes get the header reference and reason, or fixed prompt texts when
                    ' those values are Nothing.
                    If docCom.IsNotaCredito Then
                        docCom.Cab.Reference = IIf(IsNothing(isidoc.Header.DocReference), "Deve indicar a referencia à fatura rectificada.", isidoc.Header.DocReference)
                        docCom.Cab.Reason = IIf(IsNothing(isidoc.Header.Reason), "Indicar o motivo de crédito.", isidoc.Header.Reason)
                    End If
                End If
            Else
                ' An existing document is located by type, number, series and the year of the
                ' header date, so the header date must fall in the stored document's year.
                docCom = mXGCOApi.DocComercialLer(isidoc.Header.TipoDocumento, isidoc.Header.NossoNoDocumento, isidoc.Header.Serie, Year(isidoc.Header.Data))
                If IsNothing(docCom) Then
                    mResult = mXGCOApi.Estado
                End If
            End If
            If mResult.Tipo = Result.EnumResultType.NoError Then
                ' Only the first original document is described: its type, series/number and date
                ' become an informative line ahead of all item lines.
                If isidoc.DocsOriginais.Count > 0 Then
                    strDocOriginal = isidoc.DocsOriginais(0).TipoDocumento & " " & isidoc.DocsOriginais(0).Serie & "/" & isidoc.DocsOriginais(0).Numero & " de " & isidoc.DocsOriginais(0).Data
                    mResult = DocNxtLinCommentAdd(docCom, strDocOriginal)
                End If
            End If

            If mResult.Tipo = Result.EnumResultType.NoError Then
                ' Sort order matters for merging: lines are ordered by NumeroLinha when originals
                ' exist, otherwise by NumeroOriginal. Merging only compares a line with the one
                ' processed just before it, so equal article/warehouse pairs merge only when
                ' adjacent.
                If isidoc.DocsOriginais.Count > 0 Then
                    isidoc.Ordena("NumeroLinha")
                Else
                    isidoc.Ordena("NumeroOriginal")
                End If

                ' lastArtCod and lastArtArm remember the previous article line's article and
                ' warehouse; iNxtNumLin holds the document line number last added, which merges
                ' add to.
                Dim lastArtCod As String = String.Empty
                Dim lastArtArm As String = String.Empty
                Dim iNxtNumLin As Integer = 0
                'Inserro as linhas e agrupo linhas com o mesmo artigo no mesmo armazem
                Dim idxLn As Integer = 0
                ' idxLn advances only once the line's Quantidade is zero or below, so a line whose
                ' original row supplied only part of it is revisited. Example: Quantidade 5
                ' against an original QUANT of 3 adds a 3-unit line and leaves 2; the next pass
                ' uses dQntMov = 2 for the same input line.
                While idxLn <= isidoc.Lines.Count - 1
                    docLin = isidoc.Lines(idxLn)
                    ' Starts as the whole outstanding quantity; DocNxtLinArtAdd may lower it
                    ' through its ByRef parameter to what the original row still allows.
                    Dim dQntMov As Double = docLin.Quantidade
                    ' Lines without an article are always added as new lines and leave lastArtCod
                    ' and lastArtArm unchanged.
                    If docLin.Artigo = "" Then
                        mResult = DocNxtLinArtAdd(docCom, oDocOriginal, docLin, dQntMov, iNxtNumLin)
                    Else
                        ' A zero quantity on an article line adds nothing, yet still updates the
                        ' last article/warehouse and advances the index.
                        If docLin.Quantidade <> 0 Then
                            ' With the same article and warehouse as before, a serial number or
                            ' lot adds the quantity to the existing document line and attaches the
                            ' serial or lot there. For example, two consecutive 1-unit lines with
                            ' serials S1 and S2 become one 2-unit line carrying both serials.
                            ' Without either, a separate line is added.
                            If lastArtCod = docLin.Artigo And lastArtArm = docLin.Armazem Then
                                If docLin.NumeroSerie <> "" Then
                                    DocNxtLinArtUpdate(docCom, iNxtNumLin, dQntMov)
                                    mResult = DocNxtLinNumSerieAdd(docCom, docLin.NumeroSerie, iNxtNumLin, docLin.Artigo, docLin.Armazem)
                                    ' Subtracting the whole dQntMov brings Quantidade to zero, so
                                    ' the index advances.
                                    docLin.Quantidade = docLin.Quantidade - dQntMov
                                ElseIf docLin.NossoLote <> "" Then
                                    DocNxtLinArtUpdate(docCom, iNxtNumLin, dQntMov)
                                    mResult = DocNxtLinLotesAdd(docCom, docLin.NossoLote, docLin.VossoLote, docLin.Artigo, docLin.Armazem, iNxtNumLin, dQntMov, docLin.DataValidadeLote)
                                    docLin.Quantidade = docLin.Quantidade - dQntMov
                                Else
                                    mResult = DocNxtLinArtAdd(docCom, oDocOriginal, docLin, dQntMov, iNxtNumLin)
                                End If
                            Else
                                ' A new article or warehouse gets a new line, then its lot and
                                ' serial number; each helper adds nothing when its code is empty.
                                mResult = DocNxtLinArtAdd(docCom, oDocOriginal, docLin, dQntMov, iNxtNumLin)
                                If mResult.Tipo = Result.EnumResultType.NoError Then
                                    mResult = DocNxtLinLotesAdd(docCom, docLin.NossoLote, docLin.VossoLote, docLin.Artigo, docLin.Armazem, iNxtNumLin, dQntMov, docLin.DataValidadeLote)
                                End If
                                If mResult.Tipo = Result.EnumResultType.NoError Then
                                    mResult = DocNxtLinNumSerieAdd(docCom, docLin.NumeroSerie, iNxtNumLin, docLin.Artigo, docLin.Armazem)
                                End If
                            End If
                        End If
                        lastArtCod = docLin.Artigo
                        lastArtArm = docLin.Armazem
                    End If
                    ' Records which document line this input line went into; on a zero-quantity
                    ' article line this is still the previously added line's number, or 0 if none
                    ' was added yet.
                    docLin.NumeroDaLinhaIns = iNxtNumLin
                    'Se a qnt movimentada for menor que a quantidade em falta sai para ler a proxima linha
                    'Caso contrario ele vai ser processado para o mesmo documento comercial.. 
                    'Para registos que tenham mais de uma linha no documento original com o mesmo artigo
                    If docLin.Quantidade <= 0 Then
                        idxLn = idxLn + 1
                    End If
                    ' The first failing helper stops the loop; later steps are skipped by their
                    ' NoError checks and the failure is returned.
                    If mResult.Tipo <> Result.EnumResultType.NoError Then
                        Exit While
                    End If
                End While

                ' Rebates become a percentage of the current total with VAT, added to the header
                ' discount. For example, Abatimentos 10 on a total of 200 adds 5 percentage
                ' points. Validar is called first, as DocNxtAjustaTotais also does before reading
                ' the total.
                If isidoc.Header.Abatimentos > 0 Then
                    docCom.Validar()

                    'ACRESCENTAO BONIFICAO COMO DESCONTO EM CABEALHO

                    docCom.cab.DescontoCabecalho = docCom.cab.DescontoCabecalho + ((isidoc.Header.Abatimentos * 100) / docCom.TotalDocumentoComIVA)

                End If

                ' The adjustment result is copied field by field, so mResultAux keeps its message.
                ' That message is appended to the final message after the Try block, even when
                ' later steps succeed.
                If isidoc.Header.SaftAjustaTotais = True And mResult.Tipo = Result.EnumResultType.NoError Then
                    mResultAux = DocNxtAjustaTotais(docCom, isidoc)
                    mResult.Tipo = mResultAux.Tipo
                    mResult.Mensagem = mResultAux.Mensagem
                End If

                If mResult.Tipo = Result.EnumResultType.NoError Then
                    'Finalizo o documento
                    mResult = mXGCOApi.DocComercialFinalizar(docCom, isidoc.Header.Origem, criandoDoc, isidoc.Header.Finaliza)
                    ' The number and year are copied back to the header whether or not
                    ' finalization succeeded; CriouDocumento is set only on success.
                    isidoc.Header.NossoNoDocumento = docCom.cab.NossoNoDocumento
                    isidoc.Header.Ano = docCom.cab.Ano

                    If mResult.Tipo = Result.EnumResultType.NoError Then
                        isidoc.Header.CriouDocumento = True
                    End If

                End If

                If mResult.Tipo = Result.EnumResultType.NoError Then
                    ' Accounting posting runs only after a successful finalization, and only when
                    ' the header asks for it.
                    If isidoc.Header.GeraMovContabilistico = True Then
                        mResult = mXGCOApi.DocumentoContabilisticoCriar(docCom)
                        If mResult.Tipo = Result.EnumResultType.NoError Then
                            isidoc.Header.CriouDocContabilistico = True
                        End If
                    End If
                End If

                If mResult.Tipo = Result.EnumResultType.NoError Then
                    If isidoc.Header.Imprime = True Then

                    End If
                End If
            End If

            ' isidoc.Res is set only here, on the normal path; after a caught exception, the error
            ' appears only in the returned Result.
            isidoc.Res.Tipo = mResult.Tipo
            isidoc.Res.Mensagem = mResult.Mensagem

        Catch ex As Exception
            ' The error text is the exception message, followed by any inner exception message on
            ' a new line.
            mResult.Tipo = Result.EnumResultType.Error
            mResult.Mensagem = "DocumentoComercial::InsertFromIsiDoc Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                mResult.Mensagem = mResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        Finally
            ' Calls GenericReleaseApiObject on docCom on every path, including when it is still
            ' Nothing.
            mXGCOApi.GenericReleaseApiObject(docCom)
        End Try

        ' Appends the SAF-T adjustment text with both totals whenever DocNxtAjustaTotais produced
        ' one.
        If mResultAux.Mensagem.Length > 0 Then
            mResult.Mensagem = mResult.Mensagem & vbNewLine & mResultAux.Mensagem
        End If

        Return mResult
    End Function

    ''' <summary>
    ''' Reads the series row for this document type and series; the result is True only when its
    ''' ORIGEM column trims to "1". No matching row, or any exception, gives False. Single quotes in
    ''' the type are doubled before it is placed in the filter text.
    ''' </summary>
    Private Function DocNextIsCertificado(ByVal TpDoc As String, ByVal Serie As Integer) As Boolean
        Dim mRet As Boolean = False
        Try
            Dim tbSeries As DataTable = GcHlpDb.SeriesGenericQuery("TIPODOC='" & Replace(TpDoc, "'", "''") & "' and SERIE=" & Serie & " ", "")
            If tbSeries.Rows.Count > 0 Then
                If tbSeries.Rows(0).Item("ORIGEM").ToString.Trim = "1" Then
                    mRet = True
                Else
                    mRet = False
                End If
            End If
        Catch ex As Exception

        End Try
        Return mRet
    End Function

    ''' <summary>
    ''' Adds an informative, non-movement line holding sTexto and releases the line object
    ''' afterwards; a failed allocation returns the API Estado.
    ''' </summary>
    Private Function DocNxtLinCommentAdd(ByVal oDoc As Object, ByVal sTexto As String) As Result
        Dim mRet As New Result(Result.EnumResultType.NoError, "")
        Dim docComLin As Object

        docComLin = mXGCOApi.DocComercialLinhaAlocar()
        If Not IsNothing(docComLin) Then

            ' Every suggestion flag is False here, whereas article lines pass True for all of
            ' them.
            oDoc.SugereValoresLin(docComLin, False, False, False, False, False, False, False)

            docComLin.TipoDeLinha = BaseXGCOApi.NextTiposLinha.Informativo
            docComLin.Descricao = sTexto

            oDoc.AdicionaLinha(docComLin)

            mXGCOApi.GenericReleaseApiObject(docComLin)

        Else
            mRet = mXGCOApi.Estado
        End If
        Return mRet
    End Function

    ''' <summary>
    ''' Adds a one-unit movement line priced at dAjuste with a VAT rate of 0, so no VAT is added on
    ''' top of the amount. Without CodArtAjustes the line carries sTexto as its description; with
    ''' it, the line is built for that article with every suggestion flag True, and sTexto is not
    ''' used.
    ''' </summary>
    Private Function DocNxtLinAjusteAdd(ByVal oDoc As Object, ByVal sTexto As String, ByVal dAjuste As Double) As Result
        Dim mRet As New Result(Result.EnumResultType.NoError, "")
        Dim docComLin As Object

        docComLin = mXGCOApi.DocComercialLinhaAlocar()
        If Not IsNothing(docComLin) Then

            If CodArtAjustes = "" Then
                oDoc.SugereValoresLin(docComLin, False, False, False, False, False, False, False)

                docComLin.TipoDeLinha = BaseXGCOApi.NextTiposLinha.Movimento
                docComLin.Descricao = sTexto
                docComLin.Quantidade = 1
                docComLin.QuantidadeOrigem = 1
                docComLin.PrecoUnitario = dAjuste
                docComLin.PrecoUnitarioIntroduzido = dAjuste
                docComLin.TaxaIva = 0

                oDoc.AdicionaLinha(docComLin)

                mXGCOApi.GenericReleaseApiObject(docComLin)

            Else
                ' Artigo is assigned before SugereValoresLin is called, in the same order
                ' DocNxtLinArtAdd uses.
                docComLin.Artigo = CodArtAjustes

                oDoc.SugereValoresLin(docComLin, True, True, True, True, True, True, True)
                docComLin.TipoDeLinha = BaseXGCOApi.NextTiposLinha.Movimento
                docComLin.Quantidade = 1
                docComLin.QuantidadeOrigem = 1
                docComLin.PrecoUnitario = dAjuste
                docComLin.PrecoUnitarioIntroduzido = dAjuste

                docComLin.TaxaIva = 0

                oDoc.AdicionaLinha(docComLin)

                mXGCOApi.GenericReleaseApiObject(docComLin)

            End If
        Else
            mRet = mXGCOApi.Estado
        End If
        Return mRet
    End Function

    ''' <summary>
    ''' Adds dQntToMov to both Quantidade and QuantidadeOrigem of the line at index iNumLinCom in
    ''' Linhas, which is the NumeroDaLinha recorded by DocNxtLinArtAdd. Used to merge consecutive
    ''' serial- or lot-tracked lines.
    ''' </summary>
    Private Sub DocNxtLinArtUpdate(ByVal oDoc As Object, ByVal iNumLinCom As Integer, ByVal dQntToMov As Double)
        Dim docComLin As Object
        docComLin = oDoc.Linhas(iNumLinCom)
        docComLin.Quantidade = docComLin.Quantidade + dQntToMov
        docComLin.QuantidadeOrigem = docComLin.QuantidadeOrigem + dQntToMov

    End Sub

    Private Function DocNxtLinArtAddXX(ByVal oDoc As Object, ByVal oLn As IsiDocComLine, ByRef iNxtNumLin As Integer) As Result
        Dim mRet As New Result(Result.EnumResultType.NoError, "")
        Dim docComLin As Object
        docComLin = mXGCOApi.DocComercialLinhaAlocar()
        If Not IsNothing(docComLin) Then

            docComLin.TipoDeLinha = oLn.TipoDeLinha
            docComLin.Artigo = oLn.Artigo

            oDoc.SugereValoresLin(docComLin, True, True, True, True, True, True, True)

            docComLin.Quantidade = oLn.Quantidade
            docComLin.QuantidadeOrigem = oLn.Quantidade
            docComLin.Armazem = oLn.Armazem
            docComLin.PrecoUnitario = IIf(oLn.UseDefaultPrecoUnitario, docComLin.PrecoUnitario, oLn.PrecoUnitario)
            docComLin.PrecoUnitarioIntroduzido = IIf(oLn.UseDefaultPrecoUnitario, docComLin.PrecoUnitario, oLn.PrecoUnitario)
            docComLin.Descricao = IIf(oLn.UseDefaultDescricao, docComLin.Descricao, oLn.Descricao)
            docComLin.Unidade = IIf(oLn.UseDefaultUnidade, docComLin.Unidade, oLn.Unidade)
            docComLin.TaxaIva = IIf(oLn.UseDefaultTaxaIva, docComLin.TaxaIva, oLn.TaxaIva)
            docComLin.TaxaDesconto = IIf(oLn.UseDefaultDesconto, docComLin.TaxaDesconto, oLn.TaxaDesconto)
            docComLin.Desconto = oLn.Desconto
            docComLin.Factor = oLn.Factor
            docComLin.MotivoIsencao = oLn.MotivoIsencao
            docComLin.Orano = oLn.OrAno
            docComLin.Ordoc = oLn.OrDoc
            docComLin.Orserie = oLn.OrSerie
            docComLin.Ornum = oLn.OrNum
            docComLin.LinhaOriginal = oLn.LinhaOriginal
            docComLin.EcotaxaProcessada = oLn.EcotaxaProcessada
            oDoc.AdicionaLinha(docComLin)
            iNxtNumLin = docComLin.NumeroDaLinha

            mXGCOApi.GenericReleaseApiObject(docComLin)
        Else
            mRet = mXGCOApi.Estado
        End If
        Return mRet
    End Function

    ''' <summary>
    ''' Adds one document line for oLn and reduces oLn.Quantidade by the amount moved, returning the
    ''' new NumeroDaLinha in iNxtNumLin. When an original row holds less than requested, dQntToMov
    ''' is cut to that row's remaining QUANT, so the caller attaches lots with the reduced amount
    ''' and revisits the line for the rest.
    ''' </summary>
    Private Function DocNxtLinArtAdd(ByVal oDoc As Object, ByVal tbLinsOrig As DataTable, _
       ByVal oLn As IsiDocComLine, ByRef dQntToMov As Double, ByRef iNxtNumLin As Integer) As Result

        Dim mRet As New Result(Result.EnumResultType.NoError, "")
        Dim docComLin As Object
        docComLin = mXGCOApi.DocComercialLinhaAlocar()
        If Not IsNothing(docComLin) Then
            docComLin.TipoDeLinha = oLn.TipoDeLinha
            docComLin.Artigo = oLn.Artigo

            ' ImpressaoDFZ lines get only type, article and description; no suggestions,
            ' quantities or prices are applied.
            If oLn.TipoDeLinha = BaseXGCOApi.NextTiposLinha.ImpressaoDFZ Then
                docComLin.Descricao = oLn.Descricao
            Else

                oDoc.SugereValoresLin(docComLin, True, True, True, True, True, True, True)
                docComLin.Quantidade = oLn.Quantidade
                docComLin.QuantidadeOrigem = oLn.Quantidade
                docComLin.Armazem = oLn.Armazem
                ' A true UseDefault flag keeps the value suggested by SugereValoresLin; otherwise
                ' the input value overrides it. PrecoUnitarioIntroduzido reads PrecoUnitario after
                ' it has been set, so the two end up equal.
                docComLin.PrecoUnitario = IIf(oLn.UseDefaultPrecoUnitario, docComLin.PrecoUnitario, oLn.PrecoUnitario)
                docComLin.PrecoUnitarioIntroduzido = IIf(oLn.UseDefaultPrecoUnitario, docComLin.PrecoUnitario, oLn.PrecoUnitario)
                docComLin.Descricao = IIf(oLn.UseDefaultDescricao, docComLin.Descricao, oLn.Descricao)
                docComLin.Unidade = IIf(oLn.UseDefaultUnidade, docComLin.Unidade, oLn.Unidade)
                docComLin.TaxaIva = IIf(oLn.UseDefaultTaxaIva, docComLin.TaxaIva, oLn.TaxaIva)
                docComLin.TaxaDesconto = IIf(oLn.UseDefaultDesconto, docComLin.TaxaDesconto, oLn.TaxaDesconto)
                docComLin.Desconto = oLn.Desconto
                ' This input Factor is replaced below by the factor derived from the article's
                ' units.
                docComLin.Factor = oLn.Factor
                docComLin.MotivoIsencao = oLn.MotivoIsencao
                docComLin.EcotaxaProcessada = oLn.EcotaxaProcessada

                'FACTOR NO ARTIGO
                Dim factor As Double = 1
                ' Takes FACTEMB when the line unit matches UNEMB, and FACTTRA when it matches
                ' UNTRANS; UNTRANS is checked second, so it wins if both match. The comparison
                ' ignores case. A resulting 0, or no article row, leaves 1. For example, a unit
                ' matching UNTRANS with FACTTRA 12 gives a factor of 12.
                If oLn.Artigo <> "" Then
                    Dim sqlartconv As String = "CODIGO='" & Replace(oLn.Artigo, "'", "''") & "'"

                    Dim tbArt As DataTable = GcHlpDb.ArtigosGenericQuery(sqlartconv, "", GcHlpDb.Atributos.TodosAtributos)

                    If Not IsNothing(tbArt) Then
                        If tbArt.Rows.Count > 0 Then
                            Dim rowArt As DataRow = tbArt.Rows(0)

                            factor = IIf(UCase(oLn.Unidade) = UCase(rowArt("UNEMB")), rowArt("FACTEMB"), factor)
                            factor = IIf(UCase(oLn.Unidade) = UCase(rowArt("UNTRANS")), rowArt("FACTTRA"), factor)

                            factor = IIf(factor = 0, 1, factor)

                        End If
                    End If
                End If

                docComLin.Factor = factor
            End If

            ' Origin references are copied only when year, series and number are all non-zero;
            ' OrDoc and LinhaOriginal are copied with them.
            If oLn.OrAno <> 0 And oLn.OrSerie <> 0 And oLn.OrNum <> 0 Then
                docComLin.Orano = oLn.OrAno
                docComLin.Ordoc = oLn.OrDoc
                docComLin.Orserie = oLn.OrSerie
                docComLin.Ornum = oLn.OrNum
                docComLin.LinhaOriginal = oLn.LinhaOriginal
            End If

            ' Without an originals table, the whole outstanding quantity counts as moved.
            If IsNothing(tbLinsOrig) Then
                oLn.Quantidade = oLn.Quantidade - dQntToMov
            Else

                ' Finds the original row by this input line's NumeroDaLinha; the default view
                ' filter is cleared afterwards, so the shared table is left unfiltered for the
                ' next call.
                tbLinsOrig.DefaultView.RowFilter = "NUMLINHA=" & oLn.NumeroDaLinha
                If tbLinsOrig.DefaultView.Count > 0 Then
                    Dim oLnOrigem As DataRowView = tbLinsOrig.DefaultView.Item(0)
                    If oLn.Artigo = "" Then
                        docComLin.Descricao = oLnOrigem.Item("DESCR")
                    End If
                    ' A positive QUANT is consumed. An equal quantity takes it to 0. A larger
                    ' QUANT keeps the remainder (QUANT 10, move 4 → 6). A smaller QUANT cuts
                    ' dQntToMov to QUANT (QUANT 3, move 5 → move 3, oLn keeps 2). Because QUANT
                    ' changes in the caller's table, later lines pointing at the same row see only
                    ' what is left.
                    If oLnOrigem.Item("QUANT") > 0 Then
                        oLnOrigem.BeginEdit()

                        docComLin.LinhaOriginal = oLnOrigem.Item("NUMLINHA")
                        docComLin.Vendedor = oLnOrigem.Item("VENDEDOR")
                        If oLnOrigem.Item("QUANT") = dQntToMov Then
                            oLnOrigem.Item("QUANT") = 0
                            oLn.Quantidade = oLn.Quantidade - dQntToMov
                        ElseIf oLnOrigem.Item("QUANT") > dQntToMov Then
                            oLnOrigem.Item("QUANT") = oLnOrigem.Item("QUANT") - dQntToMov
                            oLn.Quantidade = oLn.Quantidade - dQntToMov
                        ElseIf oLnOrigem.Item("QUANT") = 0 Then
                            oLn.Quantidade = oLn.Quantidade - dQntToMov
                        Else
                            dQntToMov = oLnOrigem.Item("QUANT")
                            oLnOrigem.Item("QUANT") = 0
                            oLn.Quantidade = oLn.Quantidade - dQntToMov
                        End If
                        oLnOrigem.EndEdit()
                        ' Quantity, unit price, discount rate, discount and VAT rate are taken
                        ' from the original row, overriding the values set earlier.
                        docComLin.Quantidade = dQntToMov
                        docComLin.QuantidadeOrigem = dQntToMov
                        docComLin.PrecoUnitario = oLnOrigem.Item("PRUNIT")
                        docComLin.PrecoUnitarioIntroduzido = oLnOrigem.Item("PRUNIT")
                        docComLin.TaxaDesconto = oLnOrigem.Item("TXDESC")
                        docComLin.Desconto = oLnOrigem.Item("DESCONTO")
                        docComLin.TaxaIva = oLnOrigem.Item("IVA")

                    Else
                        ' A spent original row keeps the quantities set earlier from oLn and still
                        ' counts the full dQntToMov as moved.
                        oLn.Quantidade = oLn.Quantidade - dQntToMov
                    End If

                Else
                    oLn.Quantidade = oLn.Quantidade - dQntToMov
                End If

                tbLinsOrig.DefaultView.RowFilter = String.Empty

            End If
            ' iNxtNumLin takes the number the API assigned on AdicionaLinha; the caller then uses
            ' it for lots, serial numbers and merges.
            oDoc.AdicionaLinha(docComLin)
            iNxtNumLin = docComLin.NumeroDaLinha

            mXGCOApi.GenericReleaseApiObject(docComLin)
        Else
            mRet = mXGCOApi.Estado
        End If
        Return mRet
    End Function

    ''' <summary>
    ''' Attaches a lot movement of dQntToMov to document line iNumLinDocCom; nothing is added when
    ''' sNossoLote is empty, and an empty VossoLote is stored as the literal "VL".
    ''' </summary>
    Private Function DocNxtLinLotesAdd(ByVal oDoc As Object, ByVal sNossoLote As String, ByVal sVossoLote As String, ByVal sArtigo As String, ByVal sArmazem As String, _
            ByVal iNumLinDocCom As Integer, ByVal dQntToMov As Double, ByVal sDataValidade As String) As Result

        Dim mRet As New Result(Result.EnumResultType.NoError, "")

        If sNossoLote <> "" Then
            Dim docComLinLot As Object
            docComLinLot = mXGCOApi.DocComercialLinhaLotesAlocar()
            If Not IsNothing(docComLinLot) Then
                docComLinLot.campos.CodigoLote = sNossoLote
                docComLinLot.campos.Artigo = sArtigo
                If sVossoLote = "" Then
                    docComLinLot.campos.VossoLote = "VL"

                Else
                    docComLinLot.campos.VossoLote = sVossoLote
                End If

                docComLinLot.campos.Armazem = sArmazem
                ' For any third-party type other than customer, the lot also gets the document
                ' date as its entry date and the third party as its supplier.
                If oDoc.cab.TipoTerceiro <> IsiDocComHeader.EnumTipoTerceiro.Cliente Then  'OUTROS PT.. O FORNECEDOR de Matérias NAO TEM direito a qualquer Produto
                    docComLinLot.campos.DataEntrada = oDoc.cab.Data
                    docComLinLot.campos.Fornecedor = oDoc.cab.Terceiro

                End If
                ' The expiry date is read as yyyy-mm-dd and rearranged by character position to
                ' dd-mm-yyyy; any other layout is cut at the same positions.
                If sDataValidade <> "" Then
                    docComLinLot.campos.DataValidade = Mid(sDataValidade, 9, 2) & "-" & Mid(sDataValidade, 6, 2) & "-" & Left(sDataValidade, 4)

                End If

                docComLinLot.QuantidadeMovimentada = dQntToMov
                docComLinLot.NumeroLinhaDocComercial = iNumLinDocCom

                oDoc.AdicionaLote(docComLinLot)
                mXGCOApi.GenericReleaseApiObject(docComLinLot)

            Else
                mRet = mXGCOApi.Estado
            End If
        End If

        Return mRet
    End Function

    ''' <summary>
    ''' Attaches one serial number to document line iNumLinDocCom as a movement; an empty sNumSerie
    ''' adds nothing and returns NoError.
    ''' </summary>
    Private Function DocNxtLinNumSerieAdd(ByVal oDoc As Object, ByVal sNumSerie As String, ByVal iNumLinDocCom As Integer, ByVal sArtigo As String, ByVal sArmazem As String) As Result
        Dim mRet As New Result(Result.EnumResultType.NoError, "")
        If sNumSerie <> "" Then
            Dim docComLinNumSer As Object
            docComLinNumSer = mXGCOApi.DocComercialLinhaNumSeriesAlocar()
            If Not IsNothing(docComLinNumSer) Then
                docComLinNumSer.NumeroLinhaDocComercial = iNumLinDocCom
                docComLinNumSer.campos.Artigo = sArtigo
                docComLinNumSer.campos.Armazem = sArmazem
                docComLinNumSer.campos.Noserie = sNumSerie


                docComLinNumSer.TipoDeLinha = BaseXGCOApi.NextTiposLinha.Movimento
                oDoc.AdicionaNumeroSerie(docComLinNumSer)
                mXGCOApi.GenericReleaseApiObject(docComLinNumSer)

            Else
                mRet = mXGCOApi.Estado
            End If
        End If

        Return mRet
    End Function

    ''' <summary>
    ''' Brings the total with VAT to the SAF-T gross total. A shortfall becomes a positive
    ''' adjustment line. An excess becomes extra header discount, and any shortfall left after
    ''' revalidation gets an adjustment line. For example, a total of 102 against 100 adds 2 × 100 /
    ''' 102 ≈ 1.96 percentage points of discount.
    ''' </summary>
    Private Function DocNxtAjustaTotais(ByVal oDoc As Object, ByVal isidoc As IsiDocComercial) As Result
        Dim mRet As New Result(Result.EnumResultType.NoError, String.Empty)
        Try
            '******    ANTES DE VALIDAR O DOCUMENTO RECALCULA OS TOTAIS DE MODO A ACERTAR COM OS TOTAIS DO SAFT ********
            oDoc.Validar()

            ' The Double values are compared exactly, so any difference at all triggers an
            ' adjustment.
            If isidoc.Header.SaftDocTotGrossTotal <> oDoc.TotalDocumentoComIVA Then
                If oDoc.TotalDocumentoComIVA < isidoc.Header.SaftDocTotGrossTotal Then
                    'creamos un ajuste linea
                    Dim desAjuste As Double = isidoc.Header.SaftDocTotGrossTotal - oDoc.TotalDocumentoComIVA
                    mRet = DocNxtLinAjusteAdd(oDoc, "Ajuste de valor", desAjuste)
                End If
                If oDoc.TotalDocumentoComIVA > isidoc.Header.SaftDocTotGrossTotal Then
                    'aplicamos un desconto gerencial
                    Dim desAjuste As Double = oDoc.TotalDocumentoComIVA - isidoc.Header.SaftDocTotGrossTotal
                    oDoc.cab.DescontoCabecalho = oDoc.cab.DescontoCabecalho + ((desAjuste * 100) / oDoc.TotalDocumentoComIVA)
                    oDoc.Validar()
                    'pode não ser o necessario, porque também pode ser necessario ajustar uma linha 
                    If oDoc.TotalDocumentoComIVA < isidoc.Header.SaftDocTotGrossTotal Then
                        'creamos un ajuste linea
                        desAjuste = isidoc.Header.SaftDocTotGrossTotal - oDoc.TotalDocumentoComIVA
                        mRet = DocNxtLinAjusteAdd(oDoc, "Ajuste de valor", desAjuste)
                    End If

                End If
                oDoc.Validar()
                ' Whenever the totals differed, the message reports both totals; it replaces any
                ' message from the adjustment line but keeps that line's Tipo.
                mRet.Mensagem = "TotComIva Next " & oDoc.TotalDocumentoComIVA.ToString & " TotComIva Saft " & isidoc.Header.SaftDocTotGrossTotal.ToString

            End If

        Catch ex As Exception
            mRet.Tipo = Result.EnumResultType.Error
            mRet.Mensagem = "DocumentoComercial::DocNxtAjustaTotais Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                mRet.Mensagem = mRet.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return mRet
    End Function

    ''' <summary>
    ''' Returns the API document object, or Nothing with result set from Estado; on success result
    ''' is left as passed in. The returned object belongs to the caller, who passes it to Release.
    ''' </summary>
    Public Function Load(ByVal Tipodoc As String, ByVal NumDoc As Long, ByVal Serie As Integer, ByVal Ano As Integer, ByRef result As Result) As Object
        Dim oDoc As Object = mXGCOApi.DocComercialLer(Tipodoc, NumDoc, Serie, Ano)
        If IsNothing(oDoc) Then
            result = mXGCOApi.Estado
        End If
        Return oDoc
    End Function

    Public Sub Release(ByVal oDoc As Object)
        mXGCOApi.GenericReleaseApiObject(oDoc)
    End Sub

    ''' <summary>
    ''' Delegates deletion to the API and returns its Result unchanged.
    ''' </summary>
    Public Function Delete(ByVal Tipodoc As String, ByVal NumDoc As Long, ByVal Serie As Integer, ByVal Ano As Integer) As Result
        Return mXGCOApi.DocComercialDelete(Tipodoc, NumDoc, Serie, Ano)
    End Function

    Public Function Exists(ByVal Tipodoc As String, ByVal NumDoc As Long, ByVal Serie As Integer, ByVal Ano As Integer) As Result
        Dim mRet As New Result(Result.EnumResultType.NoError, String.Empty)
        Return mRet
    End Function

End Class
