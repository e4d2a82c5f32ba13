' Imports a counts spreadsheet as the lines of a commercial document and inserts that document
' through a BaseXGCOApi session, implementing IDataProvider. Property setters only store values in
' m fields. ExtraParam01 to 07 name spreadsheet columns, and 08 to 11 supply header values. The
' code needs this order: ConnectionsOpen creates mApiXGCO and the logger; reading
' DocumentosParaImportar builds mDocToImport, which the id-based methods search;
' DocumentoPreProcessar creates mDocCom, which DocumentoImportar, DocumentoPosProcessar and
' DocumentoCancelarProcessamento call; and ConnectionsClose ends the API session. Line validation
' and the equivalence lookup compare imported lines and original-document keys against the shared
' mDocOriginalLines and mDocsEquival.
Imports elveVo
Imports isiXGCOCore2017
Imports isiXGCOCore2017.Logger

Public Class DTPelletraInventario
    Implements IDataProvider
    ''' <summary>
    ''' Message templates filled with String.Format, where {0} names the document id, article, local
    ''' or file and {1} the line of the counts file.
    ''' </summary>
    Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."

    ''' <summary>
    ''' These templates concern an original document; errNoArtigo is used when a counted article has
    ''' no line in mDocOriginalLines.
    ''' </summary>
    Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Const errNoArtigo As String = "Artigo < {0} > indicado na linha {1}, não existe no documento origem."
    Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

    ''' <summary>
    ''' Connection settings kept by the setters. ConnectionsOpen copies the four mBD values into
    ''' GcHlpDb, mBook is passed to XclDataReader.ReadDataFile, and mDataSource becomes the FileName
    ''' of the single row in DocumentosParaImportar.
    ''' </summary>
    Private mBook As String
    Private mDataSource As String
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String
    Private mBDServer As String
    Private mBDDataBase As String
    Private mBDUser As String
    Private mBDPassword As String

    ''' <summary>
    ''' ApiInicializar passes these to mApiXGCO.Inicializar in this order each time connections are
    ''' opened.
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

    ''' <summary>
    ''' State shared between calls. mApiXGCO lives across documents, mDocToImport is replaced on
    ''' each read of DocumentosParaImportar, mDocsEquival is replaced by the DocumentosEquivalencias
    ''' setter, and mDocCom is recreated by DocumentoPreProcessar. mDocOriginal is released only
    ''' when it is not Nothing, and mDocOriginalLines is handed to InsertFromIsiDoc and searched by
    ''' article in CustFile_ValidaLinhas.
    ''' </summary>
    Private mApiXGCO As BaseXGCOApi
    Private mDocToImport As DataTable
    Private mDocsEquival As New List(Of IsiDocComKeyPar)
    Private mDocCom As DocumentoComercial = Nothing
    Private mDocOriginal As Object
    Private mDocOriginalLines As DataTable
    Private mDocOriginalCpLiv As DataTable
    Private mAlterouLinhasOriginal As Boolean = False
    ''' <summary>
    ''' Stays Nothing until ConnectionsOpen, so SysLog depends on that call having run.
    ''' </summary>
    Private mSysLog As Logger = Nothing

    ''' <summary>
    ''' Kept in mExtraParam01, the column that CustFile_GetLines groups rows by and reads as the
    ''' article code.
    ''' </summary>
    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Set(value As String)
            mExtraParam01 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' mExtraParam02 is the quantity column; a cell that does not parse as Double leaves the line's
    ''' quantity at 0.
    ''' </summary>
    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Set(value As String)
            mExtraParam02 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' mExtraParam03 is the unit-price column; in a multi-row article group only the first row's
    ''' price is read.
    ''' </summary>
    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Set(value As String)
            mExtraParam03 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' mExtraParam04 is the warehouse column copied to each line's Armazem.
    ''' </summary>
    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Set(value As String)
            mExtraParam04 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' mExtraParam05 is the column read into NossoLote.
    ''' </summary>
    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Set(value As String)
            mExtraParam05 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' mExtraParam06 is the column read into VossoLote, and CustFile_DocACriar also takes it as the
    ''' destination document type.
    ''' </summary>
    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Set(value As String)
            mExtraParam06 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' mExtraParam07 is the lot expiry column, and CustFile_DocACriar converts it with CInt as the
    ''' destination series.
    ''' </summary>
    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Set(value As String)
            mExtraParam07 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' mExtraParam08 becomes the header TipoDocumento in DocumentoImportar and the destination
    ''' sector in CustFile_DocACriar.
    ''' </summary>
    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Set(value As String)
            mExtraParam08 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' DocumentoImportar converts mExtraParam09 with CInt to the header series, so text that is not
    ''' a whole number ends that import with an error result.
    ''' </summary>
    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Set(value As String)
            mExtraParam09 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' DocumentoImportar uses mExtraParam10 for both the header Terceiro and the header Sector.
    ''' </summary>
    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Set(value As String)
            mExtraParam10 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' mExtraParam11 is assigned as text to the header Data.
    ''' </summary>
    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Set(value As String)
            mExtraParam11 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' mBook is passed to XclDataReader.ReadDataFile when the counts file is read.
    ''' </summary>
    Public Property Book As String Implements IDataProvider.Book
        Set(value As String)
            mBook = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' mDataSource is the counts file path, and it becomes the FileName of the one row listed for
    ''' import.
    ''' </summary>
    Public Property DataSource As String Implements IDataProvider.DataSource
        Set(value As String)
            mDataSource = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Each read rebuilds the list and adds one row with ID "1" and FileName mDataSource, filling
    ''' the first two columns by position; the other columns stay DBNull. Because mDocToImport is
    ''' replaced, id lookups can only find "1". This property must be read before
    ''' DocumentoEmProcessamento, DocumentoParaImportar or DocumentoProcessado, since they select on
    ''' mDocToImport.
    ''' </summary>
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Dim rww As Integer = 1

            mDocToImport = BuildDocumentsList()
            mDocToImport.Rows.Add(rww.ToString, mDataSource)

            Return mDocToImport
        End Get
    End Property

    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Set(value As String)
            mInitialCatalog = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property Password As String Implements IDataProvider.Password
        Set(value As String)
            mPassword = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property User As String Implements IDataProvider.User
        Set(value As String)
            mUser = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' The XGCO settings are only stored here and are consumed by ApiInicializar.
    ''' </summary>
    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Set(value As String)
            mXGCOPercWin = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Set(value As String)
            mXGCOPercLog = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Set(value As String)
            mXGCOEmpresa = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Set(value As String)
            mXGCOLogin = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Set(value As String)
            mXGCOPassword = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Set(value As String)
            mXGCOLoginAlt = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Set(value As String)
            mXGCOPasswordAlt = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' The mBD values are copied into GcHlpDb by ConnectionsOpen.
    ''' </summary>
    Public Property BDServer As String Implements IDataProvider.BDServer
        Set(value As String)
            mBDServer = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Set(value As String)
            mBDDataBase = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property BDUser As String Implements IDataProvider.BDUser
        Set(value As String)
            mBDUser = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Set(value As String)
            mBDPassword = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Replaces mDocsEquival with pairs parsed from the array, skipping index 0 and empty entries.
    ''' Each entry has the form origin;destination. The origin holds four comma-separated fields:
    ''' type, series, sector and direction. The destination holds five: type, series, sector, a
    ''' finalize flag and a fifth field not read here. A wrong count throws an exception naming the
    ''' set index. For example, "FT,1,A,s;GT,,B,S,x" gives origin FT, series 1, sector A, direction
    ''' S, and destination GT, series 0, sector B, Finaliza True.
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Set(value As String())
            Dim spvalues() As String
            Dim i As Integer = 0
            Dim docPar As IsiDocComKeyPar = Nothing

            mDocsEquival.Clear()

            spvalues = value
            For i = 1 To spvalues.Length - 1
                If spvalues(i) <> "" Then
                    Dim sp As String() = spvalues(i).Split(";")
                    If sp.Length <> 2 Then
                        Throw New Exception("Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    Dim sporig() As String = sp(0).Split(",")
                    Dim spdest() As String = sp(1).Split(",")
                    If sporig.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    If spdest.Length <> 5 Then
                        Throw New Exception("Documento destino do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    docPar = New IsiDocComKeyPar
                    docPar.Origem.TipoDocumento = sporig(0).Trim
                    ' An empty series becomes 0, which CustFile_Equivalencia uses as the fallback
                    ' matching any series of the same type, sector and direction.
                    docPar.Origem.Serie = IIf(sporig(1).Trim = "", 0, sporig(1).Trim)
                    docPar.Origem.Sector = sporig(2).Trim
                    ' Only the direction is uppercased here. CustFile_Equivalencia uppercases the
                    ' document's type, sector and direction before comparing, so type and sector
                    ' must be written in uppercase to match.
                    docPar.Origem.DirecaoMovimento = sporig(3).ToUpper.Trim

                    docPar.Destino.TipoDocumento = spdest(0).Trim
                    docPar.Destino.Serie = IIf(spdest(1).Trim = "", 0, spdest(1).Trim)
                    docPar.Destino.Sector = spdest(2).Trim
                    ' Finaliza is set only for S or s; otherwise it keeps its initial value.
                    If spdest(3).Trim.ToUpper = "S" Then
                        docPar.Destino.Finaliza = True
                    End If

                    mDocsEquival.Add(docPar)
                End If
            Next

        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Returns an error result when the id is not in mDocToImport and otherwise leaves the Result
    ''' untouched. An exception, such as selecting on an mDocToImport not yet built, becomes an
    ''' error whose message includes any inner exception.
    ''' </summary>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim res As New Result

        Try
            If IsNothing(DocToImportFindById(id)) Then
                res.Tipo = Result.EnumResultType.Erro
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return res
    End Function

    ''' <summary>
    ''' Builds the document for an id. The header's ExternalId is set even when the id is unknown,
    ''' lines are read from the row's file only while no error is recorded, and an empty line list
    ''' becomes errNoValidLines. The local result's Tipo, Mensagem and Erro are copied to isiDoc.Res
    ''' at the end, so callers read the outcome there.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As IsiDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim isiDoc As New IsiDocComercial
        Dim res As New Result
        Dim docR As DataRow = Nothing

        Try
            docR = DocToImportFindById(id)

            If IsNothing(docR) Then
                res.Tipo = Result.EnumResultType.Erro
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            isiDoc.Header.ExternalId = id

            If res.Tipo = Result.EnumResultType.Sucesso Then
                res = CustFile_GetLines(docR("Filename"), isiDoc.Lines)
            End If
            ' The count check runs only after a successful read, so a read error keeps its own
            ' message instead of errNoValidLines.
            If res.Tipo = Result.EnumResultType.Sucesso AndAlso isiDoc.Lines.Count = 0 Then
                res.Tipo = Result.EnumResultType.Erro
                res.Mensagem = String.Format(errNoValidLines, docR("FileName"))
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        isiDoc.Res.Tipo = res.Tipo
        isiDoc.Res.Mensagem = res.Mensagem
        isiDoc.Res.Erro = res.Erro

        Return isiDoc
    End Function

    ''' <summary>
    ''' Returns a new Result whatever the lookup finds; nothing in mDocToImport is changed.
    ''' </summary>
    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim res As New Result

        If IsNothing(DocToImportFindById(id)) Then
            ' em principio não vai acontecer
        End If

        Return res
    End Function

    ''' <summary>
    ''' Creates a fresh DocumentoComercial on the shared mApiXGCO for each document that is not
    ''' Nothing, replacing the previous mDocCom. ConnectionsOpen must have run first so that the API
    ''' object exists.
    ''' </summary>
    Public Sub DocumentoPreProcessar(doc As IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar

        Try

            If Not IsNothing(doc) Then
                mDocCom = New DocumentoComercial(mApiXGCO)
            End If

        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.Erro
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem &= vbCrLf & ex.InnerException.Message
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Fills the header from fixed values and the extra parameters, then inserts the document with
    ''' InsertFromIsiDoc together with mDocOriginalLines. mDocCom comes from DocumentoPreProcessar,
    ''' so calling this first raises an exception that becomes an error result. Only Tipo and
    ''' Mensagem are copied back to isiDoc.Res.
    ''' </summary>
    Public Sub DocumentoImportar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoImportar
        Dim res As New Result
        Try
            With isiDoc.Header
                .TipoMovimento = "C"
                .Terceiro = mExtraParam10
                .TipoDocumento = mExtraParam08
                .Serie = CInt(mExtraParam09)
                .Sector = mExtraParam10
                ' NossoNoDocumento starts at 0; DocumentoCancelarProcessamento deletes only when
                ' it is no longer 0 afterwards.
                .NossoNoDocumento = 0
                .Data = mExtraParam11
                .TipoPreco = BaseXGCOApi.EnumTipoPreco.PorDefeito
                .IVAIncluido = BaseXGCOApi.SimNao.Nao
                .Origem = BaseXGCOApi.NextOrigemDocumento.Api
            End With

            res = mDocCom.InsertFromIsiDoc(isiDoc, mDocOriginalLines)

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "DTCaltavoEncMatPrima::DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        isiDoc.Res.Tipo = res.Tipo
        isiDoc.Res.Mensagem = res.Mensagem
    End Sub

    ''' <summary>
    ''' Releases mDocOriginal through mDocCom when it is set. An exception is written into
    ''' isiDoc.Res, overwriting the earlier outcome.
    ''' </summary>
    Public Sub DocumentoPosProcessar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar

        Try
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

        Catch ex As Exception
            isiDoc.Res.Tipo = Result.EnumResultType.Erro
            isiDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                isiDoc.Res.Mensagem &= vbCrLf & ex.InnerException.Message
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Deletes the document identified by the header's type, number, series and year when the
    ''' number is not 0, then releases mDocOriginal as DocumentoPosProcessar does. The Delete result
    ''' is returned, and a later exception replaces it with an error.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(isiDoc As IsiDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim res As New Result

        Try

            If isiDoc.Header.NossoNoDocumento <> 0 Then
                With isiDoc.Header
                    res = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If

            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return res
    End Function

    ''' <summary>
    ''' Copies the mBD settings into the shared GcHlpDb fields before the logger's connection string
    ''' is built from GcHlpDb, then starts the API session and returns the Result of
    ''' mApiXGCO.Inicializar. Because the GcHlpDb fields are shared, other users of GcHlpDb see
    ''' these values too.
    ''' </summary>
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword

        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString, "Pelletra Inventário", "Sistema")

        Return ApiInicializar()
    End Function

    ''' <summary>
    ''' ApiFinalizar needs mApiXGCO, which exists only after ConnectionsOpen.
    ''' </summary>
    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        Return ApiFinalizar()
    End Function

    ''' <summary>
    ''' Writes through the logger created in ConnectionsOpen, so calling it before that call fails
    ''' on a Nothing logger.
    ''' </summary>
    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

    ''' <summary>
    ''' Column order matters because DocumentosParaImportar adds rows by position, so ID and
    ''' FileName must stay first and second. Estado is the only Integer column.
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim dt As New DataTable
        With dt
            With .Columns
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
        End With
        Return dt
    End Function

    ''' <summary>
    ''' Derives the original document key from the file name after the last backslash. Character 0
    ''' is skipped, characters 1 to 3 give the uppercased type, 4 to 5 the series, 6 to 11 the
    ''' number and 12 to 15 the year. For a name whose characters 1 to 11 are FAT07000123, the type
    ''' is FAT, the series 7 and the number 123. A name that is too short or has non-numeric parts
    ''' throws, and the message is stored in the key instead. DirecaoMovimento is T in both IIf
    ''' branches.
    ''' </summary>
    Private Function CustFile_GetDocOriginal(sFilename As String) As IsiDocComKey
        Dim key As New IsiDocComKey

        Try
            Dim sp() As String = sFilename.Split("\")
            Dim filename As String = sp(UBound(sp))
            key.TipoDocumento = filename.Substring(1, 3).ToUpper
            key.Serie = CInt(filename.Substring(4, 2))
            key.Numero = CInt(filename.Substring(6, 6))
            key.Ano = CInt(filename.Substring(12, 4))
            key.DirecaoMovimento = IIf(key.TipoDocumento = "EMP", "T", "T")

        Catch ex As Exception
            key.Tipo = Result.EnumResultType.Erro
            key.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                key.Mensagem &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return key
    End Function

    ''' <summary>
    ''' Reads the sheet into a table and builds lines from its rows, grouping them by the distinct
    ''' values of the mExtraParam01 column, so lines come out grouped by article. Numbers that fail
    ''' to parse become 0. An exception stops the read with an error result, while lines already
    ''' added stay in Lns.
    ''' </summary>
    Function CustFile_GetLines(ByVal sFileName As String, Lns As List(Of IsiDocComLine)) As Result
        Dim res As New Result
        Dim ln As IsiDocComLine = Nothing
        Dim prunit As Double = 0

        Try

            Dim ficheiro As New XclDataReader With {.FileName = sFileName}
            Dim xcl As DataTable = ficheiro.ReadDataFile(mBook)
            ' ToTable(True, column) keeps one row per distinct article value, and these rows drive
            ' the per-article loop below.
            Dim artigos As DataTable = xcl.DefaultView.ToTable(True, mExtraParam01)

            For Each artRow As DataRow In artigos.Rows

                ' The filter is built by concatenating the cell text, so an article code
                ' containing a quote makes Select throw and ends the read with an error.
                Dim lnsArt() As DataRow = xcl.Select("[" & mExtraParam01 & "]='" & artRow(mExtraParam01).ToString & "' ")
                ' In a group of two or more rows, the first row supplies only the unit price and
                ' adds no line; each later row becomes a line at that price. For example, rows
                ' with prices 2.5, 3 and 4 and quantities 10, 5 and 6 give two lines, with
                ' quantities 5 and 6, both priced 2.5.
                If lnsArt.Length > 1 Then
                    For idx As Integer = 0 To lnsArt.Length - 1
                        Dim lnart As DataRow = lnsArt(idx)
                        If idx = 0 Then
                            ' check valor unitário
                            Double.TryParse(lnart(mExtraParam03).ToString, prunit)
                        Else
                            ln = New IsiDocComLine
                            With ln
                                .Artigo = lnart(mExtraParam01).ToString
                                .Armazem = lnart(mExtraParam04).ToString
                                .Estado = EstadoLinha.Estado1
                                .UseDefaultDescricao = True
                                .PrecoUnitario = prunit
                                .UseDefaultPrecoUnitario = False
                                .UseDefaultTaxaIva = True
                                .UseDefaultUnidade = True
                                .TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                                Double.TryParse(lnart(mExtraParam02).ToString, .Quantidade)
                                .UseDefaultDesconto = False
                                .TaxaDesconto = 0
                                .NossoLote = lnart(mExtraParam05).ToString
                                .VossoLote = lnart(mExtraParam06).ToString
                                ' A DBNull expiry becomes empty text; any other value is formatted
                                ' yyyy-MM-dd.
                                .DataValidadeLote = If(IsDBNull(lnart(mExtraParam07)), "", Format(lnart(mExtraParam07), "yyyy-MM-dd"))
                            End With
                            Lns.Add(ln)
                        End If
                    Next
                ElseIf lnsArt.Length = 1 Then
                    ' A single row becomes a line with its own price and quantity.
                    Dim lnart As DataRow = lnsArt(0)
                    ln = New IsiDocComLine
                    With ln
                        .Artigo = lnart(mExtraParam01).ToString
                        .Armazem = lnart(mExtraParam04).ToString
                        .Estado = EstadoLinha.Estado1
                        .UseDefaultDescricao = True
                        Double.TryParse(lnart(mExtraParam03).ToString, .PrecoUnitario)
                        .UseDefaultPrecoUnitario = False
                        .UseDefaultTaxaIva = True
                        .UseDefaultUnidade = True
                        .TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                        Double.TryParse(lnart(mExtraParam02).ToString, .Quantidade)
                        .UseDefaultDesconto = False
                        .TaxaDesconto = 0
                        .NossoLote = lnart(mExtraParam05).ToString
                        .VossoLote = lnart(mExtraParam06).ToString
                        .DataValidadeLote = If(IsDBNull(lnart(mExtraParam07)), "", Format(lnart(mExtraParam07), "yyyy-MM-dd"))
                    End With
                    Lns.Add(ln)
                End If

            Next

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return res
    End Function

    ''' <summary>
    ''' Checks every line and collects all failures in one message, joined by CrLf, rather than
    ''' stopping at the first. For each line it checks that the local exists, that the destination
    ''' local exists when one is set, that the article has no composition, and that the article
    ''' appears in mDocOriginalLines. An exception replaces the collected messages with its own
    ''' text.
    ''' </summary>
    Private Function CustFile_ValidaLinhas(ByVal docimp As IsiDocComercial) As Result
        Dim res As New Result
        Dim locs As DataTable = Nothing

        Try
            ' The locals are fetched once before the loop, so each line filters them in memory.
            locs = GcHlpDb.CaltavoLocalizacoesGet("", "")

            For Each ln In docimp.Lines
                Dim ft() As DataRow = locs.Select("LOCAL='" & ln.CaltaVoLocal & "' ")
                If ft.Count = 0 Then
                    res.Tipo = Result.EnumResultType.Erro
                    res.Mensagem &= IIf(res.Mensagem.Length = 0,
                                    String.Format(errLocalNaoExiste, ln.CaltaVoLocal, ln.LinhaDeContagem),
                                    vbCrLf & String.Format(errLocalNaoExiste, ln.CaltaVoLocal, ln.LinhaDeContagem))
                End If
                If Not IsNothing(ln.CaltaVoLocalDest) Then
                    ft = locs.Select("LOCAL='" & ln.CaltaVoLocalDest & "' ")
                    If ft.Count = 0 Then
                        res.Tipo = Result.EnumResultType.Erro
                        res.Mensagem &= IIf(res.Mensagem.Length = 0,
                                    String.Format(errLocalNaoExiste, ln.CaltaVoLocalDest, ln.LinhaDeContagem),
                                    vbCrLf & String.Format(errLocalNaoExiste, ln.CaltaVoLocalDest, ln.LinhaDeContagem))
                    End If
                End If

                ' é composto?
                If GcHlpDb.ArtigoTemComposicao(ln.Artigo) Then
                    res.Tipo = Result.EnumResultType.Erro
                    res.Mensagem &= IIf(res.Mensagem.Length = 0,
                                        String.Format(errNaoComposto, ln.Artigo, ln.LinhaDeContagem),
                                        vbCrLf & String.Format(errNaoComposto, ln.Artigo, ln.LinhaDeContagem))
                End If

                ' artigo contado no documento original?
                ft = mDocOriginalLines.Select("ARTIGO='" & ln.Artigo & "'")
                If ft.Count = 0 Then
                    res.Tipo = Result.EnumResultType.Erro
                    res.Mensagem &= IIf(res.Mensagem.Length = 0,
                                    String.Format(errNoArtigo, ln.Artigo, ln.LinhaDeContagem),
                                    vbCrLf & String.Format(errNoArtigo, ln.Artigo, ln.LinhaDeContagem))

                Else
                    ' The warehouse and unit price of the first matching original line overwrite
                    ' the imported values. Stock is then checked for that warehouse and the
                    ' imported quantity.
                    ln.Armazem = ft(0)("ARMAZEM")
                    ln.PrecoUnitario = ft(0)("PRUNIT")
                    If Not GcHlpDb.ArtigoTemExistenciaSuficiente(ln.Artigo, ln.Quantidade, ln.Armazem) Then
                        res.Tipo = Result.EnumResultType.Erro
                        res.Mensagem &= IIf(res.Mensagem.Length = 0,
                                String.Format(errNoStock, ln.Artigo, ln.LinhaDeContagem, docimp.Header.Terceiro),
                                vbCrLf & String.Format(errNoStock, ln.Artigo, ln.LinhaDeContagem, ln.Armazem))
                    End If

                End If

            Next

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return res
    End Function

    ''' <summary>
    ''' Finds the equivalence pair for the first entry in isiDoc.DocsOriginais, comparing the
    ''' uppercased type, sector and direction and the series. An exact series match is tried first,
    ''' and an entry with series 0 is the fallback. With entries (FT,0,A,S) and (FT,3,A,S), an
    ''' original FT series 3, sector A, direction S gets the second entry, while series 5 gets the
    ''' first. Returns Nothing when there is no original document or no entry matches.
    ''' </summary>
    Private Function CustFile_Equivalencia(isiDoc As IsiDocComercial) As IsiDocComKeyPar
        Dim doceq As IsiDocComKeyPar = Nothing
        Dim otp As String = String.Empty
        Dim osr As Integer = 0
        Dim osc As String = String.Empty
        Dim odir As String = String.Empty

        If isiDoc.DocsOriginais.Count > 0 Then
            otp = isiDoc.DocsOriginais(0).TipoDocumento.ToUpper
            osr = isiDoc.DocsOriginais(0).Serie
            osc = isiDoc.DocsOriginais(0).Sector.ToUpper
            odir = isiDoc.DocsOriginais(0).DirecaoMovimento.ToUpper


            doceq = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = otp _
                              AndAlso x.Origem.Serie = osr _
                              AndAlso x.Origem.Sector = osc _
                              AndAlso x.Origem.DirecaoMovimento = odir)

            If IsNothing(doceq) Then
                doceq = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = otp _
                              AndAlso x.Origem.Serie = 0 _
                              AndAlso x.Origem.Sector = osc _
                              AndAlso x.Origem.DirecaoMovimento = odir)
            End If
        End If

        Return doceq
    End Function

    ''' <summary>
    ''' Builds a destination key from mExtraParam06 to 08 with finalizing and printing turned off.
    ''' CInt on mExtraParam07 throws when it is not a whole number.
    ''' </summary>
    Private Function CustFile_DocACriar(param As String) As IsiDocComKeyPar
        Dim keypar As New IsiDocComKeyPar

        With keypar
            .Destino.TipoDocumento = mExtraParam06
            .Destino.Serie = CInt(mExtraParam07)
            .Destino.Sector = mExtraParam08
            .Destino.Finaliza = False
            .Destino.Imprime = False
        End With

        Return keypar
    End Function

    ''' <summary>
    ''' Returns the first row of mDocToImport whose Id equals the text, or Nothing when none match.
    ''' With no match, GetUpperBound(0) is -1, so the loop body never runs. The id is placed inside
    ''' quotes in the filter, so a quote in it makes Select throw.
    ''' </summary>
    Private Function DocToImportFindById(ByVal id As String) As DataRow
        Dim docR As DataRow = Nothing
        Dim strFilter As String = "Id ='" & id & "'"

        Dim drsFound As DataRow() = mDocToImport.Select(strFilter)
        Dim lowB As Integer = 0
        Dim highB As Integer = drsFound.GetUpperBound(0)

        For intCursor = lowB To highB
            docR = drsFound(intCursor)
            Exit For
        Next
        Return docR
    End Function

    ''' <summary>
    ''' The API object is created once with version Ver2017 and reused on later opens. Inicializar
    ''' runs on every call with the stored XGCO values, and its Result is returned.
    ''' </summary>
    Private Function ApiInicializar() As Result
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
            mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.Ver2017
        End If

        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function

    ''' <summary>
    ''' Terminar is called without reading any status, so the returned Result is always a new,
    ''' untouched one.
    ''' </summary>
    Private Function ApiFinalizar() As Result
        Dim res As New Result

        mApiXGCO.Terminar()

        Return res
    End Function

End Class
