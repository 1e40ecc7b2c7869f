' Holds the state and startup logic of a business entity built on CLE__BASE, plus the per-column
' edit hooks for its data tables. Init binds the entity to its CLDCSGCHI data layer, and every
' later method depends on that object. InitExt loads TABPEVE values, checks TABPEAC, fills dttPeca
' and reads option flags. InitVeBoll, InitOrGsor and InitOrGsof each create a child entity,
' forward its events through this one and open an empty document on it. BeforeColUpdate validates
' each edited cell and marks unchanged values in strPrevCelValue; AfterColUpdate consumes those
' marks, and for real changes it flags the edit, notifies the front end and calls any per-column
' handler found by reflection.
Imports System.Data
Imports System.Reflection

Partial Public Class CLECSGCHI
    Inherits CLE__BASE

    ' DICHIARAZIONE VARIABILI
    Public oCldGchi As CLDCSGCHI

    ' Variabili modificate dall'utente
    Public bAttivitHasChanges As Boolean

    Public bModTCO As Boolean = False
    Public bModCI As Boolean = False
    Public bTTTecno As Boolean = False

    ''' <summary>
    ''' Read from the DeterminaBolliSuOperazEsenti option in InitExt.
    ''' </summary>
    Public bDeterminaBolliSuOperazEsenti As Boolean = False

    Public bScaduto As Boolean = False
    ' Variabile che indica di partire da matricola invece che da articolo (in conversione datidol)
    Public bPartiDaMatricola As Boolean = False
    Public nCodpagapredefinito As Integer = 0

    Public nCausale As Integer = 0
    Public nCodmaga As Integer = 0
    Public lCodorgaoperat As Integer = 0

    Public nFocusInNuovaChiamata As Integer = 0 ' Focus nuova chiamata (0=Codcli 1=Coddest)

    Public strEditMode As String = "N"
    Public strPwd As String = "PASSWORD_PLACEHOLDER"

    Public strDescausale As String = ""
    Public strDescodmaga As String = ""

    Public nSLADefault As Integer = 0
    Public lContoScarico As Integer = 0

    Public nTipoBFFatturRicambiABC As Integer = 0

    Public nTipoBFArrivoMat As Integer = 0
    Public nTipoBFResoMat As Integer = 0

    ''' <summary>
    ''' Splitting on ";" gives the two-element array {"P", "Q"}.
    ''' </summary>
    Public strElencoTipoAddeOff() As String = "P;Q".Split(";")
    Public strCodartFatturazioneRicambiInterventi As String = "D"

    Public bConsideraCoddestPerNumcontr As Boolean = True
    Public bConsideraCoddestPerPrepag As Boolean = True

    Public bContrFidoInsolChiam As Boolean = False

    Public nTipoAttivitaRicambi As Integer = 0
    Public strOggettoTipoAttivitaRicambi As String = ""

    Public lConclpriv As Integer = 0

    ''' <summary>
    ''' The Peve fields from here through nCaustraPeve are copied from the first TABPEVE row by
    ''' InitExt, and they keep these defaults until that call succeeds.
    ''' </summary>
    Public nTipoBfPeve As Integer = 0
    Public strScorpoPeve As String = ""
    Public nContropPeve As Integer = 0
    Public nMagazPeve As Integer = 0
    Public nCaustraPeve As Integer = 0
    Public lNumcontrPrev As Integer = 0
    Public strPriorPrev As String = ""
    Public strDatchiaPrev As String = ""
    Public dOrachiaPrev As Decimal = 0

    Public strDataTmp As String = ""
    Public strPrevMatric As String = ""

    Public nStato As Integer
    Public lCodchia As Integer

    Public nCountTTNNCHIMAT As Integer

    ''' <summary>
    ''' Each child entity stays Nothing until its InitVeBoll, InitOrGsor or InitOrGsof call has
    ''' created it.
    ''' </summary>
    Public oCleBoll As CLEVEBOLL = Nothing
    Public oCleGsor As CLEORGSOR = Nothing
    Public oCleGsof As CLECRGSOF = Nothing

    Public bDagestParam As Boolean
    Public nDagestCodlead As Integer
    Public nDagestCodchia As Integer
    Public nDagestCodattp As Integer
    Public nDagestCodattc As Integer

    Public bGiaChiestoIDPrepag As Boolean
    Public bIgnoraRecentResp As Boolean

    Public bInPropostaContratto As Boolean = False

    ''' <summary>
    ''' Starts empty and is filled by the GetTabpeca call in InitExt.
    ''' </summary>
    Public dttPeca As New DataTable()

    Public lVdleCodlead As Integer
    Public strDchiCodartOut As String
    Public strDchiMatricOut As String
    Public dsVdmgShared As DataSet
    Public strVdmgCodart As String
    Public strVdmgMatric As String
    Public nNuofTipo As Integer
    Public nNuofAnno As Integer
    Public strNuofSerie As String
    Public bNuofAnnullato As Boolean
    Public strNuofData As String
    Public strNuosTipork As String
    Public nNuosAnno As Integer
    Public strNuosSerie As String
    Public bNuosAnnullato As Boolean
    Public strNuosData As String
    Public nDaapCodtaco As Integer
    Public strDaapOggetto As String
    Public bDaapAnnullato As Boolean
    Public bDacoAnnullato As Boolean
    Public lDacoNumcontr As Integer
    Public dInizioMattino As Decimal
    Public dFineMattino As Decimal
    Public dInizioPomeriggio As Decimal
    Public dFinePomeriggio As Decimal
    Public lIITtcaop As Integer
    Public lHleaCodorga As Integer
    Public lIITthlea As Integer
    Public strHleaData As String

    Public bChiusuraChiamata As Boolean = False
    Public nCodiceChiamata As Integer = 0
    Public nCodiceAttivita As Integer = 0
    Public strAsstStatus As String = ""

    Public bCostoManDaTabcope As Boolean = False
    Public bPrezzoManDaTabcope As Boolean = False

    ' Evita il conflitto con la variabile di BECSGCHI_SUBTABELLE
    Public bInSalvataggioAttività As Boolean = False

    ' Variabile che speciifca se l'offerta utilizza ancora la vecchia versione della routine bducri.
    Public bUsaVecchiaSettaPrezzo As Boolean = False

    ''' <summary>
    ''' Set, like bUsaVecchiaSettaPrezzo, by VerificaUsoSettaCondCommerciali when a derived type
    ''' declares its own settasconti method.
    ''' </summary>
    Public bUsaVecchiaSettaSconti As Boolean = False

    Public bAsatAnnullato As Boolean = False
    Public lAsatOpinc As Integer = 0
    Public nAsatAnno As Integer = 0
    Public strAsatDatini As String = ""
    Public dttAsatDate As DataTable

    ''' <summary>
    ''' Serve a capire se vin corso l'aggiornamento delle quantità utilizzati dei movimenti ricambi
    ''' </summary>
    Public bInAggiornamentoRicambi As Boolean = False

    ''' <summary>
    ''' Set by InitExt: True when the RilevaManodoperaInTimesheet option has a numeric value other
    ''' than zero.
    ''' </summary>
    Public bRilevaManodoperaInTimesheet As Boolean = False

    ' Variabili per la gestione dei moduli installati in dotNet.
    Private Moduli_P As Integer = 4096 '80000004h BASE Solo in ambiente di sviluppo. Queste costanti vengono poi token-replaced da:
    ' 1. NTSDocumentVB -->Per andare in .NET
    ' 2. NtsNetNoDoc
    ' 3. Job_Install.Install_NET -> Per mettere insieme i vari oggetti in fase di installazione.

    Public ReadOnly Property Moduli() As Integer
        Get
            ' Without token replacement the value is the 4096 assigned to Moduli_P, and the other
            ' five Moduli properties return their backing fields, which default to 0.
            Return Moduli_P
        End Get
    End Property
    Public Overloads ReadOnly Property ModuliExt() As Integer
        Get
            Return ModuliExt_P
        End Get
    End Property
    Public ReadOnly Property ModuliSup() As Integer
        Get
            Return ModuliSup_P
        End Get
    End Property
    Public ReadOnly Property ModuliSupExt() As Integer
        Get
            Return ModuliSupExt_P
        End Get
    End Property
    Public ReadOnly Property ModuliPtn() As Integer
        Get
            Return ModuliPtn_P
        End Get
    End Property
    Public ReadOnly Property ModuliPtnExt() As Integer
        Get
            Return ModuliPtnExt_P
        End Get
    End Property

    Private ModuliExt_P As Integer = 0
    Private ModuliSup_P As Integer = 0
    Private ModuliSupExt_P As Integer = 0
    Private ModuliPtn_P As Integer = 0
    Private ModuliPtnExt_P As Integer = 0


    ''' <summary>
    ''' Always returns True, so callers cannot detect a failure through the result, only through
    ''' exceptions from the base or data-layer Init.
    ''' </summary>
    Public Overrides Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As [Object], ByVal strTabella As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        ' INIT CLASSE
        ' bRemoting= True se sono in esecuzione in WinShell.exe e sto da Client
        ' bRemoting= False se sono in esecuzione in WinShell.exe e sto da Server

        ' DEFINZIONE DELLA VERSIONE MINIMA RICHIESTA AL DB x eseguire questo modulo:
        SetDbVersionNeeded(21, 9)

        ' Renaming the default data-layer name before MyBase.Init makes the base build the
        ' BDCSGCHI layer, which the cast on the next lines needs.
        If strNomeDal = "BD__BASE" Then strNomeDal = "BDCSGCHI"
        MyBase.Init(App, oScriptEngine, oCleLbmenu, strTabella, bRemoting, strRemoteServer, strRemotePort)
        ' CType throws InvalidCastException if the base created a data layer of another type, so
        ' the name set above and this cast must agree.
        oCldGchi = CType(ocldBase, CLDCSGCHI)

        ' The data layer is initialized with oApp only after MyBase.Init has returned, because
        ' oApp is available only from that point.
        oCldGchi.Init(oApp)
        Return True
    End Function

    ''' <summary>
    ''' Looks at the runtime type through reflection. It sets bUsaVecchiaSettaPrezzo and
    ''' bUsaVecchiaSettaSconti when a derived class overrides those routines itself, so callers can
    ''' switch to the older pricing and discount path.
    ''' </summary>
    Public Overridable Sub VerificaUsoSettaCondCommerciali()
        Try
            ' Only types outside the "SytaVan.CLE" name prefix are inspected, meaning classes that
            ' derive from this entity.
            If Not Me.GetType().ToString().StartsWith("SytaVan.CLE") Then
                Dim oMethods() As MethodInfo
                ' DeclaredOnly limits the search to methods declared on the most-derived type, so
                ' an inherited settaprezzo does not set the flag. Adding the flags works here
                ' because each one is a distinct bit.
                oMethods = Me.GetType().GetMethods(BindingFlags.DeclaredOnly + BindingFlags.Instance + BindingFlags.Public)

                Dim nCounter As Integer
                For nCounter = 0 To oMethods.Length - 1
                    Dim oMethod As MethodInfo = oMethods(nCounter)
                    ' Names are lowered before comparing, so SettaPrezzo, settaPrezzo and
                    ' SETTAPREZZO all match.
                    Dim strName As String = oMethod.Name.ToLower()

                    If strName = "settaprezzo" Then
                        bUsaVecchiaSettaPrezzo = True
                    ElseIf strName = "settasconti" Then
                        bUsaVecchiaSettaSconti = True
                    End If
                Next nCounter
            End If
        Catch ex As Exception
            ' The error is logged through GestError and not rethrown, so both flags keep whatever
            ' value they had before the failure.
            Dim strRetError As String = GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        End Try
    End Sub

    ''' <summary>
    ''' Must run after Init because it reads through oCldGchi. It returns False, with a message
    ''' raised as a remote event, when either the TABPEVE or the TABPEAC table is missing. It also
    ''' returns False when GetTabpeca fails, or when an exception is handled without being rethrown,
    ''' because the function then ends without a Return.
    ''' </summary>
    Public Overridable Function InitExt() As Boolean
        Dim dttTabpeve As New DataTable
        Try

            ' Needs a successful lookup, a non-null table and at least one row; only row 0 is
            ' read, and any further rows are ignored.
            If oCldGchi.ValCodiceDb("1", strDittaCorrente, "TABPEVE", "N", "", dttTabpeve, "", "", "") AndAlso dttTabpeve IsNot Nothing AndAlso dttTabpeve.Rows.Count > 0 Then
                strScorpoPeve = NTSCStr(dttTabpeve.Rows(0)("tb_vscorpo"))
                nTipoBfPeve = NTSCInt(dttTabpeve.Rows(0)("tb_vtipobf"))
                nContropPeve = NTSCInt(dttTabpeve.Rows(0)("tb_vcontro"))
                nMagazPeve = NTSCInt(dttTabpeve.Rows(0)("tb_vmagazz"))
                nCaustraPeve = NTSCInt(dttTabpeve.Rows(0)("tb_vcautra"))
            Else
                ' Returning here leaves every Peve field and every option flag below at its
                ' default value.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222101093750, "Tabella 'Personalizzazione Vendite' non compilata. Impostarla prima di proseguire")))
                Return False
            End If


            ' carico i dati della personalizzazione acquisti
            Dim dttTabpeac As DataTable = Nothing
            ' The TABPEAC rows are not read here; the lookup result alone decides whether
            ' initialization continues.
            If Not oCldGchi.ValCodiceDb("1", strDittaCorrente, "TABPEAC", "N", "", dttTabpeac, "", "", "") Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222101250000, "Tabella 'Personalizzazione Acquisti' non compilata. Impostarla prima di proseguire")))
                Return False
            End If


            ' carico i dati della personalizzazione
            If Not oCldGchi.GetTabpeca(strDittaCorrente, dttPeca) Then Return False

            ' carico dati OPZIONI
            nCodpagapredefinito = NTSCInt(oCldGchi.GetSettingBus("BSCSGCHI", "OPZIONI", ".", "CodPagaPredefinitoOfferte", "0", " ", "0"))


            ' 220307 aggiungo controllo sul bollo per operaz. esenti - poi lo definirà cleboll.vb
            bDeterminaBolliSuOperazEsenti = oCldGchi.GetSettingBus("OPZIONI", ".", ".", "DeterminaBolliSuOperazEsenti", "0", " ", "0")


            ' 290309 recupero opzione layout tabcope.tabcamanoope
            ' se =1 costo al costo medio
            ' se =2 costo pari al prezzo
            bCostoManDaTabcope = oCldGchi.GetSettingBus("BSCSGCHI", "OPZIONI", ".", "CostoManDaTabcope", "0", " ", "0")


            ' 010409 aggiungo opzione layout tabcope.tabpramanoope - Prezzo fatturato manodopera in tabcope
            ' se =1 lo prendo nella tabella tabcams.cmopmanodo
            ' se =2 lo prendo nella tabella tabprli.pcoperaz
            bPrezzoManDaTabcope = oCldGchi.GetSettingBus("BSCSGCHI", "OPZIONI", ".", "PrezzoManDaTabcope", "0", " ", "0")

            ' 170812: recupero opzione layout Rileva manodopera in Timesheet
            bRilevaManodoperaInTimesheet = Val(ocldBase.GetSettingBus("BSCSGCHI", "OPZIONI", ".", "RilevaManodoperaInTimesheet", "0", " ", "0")) <> 0

            ' Reached only after every table and option has loaded. The option flags themselves
            ' never cause a False result.
            Return True
        Catch ex As Exception
            ' If GestErrorCallThrow is true, the exception is rethrown wrapped in an NTSException;
            ' otherwise the message goes out as a remote event and the function returns the
            ' default False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' Crea un nuovo oggetto  <see cref="NTSCondCommerciali"/>
    ''' </summary>
    Public Overridable Function IstanziaNTSCondCommerciali() As NTSCondCommerciali
        ' Loads NTSCondCommerciali dynamically through NTSIstanziaDLL and casts it to its type. A
        ' load failure becomes an NTSException carrying the collected error text.
        Try
            Dim strAllMessErro As String = ""
            Dim oggNTSCondCommerciali As [Object] = Nothing
            If Not NTSIstanziaDLL(oApp.ServerDir, oApp.NetDir, "BECSGHI", "BN__STD.NTSCondCommerciali", oggNTSCondCommerciali, strAllMessErro, False, "", "") Then
                Throw New NTSException(oApp.Tr(Me, 127791222114531250, "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & strAllMessErro & "|"))
            End If
            Return CType(oggNTSCondCommerciali, NTSCondCommerciali)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
        ' Reached only when an error was handled without being rethrown, so callers must check for
        ' Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates the CLEVEBOLL child entity, initializes it and opens an empty "B" document on it. It
    ''' returns False when the child's Init or InitExt fails.
    ''' </summary>
    Public Overridable Function InitVeBoll() As Boolean
        Dim dsVeBoll As New DataSet

        Try
            Dim strAllMessErro As String = ""
            Dim oggBeVeBoll As Object = Nothing
            If Not NTSIstanziaDLL(oApp.ServerDir, oApp.NetDir, "BECSGCHI", "BEVEBOLL", oggBeVeBoll, strAllMessErro, False, "", "") Then
                Throw New NTSException(oApp.Tr(Me, 128607611686875000, "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & strAllMessErro & "|"))
            End If

            oCleBoll = DirectCast(oggBeVeBoll, CLEVEBOLL)
            ' The handler is attached before the child's Init runs, so messages raised during its
            ' setup already reach this entity's listeners.
            AddHandler oCleBoll.RemoteEvent, AddressOf GestisciEventiEntityBoll

            ' The child gets this entity's oApp, oScript and oCleComm, so it shares the same
            ' application context.
            If Not oCleBoll.Init(oApp, oScript, oCleComm, "", False, "", "") Then Return False
            If Not oCleBoll.InitExt() Then Return False

            ' The dataset is local, so the opened document is not kept here; ApriDoc and ResetVar
            ' only put the child into a ready state.
            oCleBoll.ApriDoc(strDittaCorrente, True, "B", 0, " ", 0, dsVeBoll)
            oCleBoll.ResetVar()

            ' These flags are set after ResetVar, so its reset cannot clear them.
            oCleBoll.bModuloCRM = False    ' 070305 Attiva/disattiva i controlli CRM dell'entity corrente
            oCleBoll.bIsCRMUser = False
            oCleBoll.strProgChiamante = "BNCSGCHI"

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Follows the same sequence as InitVeBoll for the CLEORGSOR child, opening an empty "R" order
    ''' on it.
    ''' </summary>
    Public Overridable Function InitOrGsor() As Boolean
        Dim dsGsor_InitDoc As New DataSet

        Try
            Dim strAllMessErro As String = ""
            Dim oggBeOrGsor As Object = Nothing
            If Not NTSIstanziaDLL(oApp.ServerDir, oApp.NetDir, "BECSGCHI", "BEORGSOR", oggBeOrGsor, strAllMessErro, False, "", "") Then
                Throw New NTSException(oApp.Tr(Me, 129663679355048829, "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & strAllMessErro & "|"))
            End If

            oCleGsor = DirectCast(oggBeOrGsor, CLEORGSOR)
            AddHandler oCleGsor.RemoteEvent, AddressOf GestisciEventiEntityGsor

            If Not oCleGsor.Init(oApp, oScript, oCleComm, "", False, "", "") Then Return False
            If Not oCleGsor.InitExt() Then Return False

            ' Inizializzo ora un documento "vuoto" che poi richiamero' e clonero' per ogni offerta aperta
            oCleGsor.ApriOrdine(strDittaCorrente, True, "R", 0, " ", 0, dsGsor_InitDoc)
            oCleGsor.ResetVar()

            oCleGsor.bModuloCRM = False    ' 070305 Attiva/disattiva i controlli CRM dell'entity corrente
            oCleGsor.bIsCRMUser = False
            oCleGsor.strProgChiamante = "BNCSGCHI"

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Follows the same sequence for the CLECRGSOF child, opening an empty "!" offer on it. Unlike
    ''' the other two methods, it leaves strProgChiamante unset.
    ''' </summary>
    Public Overridable Function InitOrGsof() As Boolean
        Dim dsGsof_InitDoc As New DataSet

        Try
            Dim strAllMessErro As String = ""
            Dim oggBeOrGsof As Object = Nothing
            If Not NTSIstanziaDLL(oApp.ServerDir, oApp.NetDir, "BECSGCHI", "BECRGSOF", oggBeOrGsof, strAllMessErro, False, "", "") Then
                Throw New NTSException(oApp.Tr(Me, 129664317320380859, "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & strAllMessErro & "|"))
            End If

            oCleGsof = DirectCast(oggBeOrGsof, CLECRGSOF)
            AddHandler oCleGsof.RemoteEvent, AddressOf GestisciEventiEntityGsof

            If Not oCleGsof.Init(oApp, oScript, oCleComm, "", False, "", "") Then Return False
            If Not oCleGsof.InitExt() Then Return False

            ' Inizializzo ora un documento "vuoto" che poi richiamero' e clonero' per ogni offerta aperta
            oCleGsof.ApriOfferta(strDittaCorrente, True, "!", 0, " ", 0, 0, dsGsof_InitDoc)
            oCleGsof.ResetVar()

            oCleGsof.bModuloCRM = False    ' 070305 Attiva/disattiva i controlli CRM dell'entity corrente
            oCleGsof.bIsCRMUser = False
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Re-raises the child's event from this entity with the same argument object, so the child's
    ''' messages reach the front end bound to this entity.
    ''' </summary>
    Public Overridable Sub GestisciEventiEntityBoll(ByVal sender As Object, ByRef e As NTSEventArgs)
        Try
            ThrowRemoteEvent(e)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Public Overridable Sub GestisciEventiEntityGsor(ByVal sender As Object, ByRef e As NTSEventArgs)
        Try
            ThrowRemoteEvent(e)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Public Overridable Sub GestisciEventiEntityGsof(ByVal sender As Object, ByRef e As NTSEventArgs)
        Try
            ThrowRemoteEvent(e)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Runs after a column value is stored. A column marked as unchanged by BeforeColUpdate is
    ''' skipped here: no change flag, no GRIAGG event and no per-column handler.
    ''' </summary>
    Public Overrides Sub AfterColUpdate(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try

            ' Example: an unchanged edit of ar_codart leaves "AR_CODART;" in strPrevCelValue. Here
            ' that text is found, and its 9 letters plus the ";" (10 characters) are removed, so
            ' the mark is used exactly once.
            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";") > -1 Then
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            End If

            ' Set only after the unchanged-value check, so re-entering a cell's current value does
            ' not mark the entity as modified.
            bHasChanges = True

            ' The payload joins the table and column names with "§" so the receiver can split them
            ' back apart.
            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName + "§" + e.Column.ColumnName))
            e.Row.EndEdit()
            e.Row.EndEdit()

            ' The handler name is built from the lowercased column name, and GetMethod with only a
            ' name finds public methods only. A column handler must therefore be public and named,
            ' for example, AfterColUpdate_ar_codart.
            Dim strSubRname As String = "AfterColUpdate_" & e.Column.ColumnName.ToLower
            Dim oMetInfo As MethodInfo = Me.GetType.GetMethod(strSubRname)
            ' Exceptions thrown inside the invoked handler reach the Catch below wrapped by
            ' reflection.
            If oMetInfo IsNot Nothing Then oMetInfo.Invoke(Me, New Object() {sender, e})

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    '300906 NON SERVE + LO RIDEFINISCO QUI IN QUANDO CLEMGDOCU E' OK
    Public Overrides Sub BeforeColUpdate(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Runs before a column value is stored. It records values that are no change, checks the
        ' cell, then calls any public BeforeColUpdate_ handler named after the lowercased column.
        Try
            Dim strMessErro As String = ""

            ' An empty op_matric1 always goes on to the checks and the handler, even when the cell
            ' is already empty, because this branch skips the equality test.
            If e.Column.ColumnName.ToLower = "op_matric1" And e.ProposedValue.ToString = "" Then
            ElseIf ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
                ' Marks the column so that the matching AfterColUpdate call consumes the mark and
                ' does nothing else.
                strPrevCelValue &= e.Column.ColumnName.ToUpper & ";"
                Exit Sub
            End If

            ' A failed check raises an NTSException with the check's message, which the Catch
            ' below either rethrows or sends out as a remote event.
            If Not CheckCellaShort(e, strMessErro) Then Throw New NTSException(strMessErro)

            ' The handler receives the same event arguments, so it can change e.ProposedValue
            ' before the value is stored.
            Dim strSubRname As String = "BeforeColUpdate_" & e.Column.ColumnName.ToLower
            Dim oMetInfo As MethodInfo = Me.GetType.GetMethod(strSubRname)
            If oMetInfo IsNot Nothing Then oMetInfo.Invoke(Me, New Object() {sender, e})
            ' A value that the handler put back is no change: AfterColUpdate skips it.
            If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then strPrevCelValue &= e.Column.ColumnName.ToUpper & ";"


        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub


End Class
