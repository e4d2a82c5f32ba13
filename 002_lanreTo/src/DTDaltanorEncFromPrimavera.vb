' Builds commercial documents from a spreadsheet of order lines through the BaseXGCOApi layer,
' then writes extra header and line records after each document is created. Reading
' DocumentosParaImportar loads the file named by DataSource into mXlsToImport, groups its rows by
' Data, TipoDoc and NumDoc, and gives each group a numeric ID in mDocToImport. The per-document
' methods take that ID, find the group's spreadsheet rows again and turn them into an
' IsiDocComercial whose type, series and sector come from the equivalence pairs in mDocsEquival.
' ConnectionsOpen must run first, because it sets the GcHlpDb connection values, the logger and
' mApiXGCO, which DocumentoPreProcessar hands to the DocumentoComercial it creates.
' DocumentoImportar, DocumentoPosProcessar and DocumentoCancelarProcessamento then use that
' mDocCom, and the ID lookups rely on DocumentosParaImportar having been read beforehand.
Imports elveVo
Imports isiXGCOCore2017
Imports System.Data

Public Class DTDaltanorEncFromPrimavera
    Implements IDataProvider

#Region "Constantes"
    ''' <summary>
    ''' Message templates filled through String.Format; {0} and {1} are normally the value at fault
    ''' and the line number it came from.
    ''' </summary>
    Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Const errNoArtigo As String = "Artigo < {0} > indicado na linha {1}, não existe no documento origem."
    Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

#End Region

    ''' <summary>
    ''' Connection and login values are only stored by the property setters; the getters never
    ''' return them.
    ''' </summary>
    Private mBook As String
    Private mDataSource As String
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String
    ''' <summary>
    ''' Copied into the shared GcHlpDb fields by ConnectionsOpen, so every GcHlpDb query in this
    ''' class uses this server and database.
    ''' </summary>
    Private mBDServer As String
    Private mBDDataBase As String
    Private mBDUser As String
    Private mBDPassword As String
    ''' <summary>
    ''' Passed as they stand to BaseXGCOApi.Inicializar by ApiInicializar.
    ''' </summary>
    Private mXGCOPercWin As String
    Private mXGCOPercLog As String
    Private mXGCOEmpresa As String
    Private mXGCOLogin As String
    Private mXGCOPassword As String
    Private mXGCOLoginAlt As String
    Private mXGCOPasswordAlt As String
    ''' <summary>
    ''' Only mExtraParam06 to mExtraParam08 are read, as the destination type, series and sector in
    ''' CustFile_DocACriar.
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
    ''' Created once by ApiInicializar and kept across ConnectionsOpen calls; each
    ''' DocumentoComercial is built on it.
    ''' </summary>
    Private mApiXGCO As BaseXGCOApi
    ''' <summary>
    ''' One row per distinct Data/TipoDoc/NumDoc group, rebuilt on every read of
    ''' DocumentosParaImportar; the ID column is the key every per-document method receives.
    ''' </summary>
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Equivalence pairs parsed by the DocumentosEquivalencias setter; BuildHeader and
    ''' CustFile_Equivalencia search it with List.Find, so the first matching pair wins.
    ''' </summary>
    Private mDocsEquival As New List(Of IsiDocComKeyPar)
    ''' <summary>
    ''' Replaced by DocumentoPreProcessar for each document and then used by DocumentoImportar,
    ''' DocumentoCancelarProcessamento and the Release calls.
    ''' </summary>
    Private mDocCom As DocumentoComercial = Nothing
    Private mDocOriginal As Object
    Private mDocOriginalLines As DataTable
    Private mDocOriginalCpLiv As DataTable
    Private mAlterouLinhasOriginal As Boolean = False
    Private mSysLog As Logger = Nothing
    ''' <summary>
    ''' Every spreadsheet row as read from the file; the header, line and post-processing steps all
    ''' filter it again by the group's Data, TipoDoc and NumDoc.
    ''' </summary>
    Private mXlsToImport As DataTable

#Region "Propriedades"
    Public Property ExtraParam01() As String Implements IDataProvider.ExtraParam01
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam01 = value
        End Set
    End Property

    Public Property ExtraParam02() As String Implements IDataProvider.ExtraParam02
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam02 = value
        End Set
    End Property

    Public Property ExtraParam03() As String Implements IDataProvider.ExtraParam03
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam03 = value
        End Set
    End Property

    Public Property ExtraParam04() As String Implements IDataProvider.ExtraParam04
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam04 = value
        End Set
    End Property

    Public Property ExtraParam05() As String Implements IDataProvider.ExtraParam05
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam05 = value
        End Set
    End Property

    Public Property ExtraParam06() As String Implements IDataProvider.ExtraParam06
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam06 = value
        End Set
    End Property

    Public Property ExtraParam07() As String Implements IDataProvider.ExtraParam07
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam07 = value
        End Set
    End Property

    Public Property ExtraParam08() As String Implements IDataProvider.ExtraParam08
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam08 = value
        End Set
    End Property

    Public Property ExtraParam09() As String Implements IDataProvider.ExtraParam09
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam09 = value
        End Set
    End Property

    Public Property ExtraParam10() As String Implements IDataProvider.ExtraParam10
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam10 = value
        End Set
    End Property

    Public Property ExtraParam11() As String Implements IDataProvider.ExtraParam11
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam11 = value
        End Set
    End Property

    Public Property Book() As String Implements IDataProvider.Book
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBook = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the spreadsheet path that DocumentosParaImportar hands to XclDataReader.FileName.
    ''' </summary>
    Public Property DataSource() As String Implements IDataProvider.DataSource
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property

    Public ReadOnly Property DocumentosParaImportar() As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Dim iCounter As Integer = 1
            Dim drow As DataRow
            Dim dv As DataView
            ' Each read of this property rebuilds both the document list and the spreadsheet
            ' table and numbers IDs from 1 again, so an ID only refers to the most recent
            ' read. A failure while reading reaches the caller, not an empty or partial list.
            mDocToImport = BuildDocumentsList()
            Try
                ' ReadDataFile is given an empty string; the file comes only from FileName.
                Dim xls As New XclDataReader
                xls.FileName = mDataSource
                mXlsToImport = xls.ReadDataFile("")
                If mXlsToImport.Rows.Count > 0 Then
                    dv = New DataView(mXlsToImport)
                    ' Sorting first means the distinct table below, and so the IDs, follow the
                    ' order of date, type and number rather than file order.
                    dv.Sort = "Data, TipoDoc, NumDoc"
                    Dim dtTmp As DataTable

                    dtTmp = dv.ToTable()
                    dv = New DataView(dtTmp)
                    Dim sDistinctFields As String() = New String(2) {"Data", "TipoDoc", "NumDoc"}
                    ' ToTable with distinct set to True keeps one row per Data/TipoDoc/NumDoc
                    ' combination, so three file rows of type FT number 10 on one date plus one
                    ' row of FT number 11 on the same date give two documents, ID 1 and ID 2.
                    dtTmp = dv.ToTable(True, sDistinctFields)


                    ' When the file has no rows this loop is skipped and an empty list with only
                    ' its columns is returned.
                    For Each row As DataRow In dtTmp.Rows
                        drow = mDocToImport.NewRow
                        drow.Item("ID") = iCounter
                        drow.Item("DocOrTipo") = row("TipoDoc").ToString
                        drow.Item("DocOrNumero") = row("NumDoc").ToString
                        ' DocOrAno holds the whole Data value, not a year, and the later Select
                        ' filters compare it against the Data column as text.
                        drow.Item("DocOrAno") = row("Data").ToString
                        iCounter = iCounter + 1
                        mDocToImport.Rows.Add(drow)
                    Next
                End If
            Catch ex As Exception
                Throw
            End Try
            Return mDocToImport
        End Get
    End Property

    Public ReadOnly Property DocumentosTodos() As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property InitialCatalog() As String Implements IDataProvider.InitialCatalog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mInitialCatalog = value
        End Set
    End Property

    Public Property Password() As String Implements IDataProvider.Password
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property

    Public Property User() As String Implements IDataProvider.User
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mUser = value
        End Set
    End Property

    Public Property XGCOPercWin() As String Implements IDataProvider.XGCOPercWin
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog() As String Implements IDataProvider.XGCOPercLog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Public Property XGCOEmpresa() As String Implements IDataProvider.XGCOEmpresa
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Public Property XGCOLogin() As String Implements IDataProvider.XGCOLogin
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOLogin = value
        End Set
    End Property

    Public Property XGCOPassword() As String Implements IDataProvider.XGCOPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPassword = value
        End Set
    End Property

    Public Property XGCOLoginAlt() As String Implements IDataProvider.XGCOLoginAlt
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    Public Property XGCOPasswordAlt() As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property

    Public Property BDServer() As String Implements IDataProvider.BDServer
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDServer = value
        End Set
    End Property

    Public Property BDDataBase() As String Implements IDataProvider.BDDataBase
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDDataBase = value
        End Set
    End Property

    Public Property BDUser() As String Implements IDataProvider.BDUser
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDUser = value
        End Set
    End Property

    Public Property BDPassword() As String Implements IDataProvider.BDPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Each entry is "origin;destination", the origin made of four comma-separated parts (type,
    ''' series, sector, direction) and the destination of five (type, series, sector, finalise flag
    ''' and a fifth part that is not read).
    ''' </summary>
    Public Property DocumentosEquivalencias() As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String())
            Dim pv() As String
            Dim pvs() As String
            Dim i As Integer = 0
            Dim it As IsiDocComKeyPar = Nothing

            ' Clearing first makes each assignment replace the whole set; if an entry throws, the
            ' pairs parsed before it stay in the list.
            mDocsEquival.Clear()
            pv = value

            ' Reading begins at index 1, so element 0 of the array is never parsed, and blank
            ' entries are skipped without an error.
            For i = 1 To pv.Length - 1
                If pv(i) <> "" Then
                    'separador
                    pvs = pv(i).Split(";")
                    'verifica se expressão está bem definida
                    If pvs.Length <> 2 Then
                        Throw New Exception("Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    Dim ptDocOrig() As String
                    Dim ptDocDest() As String
                    ' Split on a single comma with no trimming of the count, so "FT,,,S" still
                    ' gives four parts, with empty series and sector.
                    ptDocOrig = pvs(0).Split(",")
                    ptDocDest = pvs(1).Split(",")


                    If ptDocOrig.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    If ptDocDest.Length <> 5 Then
                        Throw New Exception("Documento destino do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    it = New IsiDocComKeyPar
                    it.Origem.TipoDocumento = ptDocOrig(0).Trim
                    ' A blank series becomes 0, which is the series that CustFile_BuildHeader
                    ' always looks for; for "FT,,,S" the origin is type FT, series 0, sector ""
                    ' and direction S.
                    it.Origem.Serie = IIf(ptDocOrig(1).Trim = "", 0, ptDocOrig(1).Trim)
                    it.Origem.Sector = ptDocOrig(2).Trim
                    it.Origem.DirecaoMovimento = ptDocOrig(3).ToUpper.Trim

                    it.Destino.TipoDocumento = ptDocDest(0).Trim
                    it.Destino.Serie = IIf(ptDocDest(1).Trim = "", 0, ptDocDest(1).Trim)
                    it.Destino.Sector = ptDocDest(2).Trim
                    ' Only "S" in either case sets Finaliza; any other value leaves the new pair's
                    ' default.
                    If ptDocDest(3).Trim.ToUpper = "S" Then
                        it.Destino.Finaliza = True
                    End If

                    Me.mDocsEquival.Add(it)

                End If
            Next
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Succeeds only by finding the ID in the current mDocToImport; an unknown ID or an exception
    ''' becomes a UserError with the message and any inner message joined by a line break.
    ''' </summary>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim res As New Result
        Dim drow As DataRow

        Try
            drow = DocToImportFindById(id)
            If IsNothing(drow) Then
                res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If
        Catch ex As Exception
            res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Assembles one document for the caller: its lines first, then its header, and the steps after
    ''' a failure are skipped while res is no longer Clean.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As IsiDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim docimp As New IsiDocComercial
        Dim res As New Result
        Dim drow As DataRow = Nothing

        Try
            drow = DocToImportFindById(id)
            If IsNothing(drow) Then
                res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            ' Set even when the ID is unknown, so DocumentoPosProcessar and the caller can relate
            ' the result back to this ID.
            docimp.Header.ExternalId = id

            ' Lines are built before the header, so a header failure still returns a document
            ' whose Lines list is filled.
            If res.Tipo = Result.EnumResultType.Clean Then
                res = CustFile_GetLines(drow("DocOrAno").ToString, drow("DocOrTipo").ToString, drow("DocOrNumero").ToString, docimp.Lines)
            End If
            If res.Tipo = Result.EnumResultType.Clean Then
                res = CustFile_BuildHeader(drow("DocOrAno").ToString, drow("DocOrTipo").ToString, drow("DocOrNumero").ToString, docimp)
            End If
            If res.Tipo = Result.EnumResultType.Clean Then
                ' A group whose spreadsheet rows were all found but produced no lines is reported
                ' with the group's date, type and number joined by dashes.
                If docimp.Lines.Count = 0 Then
                    res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
                    res.Mensagem = String.Format(errNoValidLines, drow("DocOrAno") & "-" & drow("DocOrTipo") & "-" & drow("DocOrNumero"))
                End If
            End If
        Catch ex As Exception
            res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try

        ' The outcome travels back inside the document itself, since this function returns the
        ' document rather than a Result.
        docimp.Res.Tipo = res.Tipo
        docimp.Res.Mensagem = res.Mensagem
        docimp.Res.Erro = res.Erro

        Return docimp
    End Function

    ''' <summary>
    ''' Returns a new Result without checking the ID or changing any state.
    ''' </summary>
    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim res As New Result
        Return res
    End Function

    ''' <summary>
    ''' Needs ConnectionsOpen to have run, because the new DocumentoComercial is built on mApiXGCO.
    ''' </summary>
    Public Sub DocumentoPreProcessar(doc As IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar

        Try
            'Cria uma instância em memória do objeto de documentos. Mantém persistente até ser limpo...
            If Not IsNothing(doc) Then
                ' Each call replaces mDocCom, so the object used by DocumentoImportar and the
                ' cancel step belongs to the latest pre-processed document.
                mDocCom = New DocumentoComercial(mApiXGCO)
            End If
        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.UserError
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem = doc.Res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Needs DocumentoPreProcessar to have run for this document, since the insert goes through
    ''' mDocCom.
    ''' </summary>
    Public Sub DocumentoImportar(velvovoDoc As IsiDocComercial) Implements IDataProvider.DocumentoImportar
        Dim res As New Result

        Try

            ' Forces every line to be an article line that keeps the file's price and discount
            ' while taking VAT rate and unit from the defaults.
            For Each lin As IsiDocComLine In velvovoDoc.Lines
                lin.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                lin.UseDefaultDesconto = False
                lin.UseDefaultPrecoUnitario = False
                lin.UseDefaultTaxaIva = True
                lin.UseDefaultUnidade = True

            Next

            ' mDocOriginalLines is handed in with the document; the Result from the insert becomes
            ' the document's outcome below.
            res = mDocCom.InsertFromIsiDoc(velvovoDoc, mDocOriginalLines)

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.UserError
            res.Mensagem = "DTCaltavoEncMatPrima::DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        velvovoDoc.Res.Tipo = res.Tipo
        velvovoDoc.Res.Mensagem = res.Mensagem
    End Sub

    ''' <summary>
    ''' After the document exists, copies the counter-mark to a header extension record and each
    ''' matching spreadsheet row to a line extension record, keyed by the created document's type,
    ''' number, series and year.
    ''' </summary>
    Public Sub DocumentoPosProcessar(velvovoDoc As IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim res As New Result(Result.EnumResultType.Clean)
        Dim drow As DataRow = Nothing
        Dim drowData As DataRow = Nothing
        Dim arrDrow() As DataRow
        Dim contraMarca As String = String.Empty
        Try

            ' An unknown ID leaves res as UserError, which skips both write steps; velvovoDoc.Res
            ' is changed only when an exception is caught.
            drow = DocToImportFindById(velvovoDoc.Header.ExternalId)
            If IsNothing(drow) Then
                res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
                res.Mensagem = String.Format(errDocIdInvalido, velvovoDoc.Header.ExternalId)
            End If

            If res.Tipo = Result.EnumResultType.Clean Then
                ' The first row of the group supplies the header-level CONTRAMARCA value; a group
                ' with no rows writes no header record.
                arrDrow = mXlsToImport.Select("Data='" & drow.Item("DocOrAno").ToString & "' AND TipoDoc='" & drow.Item("DocOrTipo").ToString & "' AND NumDoc='" & drow.Item("DocOrNumero").ToString & "' ")
                If arrDrow.Length > 0 Then
                    drowData = arrDrow(0)

                    ' A DBNull counter-mark is written as an empty string.
                    contraMarca = IIf(IsDBNull(drowData.Item("CONTRAMARCA")), "", drowData.Item("CONTRAMARCA").ToString)

                    GcHlpDb.DaltanorDocGcCabExtInsert(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano, _
                                                  contraMarca)

                End If
            End If
            If res.Tipo = Result.EnumResultType.Clean Then
                For Each l As IsiDocComLine In velvovoDoc.Lines
                    ' Each line is matched back to its spreadsheet row through NumLinha, which
                    ' CustFile_GetLines copied into NumeroOriginal; a line with no matching row
                    ' gets no extension record.
                    arrDrow = mXlsToImport.Select("Data='" & drow.Item("DocOrAno").ToString & "' AND TipoDoc='" & drow.Item("DocOrTipo").ToString & "' AND NumDoc='" & drow.Item("DocOrNumero").ToString & "' AND NumLinha='" & l.NumeroOriginal.ToString & "' ")
                    If arrDrow.Length > 0 Then
                        drowData = arrDrow(0)
                        ' The whole spreadsheet row is passed, so GcHlpDb reads whatever columns
                        ' it needs from it.
                        GcHlpDb.DaltanorDocGcLinExtInsert(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano, _
                                                      l.NumeroOriginal, drowData)

                    End If

                Next
            End If


            ' Releases the stored original document only when one is held.
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

        Catch ex As Exception
            velvovoDoc.Res.Tipo = Result.EnumResultType.UserError
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                velvovoDoc.Res.Mensagem = velvovoDoc.Res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the created document only when it has a number and the header says it was created by
    ''' this run, then releases any stored original document.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(velvovoDoc As IsiDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim res As New Result
        Try
            ' Both conditions are evaluated because And does not short-circuit; they are plain
            ' property reads, so this has no side effect.
            If velvovoDoc.Header.NossoNoDocumento <> 0 And velvovoDoc.Header.CriouDocumento Then

                With velvovoDoc.Header
                    res = Me.mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)

                End With
            End If
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.UserError
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Must run before anything that uses GcHlpDb, the logger or the API.
    ''' </summary>
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword
        ' The GcHlpDb fields are shared, so they are set before DbSysBuildConnectionString builds
        ' the logger's connection string from them.
        GcHlpDb.mModulo = "M6"

        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString, "velvovoDaltanorImporter " & GcHlpDb.mModulo, "Sistema")

        ' The result of the API start-up is the result of the whole call; the logger is created
        ' even when that start-up fails.
        Return ApiInicializar()
    End Function

    ''' <summary>
    ''' Needs ConnectionsOpen to have created mApiXGCO.
    ''' </summary>
    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        Return ApiFinalizar()
    End Function

#Region "Subs e Funções de Suporte"
    ''' <summary>
    ''' Writes through the logger made by ConnectionsOpen, so it cannot be used before that call.
    ''' </summary>
    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

    ''' <summary>
    ''' Only ID, DocOrTipo, DocOrNumero and DocOrAno are filled by DocumentosParaImportar; the other
    ''' columns stay DBNull.
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim pvdoctoimport As New DataTable

        With pvdoctoimport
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
        Return pvdoctoimport
    End Function

    ''' <summary>
    ''' Reads a document key from fixed positions of the file name, after the last backslash:
    ''' characters 1 to 3 are the type, 4 to 5 the series, 6 to 11 the number and 12 to 15 the year.
    ''' </summary>
    Private Function CustFile_GetDocOriginal(sFilename As String) As IsiDocComKey
        Dim part() As String
        Dim sName As String
        Dim cKey As New IsiDocComKey

        Try
            ' With no backslash the whole string is taken as the name.
            part = sFilename.Split("\")
            sName = part(UBound(part))

            ' Character 0 is skipped; a name shorter than 16 characters, such as "xFAC01000042",
            ' makes Substring throw, and the message is stored in the key instead of being raised.
            cKey.TipoDocumento = sName.Substring(1, 3).ToUpper
            cKey.Serie = sName.Substring(4, 2)
            cKey.Numero = sName.Substring(6, 6)
            cKey.Ano = sName.Substring(12, 4)
            cKey.DirecaoMovimento = IIf(cKey.TipoDocumento = "EMP", "T", "T")
        Catch ex As Exception
            cKey.Tipo = Result.EnumResultType.UserError
            cKey.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                cKey.Mensagem = cKey.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return cKey
    End Function

    ''' <summary>
    ''' Fills the header from the first spreadsheet row of the group and from the equivalence pair
    ''' for its type, returning a UserError when the group or the pair is missing.
    ''' </summary>
    Private Function CustFile_BuildHeader(Data As String, TipoDoc As String, Numdoc As String, velvovoDoc As IsiDocComercial) As Result
        Dim res As New Result(Result.EnumResultType.Clean, String.Empty)
        Dim pvdirecaomov As String = String.Empty

        Dim drow As DataRow
        Dim pvdocequiv As IsiDocComKeyPar = Nothing

        Try

            Dim d As DateTime
            Dim arrDrow() As DataRow
            arrDrow = mXlsToImport.Select("Data='" & Data & "' AND TipoDoc='" & TipoDoc & "' AND NumDoc='" & Numdoc & "' ")
            If arrDrow.Length > 0 Then
                drow = arrDrow(0)

                With velvovoDoc.Header
                    'Gestão calcula e desconsidera o contador de numeração implicito...
                    .TipoMovimento = "S"
                    ' The direction is fixed to "S" just above, so the lookup below only ever
                    ' matches pairs whose origin direction is S.
                    .TipoTerceiro = IsiDocComHeader.EnumTipoTerceiro.Cliente
                    pvdirecaomov = velvovoDoc.Header.TipoMovimento.ToUpper
                    'pretender o cliente inserido aqui?
                    .Terceiro = drow("Entidade").ToString

                    ' Only pairs with series 0 and an empty sector can match, so for type FT the
                    ' configured origin has to be written as "FT,,,S".
                    pvdocequiv = Me.mDocsEquival.Find(Function(pp) pp.Origem.TipoDocumento = TipoDoc AndAlso _
                                                      pp.Origem.Serie = 0 AndAlso _
                                                      pp.Origem.Sector = "" AndAlso _
                                                      pp.Origem.DirecaoMovimento = pvdirecaomov _
                                                      )

                    ' With no pair the header keeps being filled, but res stays UserError and
                    ' DocumentoParaImportar reports it.
                    If IsNothing(pvdocequiv) Then
                        res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
                        res.Mensagem = String.Format(errNoEqvParaDoc, velvovoDoc.Header.ExternalId)
                    Else
                        .TipoDocumento = pvdocequiv.Destino.TipoDocumento
                        .Serie = pvdocequiv.Destino.Serie
                        .Sector = pvdocequiv.Destino.Sector
                        ' Finaliza is always False here, whatever flag the destination pair
                        ' carries.
                        .Finaliza = False
                    End If

                    ' The text in Data is converted to DateTime by an implicit conversion; text
                    ' that cannot be read as a date throws and is caught as a UserError.
                    d = Data
                    .Data = d.ToString("dd-MM-yyyy")
                    .Origem = BaseXGCOApi.NextOrigemDocumento.Manual
                    ' The spreadsheet's document number is used as the number of the new document,
                    ' and NumeracaoExterna marks it as supplied from outside.
                    .NossoNoDocumento = Numdoc
                    .NumeracaoExterna = True
                    ' Keeps the source reference as type and number joined by a dash, for example
                    ' "FT-10".
                    .VossoNoDocumento = TipoDoc & "-" & Numdoc
                    Dim cli As DataTable
                    ' Single quotes in the code are doubled so the value can sit inside the quoted
                    ' filter.
                    cli = GcHlpDb.ClientesGenericQuery("CODIGO='" & .Terceiro.Replace("'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
                    ' With no matching client, Vendedor and NumeroContribuinte keep whatever value
                    ' the header already had.
                    If cli.Rows.Count > 0 Then
                        Dim drc As DataRow
                        drc = cli.Rows(0)
                        .Vendedor = drc("VENDEDOR")
                        .NumeroContribuinte = drc("NCONTRIB")
                    End If

                    .TipoPreco = 6 'VendaParceiro?!
                    .Moeda = "EUR"
                    .IVAIncluido = 0
                    'Não é necessário porque já vão normalizados...
                    .DOCREFNUMBERCODE_ORIGINAL = ""
                    .DOCREFNUMBER_ORIGINAL = ""
                    .FEGLNEMPRESA = ""
                    .FEIDDEPTERCEIRO = ""
                    .FETPDOCOUTRO = ""
                    .DTPRESTACAO = ""

                End With
            Else
                res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
                res.Mensagem = "Não exite o documento Data = " & Data & " AND Tipo = " & TipoDoc & " Numero = " & Numdoc
            End If

        Catch ex As Exception
            res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Appends one line to Lns for each spreadsheet row of the group, so lines accumulate in the
    ''' list the caller passes in, and rows added before an exception stay there.
    ''' </summary>
    Public Function CustFile_GetLines(Data As String, TipoDoc As String, Numdoc As String, Lns As List(Of IsiDocComLine)) As Result
        Dim res As New Result(Result.EnumResultType.Clean, String.Empty)
        Dim lin As IsiDocComLine = Nothing
        Dim dquant As Double = 0
        Dim dprec As Double = 0
        Dim linhaDeContagem As Integer = 0

        Try
            Dim i As Integer = 0

            Dim arrDrow() As DataRow
            ' Rows come in the table's order, not sorted by NumLinha.
            arrDrow = mXlsToImport.Select("Data='" & Data & "' AND TipoDoc='" & TipoDoc & "' AND NumDoc='" & Numdoc & "' ")
            For Each drow As DataRow In arrDrow
                lin = New IsiDocComLine
                lin.Armazem = drow("Armazem").ToString
                lin.Artigo = drow("Artigo").ToString


                With lin
                    dquant = 0
                    ' A quantity or price that does not parse is left at 0 instead of failing the
                    ' line, so "abc" becomes a zero-quantity line.
                    Double.TryParse(drow("Quantidade").ToString, dquant)
                    .Quantidade = dquant
                    linhaDeContagem = 0
                    ' The same NumLinha value goes into NumeroDaLinha and NumeroOriginal;
                    ' DocumentoPosProcessar relies on NumeroOriginal to find the row again.
                    Integer.TryParse(drow("NumLinha").ToString, linhaDeContagem)
                    .NumeroDaLinha = linhaDeContagem
                    .NumeroOriginal = linhaDeContagem
                    dprec = 0
                    Double.TryParse(drow("PrecUnit").ToString, dprec)
                    .PrecoUnitario = dprec
                    .UseDefaultPrecoUnitario = False
                    .Desconto = ""
                    .DescontoValor = 0
                    .Descricao = ""
                    .Estado = EstadoLinha.Estado1
                    .UseDefaultDescricao = True
                    .Factor = 1
                    .LinhaOriginal = 0
                    .LinhaRelacionada = 0
                    .OrDoc = ""
                    .OrAno = 0
                    .OrNum = 0
                    .OrSerie = 0
                    .TaxaIva = 0
                    .UseDefaultTaxaIva = True
                    .TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                    .UseDefaultUnidade = True
                    .ValorDescontoLinha = 0
                    .Vendedor = ""
                    .NossoLote = ""
                    .VossoLote = ""
                    .DataValidadeLote = ""
                    .NumeroSerie = ""
                    .MotivoIsencao = ""
                    .LinhaDeContagem = i

                    .EcotaxaProcessada = True

                    Lns.Add(lin)
                End With
            Next
        Catch ex As Exception
            res.Tipo = Result.EnumResultType.UserError
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Runs every check on every line and gathers each failure into one message, so a single line
    ''' can add several messages and res ends as UserError if any check fails.
    ''' </summary>
    Private Function CustFile_ValidaLinhas(docimp As IsiDocComercial) As Result
        Dim res As New Result
        Dim locs As DataTable = Nothing
        Dim arrDrow() As DataRow

        Try
            ' All locations are loaded once and then searched in memory for each line.
            locs = GcHlpDb.CaltavoLocalizacoesGet("", "")

            For Each lin As IsiDocComLine In docimp.Lines
                'Verifica se os locais usados nas linhas existem

                arrDrow = locs.Select("LOCAL='" & lin.CaltaVoLocal & "' ")
                ' The first message is added with no leading line break, and each later one with a
                ' line break in front.
                If arrDrow.Count = 0 Then
                    res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
                    res.Mensagem = res.Mensagem & _
                        IIf(res.Mensagem.Length = 0, _
                        String.Format(errLocalNaoExiste, lin.CaltaVoLocal, lin.LinhaDeContagem), _
                        vbCrLf & String.Format(errLocalNaoExiste, lin.CaltaVoLocal, lin.LinhaDeContagem))
                End If
                ' The destination location is checked only when the line has one.
                If Not IsNothing(lin.CaltaVoLocalDest) Then
                    arrDrow = locs.Select("LOCAL='" & lin.CaltaVoLocalDest & "' ")
                    If arrDrow.Count = 0 Then
                        res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
                        res.Mensagem = res.Mensagem & _
                            IIf(res.Mensagem.Length = 0, _
                            String.Format(errLocalDestinoNaoExiste, lin.CaltaVoLocalDest, lin.LinhaDeContagem), _
                            vbCrLf & String.Format(errLocalDestinoNaoExiste, lin.CaltaVoLocalDest, lin.LinhaDeContagem))
                    End If
                End If

                'Apenas artigos sem composição são válidos para contagem
                If GcHlpDb.ArtigoTemComposicao(lin.Artigo) Then
                    ' Any article that GcHlpDb reports as having a composition is refused.
                    res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
                    res.Mensagem = res.Mensagem & _
                        IIf(res.Mensagem.Length = 0, _
                        String.Format(errNaoComposto, lin.Artigo, lin.LinhaDeContagem), _
                        vbCrLf & String.Format(errNaoComposto, lin.Artigo, lin.LinhaDeContagem))
                End If

                'VErifiica se o artigo existe no documento origem
                arrDrow = mDocOriginalLines.Select("ARTIGO='" & lin.Artigo & "'")
                ' Looks the article up in mDocOriginalLines, so that table must be loaded before
                ' this check runs.
                If arrDrow.Count = 0 Then
                    res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
                    res.Mensagem = res.Mensagem & _
                        IIf(res.Mensagem.Length = 0, _
                        String.Format(errNoArtigo, lin.Artigo, lin.LinhaDeContagem), _
                        vbCrLf & String.Format(errNoArtigo, lin.Artigo, lin.LinhaDeContagem))
                Else
                    ' The warehouse and price of the first matching original line overwrite the
                    ' line's own values, and the stock check below uses that warehouse.
                    lin.Armazem = arrDrow(0)("ARMAZEM")
                    lin.PrecoUnitario = arrDrow(0)("PRUNIT")

                    'Verifica existencia suficiente
                    If Not GcHlpDb.ArtigoTemExistenciaSuficiente(lin.Artigo, lin.Quantidade, lin.Armazem) Then
                        res.Tipo = isiXGCOCore2017.Result.EnumResultType.UserError
                        res.Mensagem = res.Mensagem & _
                            IIf(res.Mensagem.Length = 0, _
                            String.Format(errNoStock, lin.Artigo, lin.LinhaDeContagem, lin.Armazem), _
                            vbCrLf & String.Format(errNoStock, lin.Artigo, lin.LinhaDeContagem, lin.Armazem))
                    End If

                End If

            Next

        Catch ex As Exception
            ' An exception replaces any messages gathered so far with its own message.
            res.Tipo = Result.EnumResultType.UserError
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Finds the pair for the first original document: first an exact match on type, series, sector
    ''' and direction, then the same with series 0; it returns Nothing when neither matches or there
    ''' is no original document.
    ''' </summary>
    Private Function CustFile_Equivalencia(velvovoDoc As IsiDocComercial) As IsiDocComKeyPar
        Dim pvdocequiv As IsiDocComKeyPar = Nothing
        Dim ptdirmov As String = String.Empty
        Dim t As String = String.Empty
        Dim ptsector As String = String.Empty
        Dim ptserie As Integer = 0

        ' Type, sector and direction are upper-cased before comparing, so the configured origin
        ' values need to be upper case to match.
        If velvovoDoc.DocsOriginais.Count > 0 Then
            t = velvovoDoc.DocsOriginais.Item(0).TipoDocumento.ToUpper
            ptserie = velvovoDoc.DocsOriginais.Item(0).Serie
            ptsector = velvovoDoc.DocsOriginais.Item(0).Sector.ToUpper
            ptdirmov = velvovoDoc.DocsOriginais.Item(0).DirecaoMovimento.ToUpper


            pvdocequiv = Me.mDocsEquival.Find(Function(pp) pp.Origem.TipoDocumento = t AndAlso _
                                     pp.Origem.Serie = ptserie AndAlso _
                                     pp.Origem.Sector = ptsector AndAlso _
                                     pp.Origem.DirecaoMovimento = ptdirmov _
                                     )
            If IsNothing(pvdocequiv) Then
                'Tenta encontrar pela série zero
                pvdocequiv = Me.mDocsEquival.Find(Function(pp) pp.Origem.TipoDocumento = t AndAlso _
                                         pp.Origem.Serie = 0 AndAlso _
                                         pp.Origem.Sector = ptsector AndAlso _
                                         pp.Origem.DirecaoMovimento = ptdirmov _
                                         )

            End If

        End If
        Return pvdocequiv
    End Function

    ''' <summary>
    ''' Builds the destination key only from mExtraParam06 to mExtraParam08, without finalising or
    ''' printing.
    ''' </summary>
    Private Function CustFile_DocACriar(param As String) As IsiDocComKeyPar
        Dim pvdocequiv As New IsiDocComKeyPar

        pvdocequiv.Destino.TipoDocumento = Me.mExtraParam06
        pvdocequiv.Destino.Serie = Me.mExtraParam07
        pvdocequiv.Destino.Sector = Me.mExtraParam08
        pvdocequiv.Destino.Finaliza = False
        pvdocequiv.Destino.Imprime = False


        Return pvdocequiv
    End Function

    ''' <summary>
    ''' Returns the first row whose ID equals id, or Nothing; mDocToImport must already exist, which
    ''' means DocumentosParaImportar has been read.
    ''' </summary>
    Private Function DocToImportFindById(id As String) As DataRow
        Dim drow As DataRow = Nothing
        ' The filter names the column "Id" while the column is "ID"; DataTable expressions resolve
        ' column names without regard to case.
        Dim sWhr As String = "Id ='" & id & "'"
        Dim tmp() As DataRow = mDocToImport.Select(sWhr)
        ' The loop runs at most once and stops at the first row; with no match GetUpperBound is -1
        ' and drow stays Nothing.
        For z As Integer = 0 To tmp.GetUpperBound(0)
            drow = tmp(z)
            Exit For
        Next
        Return drow
    End Function

    Private Function ApiInicializar() As Result
        ' The API object and its version are set only on the first call, so a later
        ' ConnectionsOpen reuses the same object.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
            mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.Vs2008
        End If

        ' Inicializar runs on every call with the values the property setters stored.
        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function

    ''' <summary>
    ''' Stops the API and returns a fresh Result, whatever Terminar does.
    ''' </summary>
    Private Function ApiFinalizar() As Result
        Dim res As New Result
        mApiXGCO.Terminar()
        Return res
    End Function

#End Region

End Class
