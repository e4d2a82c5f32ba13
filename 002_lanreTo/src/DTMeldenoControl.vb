' Turns rows of a spreadsheet of supplier deliveries into purchase documents, through the
' IDataProvider calls a host makes. Reading DocumentosParaImportar loads and sorts the sheet into
' mXlsToImport and lists one entry per supplier and document number in mDocToImport.
' DocumentoParaImportar then builds the lines for one entry, and DocumentoPreProcessar,
' DocumentoImportar and DocumentoPosProcessar create the document through mDocCom, fill its header
' and write its free header fields. ConnectionsOpen must run first: it sets the shared GcHlpDb
' connection fields, creates the logger and starts mApiXGCO, which DocumentoPreProcessar hands to
' each new DocumentoComercial. Unit prices come from each row's Total and quantity, and any cents
' lost to truncation go on an extra adjustment line.
Imports elveVo
Imports isiXGCOCore2017

Public Class DTMeldenoControl
    Implements IDataProvider

    Private Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    ''' <summary>
    ''' Messages built by CustFile_ValidaLinhas with String.Format; {0} takes the location or
    ''' article and {1} the LinhaDeContagem of the line being checked.
    ''' </summary>
    Private Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."

    ''' <summary>
    ''' Document-level messages: errDocIdInvalido is used when an ID is not in the import list, and
    ''' errNoValidLines when an entry yields no lines. errNoStock and errNoArtigo are used by
    ''' CustFile_ValidaLinhas.
    ''' </summary>
    Private Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Private Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Private Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Private Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Private Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Private Const errNoArtigo As String = "Artigo < {0} > indicado na linha {1}, não existe no documento origem."
    Private Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

    Private mBook As String
    Private mDataSource As String
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String

    ''' <summary>
    ''' Database settings that ConnectionsOpen copies into GcHlpDb's shared fields, so other users
    ''' of GcHlpDb in the process see the same values.
    ''' </summary>
    Private mBDServer As String
    Private mBDDataBase As String
    Private mBDUser As String
    Private mBDPassword As String

    ''' <summary>
    ''' Session values that ApiInicializar passes, in this order, to mApiXGCO.Inicializar.
    ''' </summary>
    Private mXGCOPercWin As String
    Private mXGCOPercLog As String
    Private mXGCOEmpresa As String
    Private mXGCOLogin As String
    Private mXGCOPassword As String
    Private mXGCOLoginAlt As String
    Private mXGCOPasswordAlt As String


    ''' <summary>
    ''' Free settings. 01 holds "type,series" for the new document, 02 its sector, 03 the article of
    ''' the rounding adjustment line, and 06 to 08 the destination built by CustFile_DocACriar.
    ''' </summary>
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

    ''' <summary>
    ''' Created once by ApiInicializar and kept across reconnects; DocumentoPreProcessar passes it
    ''' to each new DocumentoComercial.
    ''' </summary>
    Private mApiXGCO As BaseXGCOApi

    ''' <summary>
    ''' mDocToImport is the list the host picks IDs from, and mDocsEquival holds the pairs parsed by
    ''' the DocumentosEquivalencias setter. mDocCom is replaced for each document in
    ''' DocumentoPreProcessar and then used by the import, post-processing and cancel calls.
    ''' </summary>
    Private mDocToImport As DataTable
    Private mDocsEquival As New List(Of IsiDocComKeyPar)
    Private mDocCom As DocumentoComercial = Nothing

    ''' <summary>
    ''' mDocOriginal is released in DocumentoPosProcessar and DocumentoCancelarProcessamento
    ''' whenever it is set. mDocOriginalLines is passed to InsertFromIsiDoc and searched by
    ''' CustFile_ValidaLinhas.
    ''' </summary>
    Private mDocOriginal As Object
    Private mDocOriginalLines As DataTable
    Private mDocOriginalCpLiv As DataTable
    Private mAlterouLinhasOriginal As Boolean = False


    ''' <summary>
    ''' mSysLog stays Nothing until ConnectionsOpen runs. mXlsToImport holds the sheet sorted by
    ''' Data and document number, and every Select in this class runs on it.
    ''' </summary>
    Private mSysLog As Logger = Nothing
    Private mXlsToImport As DataTable

#Region "Settings"

    ''' <summary>
    ''' The ExtraParam, connection and credential properties below only store and return their
    ''' backing fields; how each value is used is noted at the fields.
    ''' </summary>
    Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
            Return mExtraParam01
        End Get
        Set(value As String)
            mExtraParam01 = value
        End Set
    End Property
    Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
            Return mExtraParam02
        End Get
        Set(value As String)
            mExtraParam02 = value
        End Set
    End Property
    Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
            Return mExtraParam03
        End Get
        Set(value As String)
            mExtraParam03 = value
        End Set
    End Property
    Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
            Return mExtraParam04
        End Get
        Set(value As String)
            mExtraParam04 = value
        End Set
    End Property
    Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
            Return mExtraParam05
        End Get
        Set(value As String)
            mExtraParam05 = value
        End Set
    End Property
    Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
            Return mExtraParam06
        End Get
        Set(value As String)
            mExtraParam06 = value
        End Set
    End Property
    Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
            Return mExtraParam07
        End Get
        Set(value As String)
            mExtraParam07 = value
        End Set
    End Property
    Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
            Return mExtraParam08
        End Get
        Set(value As String)
            mExtraParam08 = value
        End Set
    End Property
    Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
            Return mExtraParam09
        End Get
        Set(value As String)
            mExtraParam09 = value
        End Set
    End Property
    Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
            Return mExtraParam10
        End Get
        Set(value As String)
            mExtraParam10 = value
        End Set
    End Property
    Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
            Return mExtraParam11
        End Get
        Set(value As String)
            mExtraParam11 = value
        End Set
    End Property
    Property Book As String Implements IDataProvider.Book
        Get
            Return mBook
        End Get
        Set(value As String)
            mBook = value
        End Set
    End Property
    Property DataSource As String Implements IDataProvider.DataSource
        Get
            Return mDataSource
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property
    ''' <summary>
    ''' Each read rebuilds the list and reloads the spreadsheet into mXlsToImport. Reading this
    ''' property therefore resets the data that the later document calls filter on. A failure
    ''' while reading reaches the caller.
    ''' </summary>
    ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Dim xId As Integer = 1
            ' mDocToImport is replaced before the sheet is read, so a read failure leaves an empty
            ' list in place.
            mDocToImport = BuildDocumentsList()
            Try
                Dim xDr As XclDataReader = New XclDataReader()
                xDr.FileName = mDataSource
                mXlsToImport = xDr.ReadDataFile("")

                ' An empty sheet leaves the list empty but still returns the fresh table with all
                ' its columns.
                If mXlsToImport.Rows.Count > 0 Then
                    Dim xDv As DataView = New DataView(mXlsToImport)
                    ' The sorted copy replaces mXlsToImport, so later Selects also return rows
                    ' ordered by Data then document number. The distinct supplier and document
                    ' pairs below are taken from the same sorted view.
                    xDv.Sort = "Data, [No# Docum#]"
                    mXlsToImport = xDv.ToTable
                    ' One list entry is made per supplier and document, so a delivery spread
                    ' over several rows is listed once. IDs start at 1.
                    For Each xRow As DataRow In xDv.ToTable(True, "Fornecedor", "No# Docum#").Rows
                        Dim xNewRow As DataRow = mDocToImport.NewRow
                        xNewRow("ID") = xId
                        xNewRow("DocOrNumero") = xRow("No# Docum#").ToString
                        xNewRow("Terceiro") = xRow("Fornecedor").ToString
                        xId += 1
                        mDocToImport.Rows.Add(xNewRow)
                    Next
                End If

            Catch ex As Exception
                Throw
            End Try
            Return mDocToImport
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing; this provider gives the host no full document list.
    ''' </summary>
    ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Return Nothing
        End Get
    End Property

    Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get
            Return mInitialCatalog
        End Get
        Set(value As String)
            mInitialCatalog = value
        End Set
    End Property
    Property Password As String Implements IDataProvider.Password
        Get
            Return mPassword
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property
    Property User As String Implements IDataProvider.User
        Get
            Return mUser
        End Get
        Set(value As String)
            mUser = value
        End Set
    End Property
    Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Return mXGCOPercWin
        End Get
        Set(value As String)
            mXGCOPercWin = value
        End Set
    End Property
    Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Return mXGCOPercLog
        End Get
        Set(value As String)
            mXGCOPercLog = value
        End Set
    End Property
    Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Return mXGCOEmpresa
        End Get
        Set(value As String)
            mXGCOEmpresa = value
        End Set
    End Property
    Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Return mXGCOLogin
        End Get
        Set(value As String)
            mXGCOLogin = value
        End Set
    End Property
    Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
            Return mXGCOPassword
        End Get
        Set(value As String)
            mXGCOPassword = value
        End Set
    End Property
    Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Return mXGCOLoginAlt
        End Get
        Set(value As String)
            mXGCOLoginAlt = value
        End Set
    End Property
    Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Return mXGCOPasswordAlt
        End Get
        Set(value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property

    Property BDServer As String Implements IDataProvider.BDServer
        Get
            Return mBDServer
        End Get
        Set(value As String)
            mBDServer = value
        End Set
    End Property
    Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Return mBDDataBase
        End Get
        Set(value As String)
            mBDDataBase = value
        End Set
    End Property
    Property BDUser As String Implements IDataProvider.BDUser
        Get
            Return mBDUser
        End Get
        Set(value As String)
            mBDUser = value
        End Set
    End Property
    Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Return mBDPassword
        End Get
        Set(value As String)
            mBDPassword = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns Nothing; only the setter does work.
    ''' </summary>
    Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Return Nothing
        End Get
        Set(value As String())
            Dim arr, arrPars As String()
            Dim x As Integer = 0
            Dim xVelvovoEqv As IsiDocComKeyPar = Nothing
            ' Each assignment replaces the whole set of pairs.
            mDocsEquival.Clear()

            arr = value
            ' Parsing starts at index 1, so element 0 is never read, and empty entries are
            ' skipped. Each entry is "origin;destination". The origin has four comma fields (type,
            ' series, sector, direction) and the destination five (type, series, sector, finalise
            ' flag, and a fifth not read here). For example "GR,1,A,E;FT,,B,S,N" gives origin GR,
            ' series 1, sector A, direction E, and destination FT, series 0, sector B, with
            ' Finaliza True.
            For x = 1 To arr.Length - 1
                If arr(x) <> "" Then
                    arrPars = arr(x).Split(";")
                    If arrPars.Length <> 2 Then
                        Throw New Exception("Conjunto " & x.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    Dim arrOrigem As String() = arrPars(0).Split(",")
                    Dim arrDest As String() = arrPars(1).Split(",")
                    If arrOrigem.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " & x.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    If arrDest.Length <> 5 Then
                        Throw New Exception("Documento destino do Conjunto " & x.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    xVelvovoEqv = New IsiDocComKeyPar
                    xVelvovoEqv.Origem.TipoDocumento = arrOrigem(0).Trim
                    ' A blank series becomes 0, which CustFile_Equivalencia's fallback search
                    ' matches for any document series.
                    xVelvovoEqv.Origem.Serie = IIf(arrOrigem(1).Trim = "", 0, arrOrigem(1).Trim)
                    xVelvovoEqv.Origem.Sector = arrOrigem(2).Trim
                    xVelvovoEqv.Origem.DirecaoMovimento = arrOrigem(3).ToUpper.Trim
                    xVelvovoEqv.Destino.TipoDocumento = arrDest(0).Trim
                    xVelvovoEqv.Destino.Serie = IIf(arrDest(1).Trim = "", 0, arrDest(1).Trim)
                    xVelvovoEqv.Destino.Sector = arrDest(2).Trim
                    ' Only "S", in any case, sets Finaliza; any other value leaves the default.
                    If arrDest(3).Trim.ToUpper = "S" Then
                        xVelvovoEqv.Destino.Finaliza = True
                    End If
                    mDocsEquival.Add(xVelvovoEqv)
                End If
            Next
        End Set
    End Property
#End Region

#Region "Docs methods"
    ''' <summary>
    ''' Always returns NoError without looking at the ID.
    ''' </summary>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Return New Result(Result.EnumResultType.NoError, "")
    End Function
    ''' <summary>
    ''' Builds the line list for one listed entry. The header gets only ExternalId;
    ''' DocumentoImportar fills the rest. Errors are returned in Res rather than thrown.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As IsiDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim xVelvovoDoc As New IsiDocComercial
        Dim xResult As Result = New Result(Result.EnumResultType.NoError, "")
        Dim xDr As DataRow = Nothing

        Try
            ' Verificar se o documento a importar está na lista dos docs que podem ser importados
            xDr = DocToImportFindById(id)
            If IsNothing(xDr) Then
                xResult.Tipo = Result.EnumResultType.Error
                xResult.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            ' ExternalId is set even on error; DocumentoImportar uses it to find the same list row
            ' again.
            xVelvovoDoc.Header.ExternalId = id

            ' Get Linhas
            If xResult.Tipo = Result.EnumResultType.NoError Then
                ' Terceiro and DocOrNumero together select the sheet rows of this delivery.
                xResult = CustFile_GetLines(xDr("Terceiro").ToString, xDr("DocOrNumero").ToString, xVelvovoDoc.Lines)
            End If

            If xResult.Tipo = Result.EnumResultType.NoError Then
                ' Rows that all have zero quantity or no article produce no lines, and this is
                ' reported as an error. DocumentoPosProcessar reads Lines(0), so it relies on this
                ' check having passed.
                If xVelvovoDoc.Lines.Count = 0 Then
                    xResult.Tipo = Result.EnumResultType.Error
                    xResult.Mensagem = String.Format(errNoValidLines, xDr("FileName"))
                End If
            End If


        Catch ex As Exception
            xResult.Tipo = Result.EnumResultType.Error
            xResult.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                xResult.Mensagem = xResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        xVelvovoDoc.Res.Tipo = xResult.Tipo
        xVelvovoDoc.Res.Mensagem = xResult.Mensagem
        xVelvovoDoc.Res.Erro = xResult.Erro

        Return xVelvovoDoc
    End Function
    ''' <summary>
    ''' Always returns NoError without looking at the ID.
    ''' </summary>
    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Return New Result(Result.EnumResultType.NoError, "")
    End Function
    ''' <summary>
    ''' Must run after ConnectionsOpen, because the new DocumentoComercial is bound to mApiXGCO. A
    ''' null doc skips the creation and leaves the previous mDocCom in place.
    ''' </summary>
    Public Sub DocumentoPreProcessar(doc As IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Try
            If Not IsNothing(doc) Then


                ' Criar Objecto Documento
                mDocCom = New DocumentoComercial(mApiXGCO)



            End If
        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.Error
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem = doc.Res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Fills the header from the entry's first sheet row and the ExtraParam settings, adjusts the
    ''' line flags, and inserts the document through mDocCom. The outcome goes into Res; exception
    ''' messages get a fixed prefix.
    ''' </summary>
    Public Sub DocumentoImportar(velvovoDoc As IsiDocComercial) Implements IDataProvider.DocumentoImportar
        Dim xResult As New Result(Result.EnumResultType.NoError, "")

        Try
            Dim xDr As DataRow = DocToImportFindById(velvovoDoc.Header.ExternalId)

            If IsNothing(xDr) Then
                xResult.Tipo = Result.EnumResultType.Error
                xResult.Mensagem = String.Format(errDocIdInvalido, velvovoDoc.Header.ExternalId)
            End If

            ' Looks up the entry's rows again and reads header values from the first of them,
            ' which after the sort is the row with the earliest Data.
            Dim arrDrs() As DataRow = mXlsToImport.Select("Fornecedor='" & xDr("Terceiro").ToString & "' AND [No# Docum#]='" & xDr("DocOrNumero").ToString & "' ")
            If arrDrs.Length > 0 Then
                xDr = arrDrs(0)
            End If

            ' Header
            With velvovoDoc.Header
                .TipoMovimento = "C"
                ' The supplier code is left-padded with zeros to five characters, e.g. "42"
                ' becomes "00042".
                .Terceiro = Right("00000" & xDr("Fornecedor").ToString, 5)
                ' ExtraParam01 must hold at least two comma-separated values, type then series,
                ' e.g. "FT,1". With fewer values, Params(1) throws and the catch reports the
                ' error.
                Dim Params() As String = mExtraParam01.Split(",")
                .TipoDocumento = Params(0)
                .Serie = Params(1)
                .Sector = mExtraParam02
                .NossoNoDocumento = xDr("No# Docum#").ToString
                ' Keeps the first ten characters of the cell's text as the date, which is also
                ' used for the load and unload dates. Text shorter than ten characters throws into
                ' the catch.
                .Data = xDr("Data").ToString.Substring(0, 10)
                .TipoPreco = 6
                .IVAIncluido = 0
                .DataCarga = .Data
                .DataDescarga = .Data
                .Origem = BaseXGCOApi.NextOrigemDocumento.Transportes
                .NumeracaoExterna = True
                .GeraMovContabilistico = False
            End With

            'Lines
            For Each line In velvovoDoc.Lines
                With line
                    .TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                    .UseDefaultDesconto = False
                    .UseDefaultPrecoUnitario = False
                    .UseDefaultTaxaIva = True
                    .UseDefaultUnidade = False
                End With
            Next

            ' Inserir Documento
            xResult = mDocCom.InsertFromIsiDoc(velvovoDoc, mDocOriginalLines)


        Catch ex As Exception
            xResult.Tipo = Result.EnumResultType.Error
            xResult.Mensagem = "DTCaltavoEncMatPrima::DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                xResult.Mensagem = xResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
        velvovoDoc.Res.Tipo = xResult.Tipo
        velvovoDoc.Res.Mensagem = xResult.Mensagem
    End Sub
    ''' <summary>
    ''' Copies the first line's NossoLote and VossoLote into header free fields CL01 and CL02 of the
    ''' inserted document. CustFile_GetLines filled those two fields with the row's Acidez and Kgs
    ''' Azeite values.
    ''' </summary>
    Public Sub DocumentoPosProcessar(velvovoDoc As IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim xResult As New Result(Result.EnumResultType.NoError, "")

        Try
            ' The table fetched for the new document only supplies the column layout for NewRow;
            ' the row is stored through DocGcCabCpLivresAdd, not added to this table.
            Dim xDtDocInserido As DataTable = GcHlpDb.DocGcCabCpLivresGet(velvovoDoc.Header.TipoDocumento,
                                                                          velvovoDoc.Header.NossoNoDocumento,
                                                                       velvovoDoc.Header.Serie,
                                                                       velvovoDoc.Header.Ano)
            Dim xDr As DataRow = xDtDocInserido.NewRow
            xDr("TIPODOC") = velvovoDoc.Header.TipoDocumento
            xDr("SERIE") = velvovoDoc.Header.Serie
            xDr("NDOC") = velvovoDoc.Header.NossoNoDocumento
            xDr("ANO") = velvovoDoc.Header.Ano
            xDr("CL01") = velvovoDoc.Lines(0).NossoLote
            xDr("CL02") = velvovoDoc.Lines(0).VossoLote

            ' A failed add marks the document as failed but still goes on to the release below.
            xResult = GcHlpDb.DocGcCabCpLivresAdd(xDr)
            If xResult.Tipo <> Result.EnumResultType.NoError Then
                velvovoDoc.Res.Tipo = Result.EnumResultType.Error
                velvovoDoc.Res.Mensagem = xResult.Mensagem
            End If

            ' Libertar Documento original
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If
        Catch ex As Exception
            velvovoDoc.Res.Tipo = Result.EnumResultType.Error
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                velvovoDoc.Res.Mensagem = velvovoDoc.Res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the created document and releases the original, returning the outcome instead of
    ''' writing it into Res.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(velvovoDoc As IsiDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim xResult As New Result(Result.EnumResultType.NoError, "")

        Try
            ' Eliminar documento destino
            If velvovoDoc.Header.NossoNoDocumento <> 0 And velvovoDoc.Header.CriouDocumento Then
                With velvovoDoc.Header
                    xResult = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If

            ' Libertar Documento original
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

        Catch ex As Exception
            xResult.Tipo = Result.EnumResultType.Error
            xResult.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                xResult.Mensagem = xResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return xResult
    End Function
#End Region

#Region "Connections methods"
    ''' <summary>
    ''' GcHlpDb's shared fields are set before the logger is built, because the log connection
    ''' string is built from them. The API session is then started, and its result is returned.
    ''' </summary>
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword

        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString, "Meldeno Winlagar Control", "Sistema")

        Return ApiInicializar()
    End Function
    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        Return ApiFinalizar()
    End Function
    ''' <summary>
    ''' Requires ConnectionsOpen first; until then mSysLog is Nothing.
    ''' </summary>
    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' DocumentosParaImportar fills only ID, Terceiro and DocOrNumero; the other columns stay
    ''' empty. ID is a String column, so the integer counter is stored as text and
    ''' DocToImportFindById looks it up as text.
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim xDt As New DataTable
        xDt.Columns.Add("ID", GetType(String))
        xDt.Columns.Add("FileName", GetType(String))
        xDt.Columns.Add("Terminal", GetType(String))
        xDt.Columns.Add("DataSync", GetType(String))
        xDt.Columns.Add("Terceiro", GetType(String))
        xDt.Columns.Add("TerceiroNome", GetType(String))
        xDt.Columns.Add("DocOrTipo", GetType(String))
        xDt.Columns.Add("DocOrSerie", GetType(String))
        xDt.Columns.Add("DocOrNumero", GetType(String))
        xDt.Columns.Add("DocOrAno", GetType(String))
        xDt.Columns.Add("Estado", GetType(Integer))
        Return xDt
    End Function

    ''' <summary>
    ''' Reads a key from fixed positions of the file name after the last backslash. The first
    ''' character is skipped; characters 1 to 3, upper-cased, give the type, 4 to 5 the series, 6 to
    ''' 11 the number and 12 to 15 the year. A name shorter than 16 characters throws, and the
    ''' message goes into the key's Tipo and Mensagem.
    ''' </summary>
    Private Function CustFile_GetDocOriginal(sFilename As String) As IsiDocComKey
        Dim xVelvovoDocKey As New IsiDocComKey
        Try
            Dim arrStr() As String = sFilename.Split("\")
            Dim str As String = arrStr(UBound(arrStr))
            xVelvovoDocKey.TipoDocumento = str.Substring(1, 3).ToUpper
            xVelvovoDocKey.Serie = str.Substring(4, 2)
            xVelvovoDocKey.Numero = str.Substring(6, 6)
            xVelvovoDocKey.Ano = str.Substring(12, 4)
            ' Both branches give "T", so the direction is "T" for every type.
            xVelvovoDocKey.DirecaoMovimento = IIf(xVelvovoDocKey.TipoDocumento = "EMP", "T", "T")

        Catch ex As Exception
            xVelvovoDocKey.Tipo = Result.EnumResultType.Error
            xVelvovoDocKey.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                xVelvovoDocKey.Mensagem = xVelvovoDocKey.Mensagem & vbNewLine & ex.InnerException.Message
            End If

        End Try
        Return xVelvovoDocKey
    End Function
    ''' <summary>
    ''' Turns each sheet row of one supplier and document into a line. After any row whose Total is
    ''' not reached by the computed unit price times quantity, it adds an adjustment line. Lines are
    ''' appended to Lns; an exception comes back in the Result, and lines already added stay in Lns.
    ''' </summary>
    Public Function CustFile_GetLines(Fornecedor As String, Numdoc As String, Lns As List(Of IsiDocComLine)) As Result
        Dim xResult As New Result(Result.EnumResultType.NoError, "")

        Dim xLn As IsiDocComLine = Nothing
        Dim xQt As Double = 0
        Dim xArtigo As String = String.Empty
        Dim xUnidade As String = String.Empty
        Dim xPreco As String = String.Empty
        Dim xArmazem As String = String.Empty


        Dim xAcidez As Double = 0
        Dim xKgsAzeite As Double = 0
        Dim xTotal As Double = 0

        Try
            Dim xArrDr() As DataRow = mXlsToImport.Select("Fornecedor='" & Fornecedor & "' AND [No# Docum#]='" & Numdoc & "' ")
            Dim xNumLinha As Integer = 0

            For Each xDr As DataRow In xArrDr
                ' Empty cells fall back to 0 or an empty string through NotNull.
                xQt = GcHlpDb.NotNull(xDr("Quantd#"), 0)

                xArtigo = GcHlpDb.NotNull(xDr("Artigo"), "")
                xUnidade = GcHlpDb.NotNull(xDr("Unid#"), "")
                xPreco = GcHlpDb.NotNull(xDr("Preço Un#"), "")
                xArmazem = GcHlpDb.NotNull(xDr("Armaz#"), "")

                xAcidez = GcHlpDb.NotNull(xDr("Acidez"), 0)
                xKgsAzeite = GcHlpDb.NotNull(xDr("Kgs Azeite"), 0)
                xTotal = GcHlpDb.NotNull(xDr("Total"), 0)

                ' Rows with zero quantity or no article are skipped and get no line number.
                ' Skipping zero quantity also keeps CustFile_Prunitario from dividing by zero.
                If xQt <> 0 And xArtigo <> "" Then
                    xLn = New IsiDocComLine
                    xNumLinha += 1

                    Dim pvpnovo As Double = 0
                    With xLn
                        ' The warehouse is left-padded with zeros to three characters, e.g. "5"
                        ' becomes "005".
                        .Armazem = Right("000" & xArmazem, 3)
                        .Artigo = xArtigo
                        .Desconto = ""
                        .DescontoValor = 0
                        .Descricao = ""
                        .Estado = EstadoLinha.Estado1
                        .UseDefaultDescricao = True
                        .Factor = 1
                        .LinhaOriginal = 0
                        .LinhaRelacionada = 0
                        .NumeroDaLinha = 0
                        .NumeroOriginal = 0
                        .OrDoc = ""
                        .OrAno = 0
                        .OrNum = 0
                        .OrSerie = 0
                        If xPreco = "" Then
                            .PrecoUnitario = 0
                        Else
                            Dim xNewPru As Double = 0
                            xPreco = xPreco.Replace(".", ",")
                            Double.TryParse(xPreco, xNewPru)
                            .PrecoUnitario = xNewPru
                        End If
                        ' The unit price is derived from Total and quantity, and pvpnovo receives
                        ' the amount still missing to reach Total. Worked: Total 100 and quantity
                        ' 30 give a price of 3.333, a cost of 99.99 and a pvpnovo of 0.01.
                        .PrecoUnitario = CustFile_Prunitario(xTotal, xQt, pvpnovo)
                        .UseDefaultPrecoUnitario = False
                        .Quantidade = xQt
                        .TaxaDesconto = 0
                        .UseDefaultDesconto = True
                        .TaxaIva = 0
                        .UseDefaultTaxaIva = True
                        .TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                        .Unidade = xUnidade
                        .UseDefaultUnidade = False
                        .ValorDescontoLinha = 0
                        .Vendedor = ""
                        ' Acidez and Kgs Azeite travel in the lot fields; DocumentoPosProcessar
                        ' reads them back from the first line.
                        .NossoLote = xAcidez.ToString
                        .VossoLote = xKgsAzeite.ToString
                        .DataValidadeLote = ""
                        .NumeroSerie = ""
                        .MotivoIsencao = ""
                        ' The counter rises only for lines actually added, and the adjustment line
                        ' below takes the next number.
                        .LinhaDeContagem = xNumLinha
                        .EcotaxaProcessada = True
                    End With
                    Lns.Add(xLn)

                    ' The adjustment line is one unit of the ExtraParam03 article priced at the
                    ' missing amount, in the same warehouse and unit, so the two lines together
                    ' reach the row's Total. In the example above it adds 1 × 0.01 to the 99.99.
                    If pvpnovo > 0 Then

                        Dim xLnE As New IsiDocComLine
                        xNumLinha += 1
                        xLnE.Armazem = Right("000" & xArmazem, 3)
                        xLnE.Artigo = mExtraParam03
                        xLnE.Desconto = ""
                        xLnE.DescontoValor = 0
                        xLnE.Estado = EstadoLinha.Estado1
                        xLnE.UseDefaultDescricao = True
                        xLnE.Factor = 1
                        xLnE.LinhaOriginal = 0
                        xLnE.LinhaRelacionada = 0
                        xLnE.NumeroDaLinha = 0
                        xLnE.NumeroOriginal = 0
                        xLnE.OrDoc = ""
                        xLnE.OrAno = 0
                        xLnE.OrNum = 0
                        xLnE.OrSerie = 0
                        xLnE.PrecoUnitario = pvpnovo
                        xLnE.UseDefaultPrecoUnitario = False
                        xLnE.Quantidade = 1
                        xLnE.TaxaDesconto = 0
                        xLnE.UseDefaultDesconto = True
                        xLnE.TaxaIva = 0
                        xLnE.UseDefaultTaxaIva = True
                        xLnE.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                        xLnE.Unidade = xUnidade
                        xLnE.UseDefaultUnidade = False
                        xLnE.ValorDescontoLinha = 0
                        xLnE.Vendedor = ""
                        xLnE.NossoLote = ""
                        xLnE.VossoLote = ""
                        xLnE.DataValidadeLote = ""
                        xLnE.NumeroSerie = ""
                        xLnE.MotivoIsencao = ""
                        xLnE.LinhaDeContagem = xNumLinha
                        xLnE.EcotaxaProcessada = True


                        Lns.Add(xLnE)

                    End If
                End If
            Next

        Catch ex As Exception
            xResult.Tipo = Result.EnumResultType.Error
            xResult.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                xResult.Mensagem = xResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return xResult
    End Function

    ''' <summary>
    ''' Returns val divided by qnt, truncated to three decimals, as the unit price, and puts into
    ''' newpru the amount by which that price times qnt falls short of val, in cents. qnt must not
    ''' be zero, which CustFile_GetLines ensures. Worked: val 10 and qnt 3 give 3.333; the cost
    ''' 9.999 rounds to 10.00, which equals val, so newpru is 0.
    ''' </summary>
    Private Function CustFile_Prunitario(val As Double, qnt As Double, ByRef newpru As Double) As Double

        Dim newprunitario As Double = val / qnt
        ' For positive values truncation never rounds up, so the price times qnt stays at or below
        ' val before the cost is rounded.
        newprunitario = Math.Truncate(newprunitario * 1000) / 1000

        Dim cost As Decimal = newprunitario * qnt
        ' The cost is rounded to cents as a Decimal, with halves going away from zero, so a cost
        ' of 9.999 compares as 10.00.
        cost = Math.Round(cost, 2, MidpointRounding.AwayFromZero)

        If Convert.ToDouble(cost) = val Then
            newpru = 0
        ElseIf Convert.ToDouble(cost) < val Then

            ' Documentos em que o prunit*qnt < than val, corrigir com o newprunit
            newpru = val - Convert.ToDouble(cost)
            newpru = Math.Truncate(newpru * 100) / 100

        ElseIf Convert.ToDouble(cost) > val Then

            newprunitario = val / qnt
            newprunitario = Math.Truncate(newprunitario * 100) / 100

            cost = newprunitario * qnt

            If Convert.ToDouble(cost) = val Then
                newpru = 0
            ElseIf Convert.ToDouble(cost) < val Then

                ' Documentos em que o prunit*qnt < than val, corrigir com o newprunit
                newpru = val - Convert.ToDouble(cost)
                newpru = Math.Truncate(newpru * 100) / 100
            End If

        End If


        ' A final check tops newpru up by any remaining gap, so that newpru plus the cost reaches
        ' val.
        If newpru + Convert.ToDouble(cost) < val Then
            Console.WriteLine("")
            newpru = newpru + (val - (newpru + Convert.ToDouble(cost)))
        End If

        If (newpru + Convert.ToDouble(cost)) < val Then
            Console.WriteLine("")
            newpru = newpru - ((newpru + Convert.ToDouble(cost)) - val)
        End If

        Return newprunitario

    End Function

    ''' <summary>
    ''' Checks each line against the location table, the article's composition, the original
    ''' document's lines and the stock. It collects every problem instead of stopping at the first,
    ''' joins the messages with line breaks and sets Tipo to Error on any failure. An exception
    ''' replaces the collected message with its own.
    ''' </summary>
    Private Function CustFile_ValidaLinhas(docimp As IsiDocComercial) As Result
        Dim xResult As New Result(Result.EnumResultType.NoError, "")
        Dim xDt As DataTable = Nothing
        Dim arrDrs() As DataRow

        Try
            xDt = GcHlpDb.CaltavoLocalizacoesGet("", "")
            For Each xLin As IsiDocComLine In docimp.Lines
                ' CaltaVoLocal must appear in the LOCAL column; the destination location is
                ' checked only when it is set.
                arrDrs = xDt.Select("LOCAL='" & xLin.CaltaVoLocal & "' ")
                If arrDrs.Count = 0 Then
                    xResult.Tipo = Result.EnumResultType.Error
                    xResult.Mensagem = xResult.Mensagem & IIf(xResult.Mensagem.Length = 0, String.Format(errLocalNaoExiste, xLin.CaltaVoLocal, xLin.LinhaDeContagem), vbNewLine & String.Format(errLocalNaoExiste, xLin.CaltaVoLocal, xLin.LinhaDeContagem))
                End If

                If Not IsNothing(xLin.CaltaVoLocalDest) Then
                    arrDrs = xDt.Select("LOCAL='" & xLin.CaltaVoLocalDest & "' ")
                    If arrDrs.Count = 0 Then
                        xResult.Tipo = Result.EnumResultType.Error
                        xResult.Mensagem = xResult.Mensagem & IIf(xResult.Mensagem.Length = 0, String.Format(errLocalNaoExiste, xLin.CaltaVoLocalDest, xLin.LinhaDeContagem), vbNewLine & String.Format(errLocalNaoExiste, xLin.CaltaVoLocalDest, xLin.LinhaDeContagem))
                    End If
                End If

                ' A line whose article ArtigoTemComposicao reports as True gets the errNaoComposto
                ' message.
                If GcHlpDb.ArtigoTemComposicao(xLin.Artigo) = True Then
                    xResult.Tipo = Result.EnumResultType.Error
                    xResult.Mensagem = xResult.Mensagem & IIf(xResult.Mensagem.Length = 0, String.Format(errNaoComposto, xLin.Artigo, xLin.LinhaDeContagem), vbNewLine & String.Format(errNaoComposto, xLin.Artigo, xLin.LinhaDeContagem))
                End If

                ' The first original line with the same article supplies the warehouse and unit
                ' price. Stock is then checked in that warehouse for the line's quantity.
                arrDrs = mDocOriginalLines.Select("ARTIGO='" & xLin.Artigo & "'")
                If arrDrs.Count = 0 Then
                    xResult.Tipo = Result.EnumResultType.Error
                    xResult.Mensagem = xResult.Mensagem & IIf(xResult.Mensagem.Length = 0, String.Format(errNoArtigo, xLin.Artigo, xLin.LinhaDeContagem), vbNewLine & String.Format(errNoArtigo, xLin.Artigo, xLin.LinhaDeContagem))
                Else
                    xLin.Armazem = arrDrs(0)("ARMAZEM")
                    xLin.PrecoUnitario = arrDrs(0)("PRUNIT")
                    If Not GcHlpDb.ArtigoTemExistenciaSuficiente(xLin.Artigo, xLin.Quantidade, xLin.Armazem) Then
                        xResult.Tipo = Result.EnumResultType.Error
                        xResult.Mensagem = xResult.Mensagem & IIf(xResult.Mensagem.Length = 0, String.Format(errNoStock, xLin.Artigo, xLin.LinhaDeContagem, docimp.Header.Terceiro), vbNewLine & String.Format(errNoStock, xLin.Artigo, xLin.LinhaDeContagem, xLin.Armazem))
                    End If
                End If
            Next

        Catch ex As Exception
            xResult.Tipo = Result.EnumResultType.Error
            xResult.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                xResult.Mensagem = xResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return xResult
    End Function

    ''' <summary>
    ''' Finds the equivalence pair for the first original document. It tries an exact match on type,
    ''' series, sector and direction first, then a pair whose origin series is 0. Only the first
    ''' entry of DocsOriginais is used; with none, or with no match, the result is Nothing. The
    ''' document's values are upper-cased before comparing.
    ''' </summary>
    Private Function CustFile_Equivalencia(velvovoDoc As IsiDocComercial) As IsiDocComKeyPar
        Dim xVelvovoEqv As IsiDocComKeyPar = Nothing
        Dim xOldTd As String = String.Empty
        Dim xOldSr As Integer = 0
        Dim xOldSc As String = String.Empty
        Dim xOldDr As String = String.Empty

        If velvovoDoc.DocsOriginais.Count > 0 Then
            xOldTd = velvovoDoc.DocsOriginais.Item(0).TipoDocumento.ToUpper
            xOldSr = velvovoDoc.DocsOriginais.Item(0).Serie
            xOldSc = velvovoDoc.DocsOriginais.Item(0).Sector.ToUpper
            xOldDr = velvovoDoc.DocsOriginais.Item(0).DirecaoMovimento.ToUpper

            xVelvovoEqv = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = xOldTd AndAlso
                                                     x.Origem.Serie = xOldSr AndAlso
                                                     x.Origem.Sector = xOldSc AndAlso
                                                     x.Origem.DirecaoMovimento = xOldDr)
            If IsNothing(xVelvovoEqv) Then
                xVelvovoEqv = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = xOldTd AndAlso
                                                         x.Origem.Serie = 0 AndAlso
                                                         x.Origem.Sector = xOldSc AndAlso
                                                         x.Origem.DirecaoMovimento = xOldDr)
            End If
        End If
        Return xVelvovoEqv
    End Function
    ''' <summary>
    ''' Builds a pair whose Destino comes from ExtraParam06 to 08, with Finaliza and Imprime off;
    ''' Origem is left as constructed.
    ''' </summary>
    Private Function CustFile_DocACriar(param As String) As IsiDocComKeyPar
        Dim xVelvovoEqv As New IsiDocComKeyPar
        With xVelvovoEqv.Destino
            .TipoDocumento = mExtraParam06
            .Serie = mExtraParam07
            .Sector = mExtraParam08
            .Finaliza = False
            .Imprime = False
        End With
        Return xVelvovoEqv
    End Function

    ''' <summary>
    ''' Returns the first list row whose ID text equals id, or Nothing. Until DocumentosParaImportar
    ''' has been read, mDocToImport is Nothing and Select throws, which both callers catch.
    ''' </summary>
    Private Function DocToImportFindById(id As String) As DataRow
        Dim xDr As DataRow = Nothing
        Dim xFind As String = "Id ='" & id & "'"
        Dim arr() As DataRow = mDocToImport.Select(xFind)

        For i = 0 To arr.GetUpperBound(0)
            xDr = arr(i)
            Exit For

        Next
        Return xDr
    End Function

#End Region

#Region "API"
    ''' <summary>
    ''' The API object is created only once, so reconnecting reuses it; the session settings are
    ''' passed in a fixed order.
    ''' </summary>
    Private Function ApiInicializar() As Result
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi With {.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.XGCO2017}
        End If
        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function
    ''' <summary>
    ''' Always returns NoError, whatever Terminar does. It needs ConnectionsOpen to have created
    ''' mApiXGCO first.
    ''' </summary>
    Private Function ApiFinalizar() As Result
        Dim xResult As New Result(Result.EnumResultType.NoError, "")
        mApiXGCO.Terminar()
        Return xResult
    End Function
#End Region

End Class
