' Keeps one activity and its detail lines in dsShared and writes them back into the stored tables.
' ATTIVIT holds one working row and ATTIVITD its detail lines. ATTPREVC/ATTPREVCD,
' ATTCONSC/ATTCONSCD and NNRICAMBI hold the stored rows, keyed by ap_codattp or ac_codattc.
' AttivitdApriGriglia fills ATTIVITD from the stored tables, AttivitdSalva or AttivitdRipristina
' commits or reverts grid edits, and AttivitSalva rebuilds the stored rows from the working ones
' or removes them once AttivitTestPreCancella passes. Apart from AttivitdRipristina, which ignores
' failures, errors are rethrown as NTSException when GestErrorCallThrow says so, otherwise raised
' as a remote event with False returned.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Net.Mail
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Math


Partial Public Class CLECSGCHI
    Inherits CLE__BASE


    ''' <summary>
    ''' Runs three checks in order on the working ATTIVIT row and stops at the first that fails,
    ''' raising a translated warning and returning False. A non-zero ac_codattc, any RICAMBI row on
    ''' the same ap_codattp, or any MOVOFF row found for the activity blocks the delete.
    ''' </summary>
    Public Overridable Function AttivitTestPreCancella() As Boolean
        Dim dsMovoff As System.Data.DataSet = Nothing
        Dim strErr As String = ""

        Try

            '*** Non cancello attività che sono state spuntate 'eseguita'
            If NTSCInt(dsShared.Tables("ATTIVIT").Rows(0).Item("ac_codattc")) <> 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130499935688285666, "Attenzione!" & ControlChars.NewLine & _
                      "L'attività che si vuole cancellare risulta essere EVASA." & ControlChars.NewLine & _
                      "Togliere la spunta da 'attività eseguita' prima di eseguire la cancellazione.")))

                Return False
            End If

            ' The RICAMBI filter is built from the integer code, so a missing ap_codattp becomes
            ' "ri_codattp = 0".
            If dsShared.Tables("RICAMBI").Select("ri_codattp = " & NTSCInt(dsShared.Tables("ATTIVIT").Rows(0).Item("ap_codattp")).ToString).Length > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129665298553896484, "Attenzione!" & ControlChars.NewLine & _
                      "L'attività possiede dei ricambi." & ControlChars.NewLine & _
                      "Eliminare i ricambi prima di cancellare l'attività.")))

                Return False
            End If

            ' ***Test gestione offerte
            oCldGchi.TestMovoff(strDittaCorrente, NTSCStr(dsShared.Tables("ATTIVIT").Rows(0).Item("ap_codattp")), dsMovoff)
            ' TestMovoff fills dsMovoff; only its first MOVOFF row is quoted in the message.
            If dsMovoff.Tables("MOVOFF").Rows.Count > 0 Then
                ' The pipe characters mark the values inside the text passed to oApp.Tr. The
                ' series is appended as "/serie" only when it is not a single space. For example,
                ' number 12 with series "A" gives "|12/A|", while series " " gives "|12|".
                strErr = "Attenzione!" & ControlChars.NewLine & _
                                     "L'attività che si vuole cancellare" & ControlChars.NewLine & _
                                     "è presente nell'Offerta N° |" & NTSCStr(dsMovoff.Tables("MOVOFF").Rows(0).Item("mo_numord")) & _
                                     NTSCStr(IIf(NTSCStr(dsMovoff.Tables("MOVOFF").Rows(0).Item("mo_serie")) <> " ", "/" & NTSCStr(dsMovoff.Tables("MOVOFF").Rows(0).Item("mo_serie")), "")) & _
                                     "| Revisione N° |" & NTSCStr(dsMovoff.Tables("MOVOFF").Rows(0).Item("mo_vers")) & _
                                     "| del |" & NTSCStr(dsMovoff.Tables("MOVOFF").Rows(0).Item("mo_anno")) & "|." & ControlChars.NewLine & _
                                     "Cancellazione attività non possibile."
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129471551727659162, strErr)))
                Return False
            End If

            Return True

        Catch Exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exc, Me, , oApp.InfoError))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Exc, Me, , oApp.InfoError)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the working activity back into the stored tables, or removes it when bDelete is True.
    ''' Stored rows for the activity are first deleted and then re-imported from ATTIVIT, ATTIVITD
    ''' and RICAMBI, rather than edited in place. An empty ATTIVIT or an ap_codattp of 0 counts as
    ''' nothing to save and returns True. Any exception falls through and returns the default False.
    ''' </summary>
    Public Overridable Function AttivitSalva(ByVal bDelete As Boolean) As Boolean
        Dim lCodattp As Integer = 0
        Dim lCodattc As Integer = 0
        Dim lRow As Integer = -1
        Dim lScanRow As Integer


        Dim dr, drC, drCD As DataRow
        Dim drColumn As DataColumn

        Try
            ' *** Check Transaction validity
            If dsShared.Tables("ATTIVIT").Rows.Count = 0 Then Return True
            lCodattp = NTSCInt(dsShared.Tables("ATTIVIT").Rows(0).Item("ap_codattp"))
            If lCodattp = 0 Then Return True
            lCodattc = NTSCInt(dsShared.Tables("ATTIVIT").Rows(0).Item("ac_codattc"))
            ' If the executed flag was cleared on an existing row, the Original value still names
            ' the old ac_codattc. This lets its ATTCONSC/ATTCONSCD rows be deleted below. For
            ' example, a current value of 0 with an Original value of 8 deletes the rows for 8 and
            ' imports none.
            If lCodattc = 0 Then
                If dsShared.Tables("ATTIVIT").Rows(0).RowState <> DataRowState.Added Then
                    lCodattc = NTSCInt(dsShared.Tables("ATTIVIT").Rows(0).Item("ac_codattc", DataRowVersion.Original))
                End If
            End If

            ' A False from AttivitTestPreSalva aborts the save before any stored row is touched.
            If Not bDelete Then If Not AttivitTestPreSalva() Then Return False
            ' *** Update Dataset
            If Not bDelete Then
                ' *** Scan Table to find row
                For lScanRow = 0 To dsShared.Tables("ATTPREVC").Rows.Count - 1
                    If NTSCInt(dsShared.Tables("ATTPREVC").Rows(lScanRow).Item("ap_codattp")) = lCodattp Then
                        lRow = lScanRow
                        Exit For
                    End If
                Next
            Else
                For Each dr In dsShared.Tables("ATTPREVC").Select("ap_codattp = " & lCodattp.ToString)
                    dr.Delete()
                Next
                For Each dr In dsShared.Tables("ATTIVIT").Select("ap_codattp = " & lCodattp.ToString)
                    dr.Delete()
                Next
                '*** cancello scorte ***
                For Each dr In dsShared.Tables("ATTIVITD").Select("apd_codattp = " & lCodattp.ToString)
                    dr.Delete()
                Next
            End If
            '*** cancello scorte preventivate ***
            For Each dr In dsShared.Tables("ATTPREVCD").Select("apd_codattp = " & lCodattp.ToString)
                dr.Delete()
            Next

            If lCodattc <> 0 Then
                For Each drC In dsShared.Tables("ATTCONSC").Select("ac_codattc = " & lCodattc.ToString)
                    drC.Delete()
                Next
                '*** cancello scorte consuntivate ***
                For Each drCD In dsShared.Tables("ATTCONSCD").Select("acd_codattc = " & lCodattc.ToString)
                    drCD.Delete()
                Next
            End If


            '*** cancello eventuali ricambi creati all'acquisizione dell'ordine
            For Each dr In dsShared.Tables("NNRICAMBI").Select("ri_codattp = " & lCodattp.ToString)
                dr.Delete()
            Next
            If Not bDelete Then
                If lRow <> -1 Then
                    ' Only the columns that ATTIVIT also has are copied. Other ATTPREVC columns
                    ' keep their stored values.
                    For Each drColumn In dsShared.Tables("ATTPREVC").Columns
                        If dsShared.Tables("ATTIVIT").Columns.Contains(drColumn.ColumnName) Then
                            dsShared.Tables("ATTPREVC").Rows(lRow).Item(drColumn.ColumnName) = _
                                dsShared.Tables("ATTIVIT").Rows(0).Item(drColumn.ColumnName)
                        End If
                    Next
                Else
                    dsShared.Tables("ATTPREVC").ImportRow(dsShared.Tables("ATTIVIT").Rows(0))
                End If

                For Each dr In dsShared.Tables("ATTIVITD").Rows
                    dsShared.Tables("ATTPREVCD").ImportRow(dr)
                Next

                ' Consuntivo rows are imported only when the current ac_codattc is non-zero. The
                ' deletes above used the Original code as well, so clearing the flag leaves no
                ' consuntivo rows behind.
                If NTSCInt(dsShared.Tables("ATTIVIT").Rows(0).Item("ac_codattc")) <> 0 _
                 Then 'e attivita' evasa crea una riga in attconsc
                    dsShared.Tables("ATTCONSC").ImportRow(dsShared.Tables("ATTIVIT").Rows(0))

                    For Each dr In dsShared.Tables("ATTIVITD").Rows
                        dsShared.Tables("ATTCONSCD").ImportRow(dr)
                    Next
                End If


                For Each dr In dsShared.Tables("RICAMBI").Rows
                    dsShared.Tables("NNRICAMBI").ImportRow(dr)
                Next
            End If


            ' AcceptChanges on the whole dataset turns the deletes above into real removals and
            ' marks the imported rows Unchanged. After this, no table in dsShared reports pending
            ' changes.
            dsShared.AcceptChanges()
            bAttivitHasChanges = False
            Return True

        Catch Exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exc, Me, , oApp.InfoError))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Exc, Me, , oApp.InfoError)))
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Fills dsShared ATTIVITD from the ATTPREVCD rows of lCodattp. Values from matching ATTCONSCD
    ''' rows are then laid over them. The ColumnChanging/ColumnChanged handlers are detached during
    ''' the load so the imports and copies do not trigger them, and they are re-attached only on
    ''' success. An exception returns the default False.
    ''' </summary>
    Public Overridable Function AttivitdApriGriglia(ByRef dsGchi As System.Data.DataSet, ByVal lCodattp As Integer) As Boolean
        Dim dr, drC As DataRow
        Dim drColumn As DataColumn
        Dim drc1() As DataRow = Nothing
        Try
            RemoveHandler dsShared.Tables("ATTIVITD").ColumnChanging, AddressOf AttivitdBeforeColUpdate
            RemoveHandler dsShared.Tables("ATTIVITD").ColumnChanged, AddressOf AttivitdAfterColUpdate

            ' The table cleared here is the one in dsGchi, while the imports go into dsShared.
            dsGchi.Tables("ATTIVITD").Clear()

            For Each dr In dsGchi.Tables("ATTPREVCD").Select("apd_codattp = " & lCodattp.ToString)
                dsShared.Tables("ATTIVITD").ImportRow(dr)
            Next

            ' An ATTCONSCD row is matched to the detail line whose apd_riga equals its acd_rigap.
            ' Only the first match is overwritten, and rows without a match are ignored. Only
            ' same-named columns are copied.
            For Each drC In dsGchi.Tables("ATTCONSCD").Select("acd_codattp = " & lCodattp.ToString)
                drc1 = dsShared.Tables("ATTIVITD").Select("apd_riga = " & drC("acd_rigap").ToString)
                If drc1.Length > 0 Then
                    For Each drColumn In dsGchi.Tables("ATTCONSCD").Columns
                        If dsShared.Tables("ATTIVITD").Columns.Contains(drColumn.ColumnName) Then
                            drc1(0).Item(drColumn.ColumnName) = drC(drColumn.ColumnName)
                        End If
                    Next
                End If
            Next
            ' Accepting the loaded rows marks them Unchanged, so AttivitdTestPreSalva and
            ' AttivitdRipristina treat only later user edits as changes.
            dsShared.Tables("ATTIVITD").AcceptChanges()

            AddHandler dsShared.Tables("ATTIVITD").ColumnChanging, New DataColumnChangeEventHandler(AddressOf AttivitdBeforeColUpdate)
            AddHandler dsShared.Tables("ATTIVITD").ColumnChanged, New DataColumnChangeEventHandler(AddressOf AttivitdAfterColUpdate)
            Return True

        Catch Exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exc, Me, , oApp.InfoError))
            End If

            ThrowRemoteEvent(New NTSEventArgs("", GestError(Exc, Me, , oApp.InfoError)))

        End Try
    End Function


    ''' <summary>
    ''' Stamps the ATTIVIT row with the current user name and time when any ATTIVITD row is Added or
    ''' ModifiedCurrent. Rows that have only been deleted do not match this filter and cause no
    ''' stamp. The method always returns True unless an exception is handled.
    ''' </summary>
    Public Overridable Function AttivitdTestPreSalva() As Boolean
        Dim dtAttivit As DataTable

        Try
            If dsShared.Tables("ATTIVITD").Select("", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent).Length > 0 Then
                dtAttivit = dsShared.Tables("ATTIVIT")
                dtAttivit.Rows(0).Item("ap_opnome") = oApp.User.Nome
                dtAttivit.Rows(0).Item("ap_ultagg") = Now()
                dtAttivit = Nothing
            End If
            Return True
        Catch Exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exc, Me, , oApp.InfoError))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Exc, Me, , oApp.InfoError)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Commits the grid edits inside ATTIVITD only. Copying them into ATTPREVCD/ATTCONSCD is left
    ''' to AttivitSalva. After AcceptChanges, AttivitdRipristina can no longer revert these edits.
    ''' An exception returns the default False.
    ''' </summary>
    Public Overridable Function AttivitdSalva(ByVal bDelete As Boolean) As Boolean


        Try
            If Not bDelete Then
                ' *** integrity checks
                If Not AttivitdTestPreSalva() Then Return False
            End If
            ' *** Update Dataset

            dsShared.Tables("ATTIVITD").AcceptChanges()

            Return True
        Catch Exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exc, Me, , oApp.InfoError))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Exc, Me, , oApp.InfoError)))
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Reverts the nRow-th row of those matching strFilter to its last accepted values; an Added
    ''' row is removed instead. An index out of range, or any other error, is swallowed and returns
    ''' the default False.
    ''' </summary>
    Public Overridable Function AttivitdRipristina(ByVal nRow As Integer, ByVal strFilter As String) As Boolean
        Try
            dsShared.Tables("ATTIVITD").Select(strFilter)(nRow).RejectChanges()
            Return True
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Adds detail lines from the TABTCHI row for nCodtchi by calling AttivitdInserisci_Calcolo
    ''' once for each of the eleven column pairs, numbered 1 to 11. If the code is not found in
    ''' TABTCHI, nothing is added and True is returned. An exception returns the default False.
    ''' </summary>
    Public Overridable Function AttivitdInserisci(ByVal nCodtchi As Integer) As Boolean
        Dim dtTabtchi As New DataTable
        Dim dtLead As New DataTable
        Dim drK() As DataRow
        Dim strTipo As String
        Dim lListino As Integer
        Dim lConto As Integer
        Dim lContoCosti As Integer
        Dim lCoddestCosti As Integer = 0
        Dim lCoddest As Integer = 0
        Dim dsFornit As System.Data.DataSet = Nothing

        Try
            If dsShared.Tables("ATTIVIT").Rows.Count = 0 Then Return True
            If NTSCInt(dsShared.Tables("ATTIVIT").Rows(0).Item("ap_codattp")) = 0 Then Return True

            ' The type stays "G" unless the operator in ap_opinc resolves to an ORGANIG row. In
            ' that case it becomes "P", the ORGANIG tb_codforn replaces lContoCosti, and lCoddestCosti is
            ' reset to 0.
            strTipo = "G"

            drK = dsShared.Tables("ATTIVIT").Select()
            If oCldGchi.ValCodiceDb(NTSCStr(nCodtchi), strDittaCorrente, "TABTCHI", "N", , dtTabtchi) Then
                lListino = 0
                ' VB And evaluates both operands, so the LEADS lookup runs even when op_codlead is
                ' 0. Its result is used only when both are true. Without a lead, lListino, lConto,
                ' lContoCosti and both destination codes stay 0.
                If NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead")) > 0 _
                    And oCldGchi.ValCodiceDb(NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead")), strDittaCorrente, "LEADS", "N", , dtLead) Then
                    lListino = NTSCInt(dtLead.Rows(0).Item("LE_LISTINO"))
                    lConto = NTSCInt(dtLead.Rows(0).Item("LE_CONTO"))
                    lContoCosti = NTSCInt(dtLead.Rows(0).Item("LE_CONTO"))
                    lCoddest = NTSCInt(dtLead.Rows(0).Item("le_coddest"))
                    lCoddestCosti = NTSCInt(dtLead.Rows(0).Item("le_coddest"))
                End If
                ' A non-zero ap_opinc is looked up with GetCodFornFromTabcage, which fills
                ' dsFornit. Only the first ORGANIG row is used.
                If NTSCInt(drK(0).Item("ap_opinc")) <> 0 Then
                    oCldGchi.GetCodFornFromTabcage(strDittaCorrente, NTSCInt(drK(0).Item("ap_opinc")), dsFornit)
                    If dsFornit.Tables("ORGANIG").Rows.Count > 0 Then
                        lContoCosti = NTSCInt(dsFornit.Tables("ORGANIG").Rows(0).Item("tb_codforn"))
                        lCoddestCosti = 0
                        strTipo = "P"
                    End If
                End If
                ' Every call gets the same accounts, destinations, type, price list and the full
                ' TABTCHI row. Only the first call, slot 1, receives the operator ap_opinc; the
                ' other ten pass 0.
                With dtTabtchi.Rows(0)
                    AttivitdInserisci_Calcolo(NTSCStr(.Item("tb_tipoaddeo")), _
                                                    NTSCStr(.Item("tb_codarto")), _
                                                    1, lConto, lContoCosti, strTipo, lListino, dtTabtchi.Rows(0), NTSCInt(drK(0).Item("ap_opinc")), lCoddest, lCoddestCosti)
                    AttivitdInserisci_Calcolo(NTSCStr(.Item("tb_tipoaddek")), _
                                                    NTSCStr(.Item("tb_codartk")), _
                                                    2, lConto, lContoCosti, strTipo, lListino, dtTabtchi.Rows(0), 0, lCoddest, lCoddestCosti)
                    AttivitdInserisci_Calcolo(NTSCStr(.Item("tb_tipoaddec")), _
                                                 NTSCStr(.Item("tb_codartc")), _
                                                3, lConto, lContoCosti, strTipo, lListino, dtTabtchi.Rows(0), 0, lCoddest, lCoddestCosti)
                    AttivitdInserisci_Calcolo(NTSCStr(.Item("tb_tipoaddev")), _
                                                 NTSCStr(.Item("tb_codartv")), _
                                                4, lConto, lContoCosti, strTipo, lListino, dtTabtchi.Rows(0), 0, lCoddest, lCoddestCosti)
                    AttivitdInserisci_Calcolo(NTSCStr(.Item("tb_tipoaddeh")), _
                                                 NTSCStr(.Item("tb_codarth")), _
                               5, lConto, lContoCosti, strTipo, lListino, dtTabtchi.Rows(0), 0, lCoddest, lCoddestCosti)
                    AttivitdInserisci_Calcolo(NTSCStr(.Item("tb_tipoaddep")), _
                                                 NTSCStr(.Item("tb_codartp")), _
                                6, lConto, lContoCosti, strTipo, lListino, dtTabtchi.Rows(0), 0, lCoddest, lCoddestCosti)
                    AttivitdInserisci_Calcolo(NTSCStr(.Item("tb_tipoaddet")), _
                                                 NTSCStr(.Item("tb_codartt")), _
                                7, lConto, lContoCosti, strTipo, lListino, dtTabtchi.Rows(0), 0, lCoddest, lCoddestCosti)
                    AttivitdInserisci_Calcolo(NTSCStr(.Item("tb_tipoaddef")), _
                                                 NTSCStr(.Item("tb_codartf")), _
                                8, lConto, lContoCosti, strTipo, lListino, dtTabtchi.Rows(0), 0, lCoddest, lCoddestCosti)
                    AttivitdInserisci_Calcolo(NTSCStr(.Item("tb_tipoaddeb")), _
                                                 NTSCStr(.Item("tb_codartb")), _
                                9, lConto, lContoCosti, strTipo, lListino, dtTabtchi.Rows(0), 0, lCoddest, lCoddestCosti)
                    AttivitdInserisci_Calcolo(NTSCStr(.Item("tb_tipoaddea")), _
                                                 NTSCStr(.Item("tb_codarta")), _
                               10, lConto, lContoCosti, strTipo, lListino, dtTabtchi.Rows(0), 0, lCoddest, lCoddestCosti)
                    AttivitdInserisci_Calcolo(NTSCStr(.Item("tb_tipoadded")), _
                                                 NTSCStr(.Item("tb_codartd")), _
                               11, lConto, lContoCosti, strTipo, lListino, dtTabtchi.Rows(0), 0, lCoddest, lCoddestCosti)


                End With
            End If
            Return True
        Catch Exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exc, Me, , oApp.InfoError))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Exc, Me, , oApp.InfoError)))
        Finally
        End Try
    End Function

End Class
